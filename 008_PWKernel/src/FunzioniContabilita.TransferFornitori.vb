' Transfers supplier invoices and customer bank-receipt effects from the company database to an
' external accounting package. Date-range overloads query dt_scad_eff or dt_fatfor_head for record
' keys and join them into a comma-separated list. They hand that list to a list-based overload,
' which dispatches on SoftwareContabilita to a package-specific routine. Outer overloads open
' their own ODBC connections, while inner ones reuse connections (and, for riba, transactions)
' passed in by the caller. ContrTransferToContabilita_For checks supplier invoices from the same
' key list and returns a message code, empty when nothing blocks the transfer. Failures are logged
' through Utility.LogRecord and surface as False or an "er_" code rather than as exceptions.
Imports System.Data.Odbc
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports Ionic.Zip
Imports TelnoVan.TelnoVan
Imports System.Math

Partial Public Class FunzioniContabilita

#Region "Trasferimenti"

#Region "Automatico"

    ''' <summary>
    ''' Date-range riba entry that works inside the caller's connections and transactions and never
    ''' commits them, so the caller decides commit or rollback. Any failure of the list overload is
    ''' turned into an exception, logged, and reported as False; Errore keeps whatever the list
    ''' overload wrote.
    ''' </summary>
    Public Function TransferToContabilita_RibaClie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByVal SoftwareCont As FunzioniContabilita.SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal EscludiGiaTrasferite As Boolean, ByRef Errore As String) As Boolean
        Try

            Dim ListaChiaviEffetti As String = ""

            ' The start date is always appended, even when zero, while the end date is only added
            ' when Utility.IsDate accepts it.
            Dim StringaSql As String = "SELECT CHIAVE FROM dt_scad_eff WHERE DATADOC >= " & DataInizio
            If Utility.IsDate(DataFine) Then StringaSql = StringaSql & " AND DATADOC <= " & DataFine
            ' INVIATO=0 keeps only effects not yet flagged as sent.
            If EscludiGiaTrasferite Then StringaSql = StringaSql & " AND INVIATO=" & 0

            Dim CMD As New System.Data.Odbc.OdbcCommand(StringaSql, DBData, DBDataTran)
            Dim Adapter As New System.Data.Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            Adapter.Fill(DataTable)

            'CREO LA LISTA DELLE CHIAVI DA PASSARE A TransferToContabilita_RibaClie()
            Dim Riga As DataRow
            ' Keys are concatenated with a trailing comma and the last one is cut off, e.g. rows
            ' 12 and 15 give "12,15"; no rows give "", which the list overload reports as nothing
            ' selected.
            For Each Riga In DataTable.Rows
                ListaChiaviEffetti = ListaChiaviEffetti & Riga("CHIAVE") & ","
            Next
            If ListaChiaviEffetti.EndsWith(",") Then
                ListaChiaviEffetti = ListaChiaviEffetti.Substring(0, ListaChiaviEffetti.Length - 1)
            End If

            ' The same transactions are passed down, so both this read and the transfer run inside
            ' DBDataTran and DBDestTran.
            If Not TransferToContabilita_RibaClie(DBData, DBDataTran, DBDest, DBDestTran, SoftwareCont, ListaChiaviEffetti, Errore) Then Throw New Exception("er_TransferToContabilita_RibaClie")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Manuale"

    ''' <summary>
    ''' Manual riba entry that owns both connections: the company database (Login.DBAziendaString)
    ''' and the destination (Login.DBAzienda2String), each with its own transaction. The destination
    ''' is committed before the source.
    ''' </summary>
    Public Function TransferToContabilita_RibaClie(ByVal SoftwareCont As FunzioniContabilita.SoftwareContabilita, ByVal ListaChiaviEffetti As String, ByRef Errore As String) As Boolean
        Dim DBData As New OdbcConnection

        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDest As New OdbcConnection
        Dim DBDestTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBDest.ConnectionString = Login.DBAzienda2String
            DBDest.Open()
            DBDestTran = DBDest.BeginTransaction()

            ' A False result is turned into an exception so the catch block rolls back both
            ' transactions.
            If Not TransferToContabilita_RibaClie(DBData, DBDataTran, DBDest, DBDestTran, SoftwareCont, ListaChiaviEffetti, Errore) Then Throw New Exception("er_TransferToContabilita_EffClie")

            DBDestTran.Commit()
            ' Clearing DBDestTran after its commit stops the catch block from rolling back an
            ' already committed transaction if the source commit then fails.
            DBDestTran = Nothing
            DBDest.Close()
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' Each transaction is rolled back only if it was started; Nothing means the failure
            ' happened before BeginTransaction.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBDestTran IsNot Nothing Then DBDestTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on success and failure alike, closing any connection that is still open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDest.State <> ConnectionState.Closed Then DBDest.Close()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Trasferisce le riba ai clienti.
    ''' </summary>
    Public Function TransferToContabilita_RibaClie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByVal SoftwareCont As FunzioniContabilita.SoftwareContabilita, ByVal ListaChiaviEffetti As String, ByRef Errore As String) As Boolean

        Try

            ' An empty or Nothing key list sets the notice code at_nessuneffettosel and returns
            ' True, so it counts as a warning, not a failure.
            If (ListaChiaviEffetti & "").Trim = "" Then
                Errore = "at_nessuneffettosel"
                Return True
            End If

            ' Only GARROREL_WinLine is handled; any other package falls through and returns True
            ' without transferring anything.
            Select Case SoftwareCont
                Case SoftwareContabilita.GARROREL_WinLine
                    If Not GARROREL_WinLine_TransferToContabilita_RibaClie(DBdata, DBdataTran, DBDest, DBDestTran, ListaChiaviEffetti, Errore) Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_RibaClie")

            End Select

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection and delegates. On error it returns "", the same value as
    ''' when no invoice matches, so callers cannot tell the two apart.
    ''' </summary>
    Public Function CostruisciChiaviTransferToContabilita_For(ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByRef NumeroFattura As String, ByVal Causale As String, ByVal RegistroIva As String, ByVal EscludiTrasferite As Boolean) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            CostruisciChiaviTransferToContabilita_For = CostruisciChiaviTransferToContabilita_For(DBData, SoftwareCont, DataInizio, DataFine, NumeroFattura, Causale, RegistroIva, EscludiTrasferite)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the comma-separated list of supplier invoice keys to transfer. An invoice qualifies
    ''' when its DITTA is empty or the current company, STATO is empty, its causale is among the
    ''' transferable ones, it falls in the date range, it is not a pro-forma (PREFATTURA=0), and,
    ''' optionally, it has not been sent yet.
    ''' </summary>
    Public Function CostruisciChiaviTransferToContabilita_For(ByRef DBdata As OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByRef NumeroFattura As String, ByVal Causale As String, ByVal RegistroIva As String, ByVal EscludiTrasferite As Boolean) As String
        Try
            Dim ListaChiaviFatt As String = ""
            Dim CausaleF As New FunzioniAnagrafiche.CausaleAcquisto
            Dim TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto = FunzioniAnagrafiche.TipoCausaleAcquisto.Nessuno

            ' When a causale code is given it must exist; an unknown code throws
            ' er_RecuperaCausaleAcquisto_<code>, which ends up as an empty result. Its type then
            ' narrows which causali RecuperaCausaliTrasferibili returns; without a code the type
            ' stays Nessuno.
            If (Causale & "").Trim <> "" Then
                CausaleF = Me.FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdata, (Causale & "").Trim)
                If (CausaleF.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & (Causale & "").Trim)
                TipoCausale = CausaleF.TipoCausale
            End If

            Dim ListaCausTrasferibili As String = RecuperaCausaliTrasferibili(DBdata, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoCausale, RegistroIva)

            Dim StringaSQL As String = "SELECT CHIAVE FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            ' Quotes are doubled before commas become "','", so a list "A1,B2" yields CAUSALE IN
            ' ('A1','B2'). An empty list yields IN (''), matching only an empty causale.
            StringaSQL &= " AND CAUSALE IN ('" & ListaCausTrasferibili.Replace("'", "''").Replace(",", "','") & "')"
            ' Bounds are added only when greater than zero, so 0 means an open-ended range on that
            ' side.
            If DataInizio > 0 Then StringaSQL = StringaSQL & " AND DATAFATTURA >= " & DataInizio
            If DataFine > 0 Then StringaSQL = StringaSQL & " AND DATAFATTURA <= " & DataFine
            ' The explicit causale is also compared with LIKE, using the value returned by
            ' Utility.ValidateString.
            If (Causale & "").Trim <> "" Then StringaSQL = StringaSQL & " AND CAUSALE LIKE '" & Utility.ValidateString(Causale, MatchType.EquivalentTo) & "'"
            StringaSQL = StringaSQL & " AND PREFATTURA=0"
            If EscludiTrasferite Then StringaSQL = StringaSQL & " AND SENTCONTABILITA=0"
            Dim CMD As New System.Data.Odbc.OdbcCommand(StringaSQL, DBdata)
            Dim Adapter As New System.Data.Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            Adapter.Fill(DataTable)
            Dim Riga As DataRow
            For Each Riga In DataTable.Rows
                ListaChiaviFatt = ListaChiaviFatt & Riga("CHIAVE") & ","
            Next
            If ListaChiaviFatt.EndsWith(",") Then
                ' TrimEnd removes every trailing comma, giving e.g. "101,102" from "101,102,".
                ListaChiaviFatt = ListaChiaviFatt.TrimEnd(",")
            End If

            Return ListaChiaviFatt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the key list from the filters and runs the pre-transfer check on it. An empty list
    ''' makes the check return at_nessunafatturasel.
    ''' </summary>
    Public Function ContrTransferToContabilita_For(ByRef DBdata As OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByRef NumeroFattura As String, ByVal Causale As String, ByVal RegistroIva As String, ByVal EscludiTrasferite As Boolean) As String
        Try
            Dim ListaChiaviFatt As String = CostruisciChiaviTransferToContabilita_For(DBdata, SoftwareCont, DataInizio, DataFine, NumeroFattura, Causale, RegistroIva, EscludiTrasferite)
            ContrTransferToContabilita_For = ContrTransferToContabilita_For(DBdata, SoftwareCont, ListaChiaviFatt, NumeroFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ContrTransferToContabilita_For"
        End Try
    End Function

    ''' <summary>
    ''' Variant of the check that opens and always closes its own company connection.
    ''' </summary>
    Public Function ContrTransferToContabilita_For(ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef NumeroFattura As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ContrTransferToContabilita_For = ContrTransferToContabilita_For(DBData, SoftwareCont, ListaChiaviFatt, NumeroFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ContrTransferToContabilita_For"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Pre-transfer check with two passes. The first runs the package-specific data check for each
    ''' invoice and stops at the first message. The second walks each invoice's rows, requiring a
    ''' standard account and, when enabled, a cost centre and cost item, then checks the header
    ''' warnings. NumeroFattura is ByRef so the caller can show which invoice or row caused the
    ''' message.
    ''' </summary>
    Public Function ContrTransferToContabilita_For(ByRef DBdata As OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef NumeroFattura As String) As String

        Try

            Dim StrErrore As String = ""
            Dim FunzioniFattureFornitore As New PWKernel.FunzioniFattureFornitore(Login)
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)
            Dim hshCausali As SortedList = FunzioniAnagrafiche.RecuperaHashCausaliAcquisto(DBdata)

            ' The empty-list test comes after the helper objects and parameters are loaded, so
            ' those lookups run even when nothing is selected.
            If (ListaChiaviFatt & "").Trim = "" Then Return "at_nessunafatturasel"

            ' Each non-blank token must be an integer; Integer.Parse throws otherwise, and the
            ' catch returns er_ContrTransferToContabilita_For.
            Dim ListaChiaviFatture() As String = (ListaChiaviFatt & "").Trim.Split(",")
            For Each ChiaveFatt As String In ListaChiaviFatture
                If (ChiaveFatt & "").Trim <> "" Then
                    Dim ChiaveFatture As Integer = Integer.Parse(ChiaveFatt)
                    Select Case SoftwareCont
                        Case SoftwareContabilita.GARROREL_WinLine

                            ' The WinLine check reports through StrErrore and returns a Boolean;
                            ' False is treated as a hard error, not a message.
                            If Not GARROREL_WinLine_ControllaFileContabilita_For(DBdata, ChiaveFatture, StrErrore) Then Throw New Exception("er_GARROREL_WinLine_ControllaFileContabilita_For_" & ChiaveFatture)

                        Case SoftwareContabilita.PegasoWeb

                            ' These package checks return the message string directly; a package
                            ' not listed here leaves StrErrore unchanged, so its invoices pass
                            ' this pass.
                            StrErrore = PegasoWeb_Transf_CheckDati(DBdata, ChiaveFatture, hshCausali, NumeroFattura, TipoFattura.Acquisto)

                        Case SoftwareContabilita.Lorrenix_jGalileo

                            StrErrore = Lorrenix_JGalileo_Transf_FTFO_CheckDati(DBdata, ChiaveFatture, hshCausali, NumeroFattura)

                        Case SoftwareContabilita.AS400_ACG

                            StrErrore = AS400_ACG_TransfFor_CheckDati(DBdata, ChiaveFatture, hshCausali, NumeroFattura)

                    End Select
                    ' Stops at the first invoice with a message; later invoices in the list are
                    ' not checked.
                    If (StrErrore & "").Trim <> "" Then Exit For
                End If
            Next

            ' A message from the first pass is returned as is and skips the row checks.
            If (StrErrore & "").Trim <> "" Then
                Return StrErrore
            End If

            Dim RigheF As ArrayList = Nothing


            ' Comma-separated list of the numeric values of the row types to load, passed as a
            ' filter to RecuperaRigheFatturaFornitore.
            Dim StrTipiRiga As String = CStr(FunzioniFattureFornitore.TipoRigaFattura.DescrittivaNota) & "," &
                                        CStr(FunzioniFattureFornitore.TipoRigaFattura.DescrittivaProdotto) & "," &
                                        CStr(FunzioniFattureFornitore.TipoRigaFattura.Prodotto) & "," &
                                        CStr(FunzioniFattureFornitore.TipoRigaFattura.Sconto)

            Dim TestataDoc As New FunzioniFattureFornitore.TestataFatturaFornitore
            For Each iChiaveFatt As String In (ListaChiaviFatt & "").Trim.Split(",")
                If (iChiaveFatt & "").Trim <> "" Then
                    TestataDoc = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBdata, CInt(iChiaveFatt))
                    ' A key whose header cannot be loaded (Chiave <= 0) is a hard error, not a
                    ' message.
                    If TestataDoc.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & iChiaveFatt)
                    RigheF = FunzioniFattureFornitore.RecuperaRigheFatturaFornitore(DBdata, TestataDoc.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, StrTipiRiga)
                    If RigheF IsNot Nothing AndAlso RigheF.Count > 0 Then
                        For Each iRigaFattura As FunzioniFattureFornitore.RigaFattura In RigheF
                            ' A row without a standard account ends the whole check with
                            ' at_contoprodotto. NumeroFattura is first set to the invoice number
                            ' plus the product code or description, depending on the row type; for
                            ' other row types it keeps its previous value.
                            If (iRigaFattura.ContoStandard & "").Trim = "" Then
                                Select Case iRigaFattura.TipoRiga
                                    Case TipoRigaCicloAttivo.DescrittivaStd1, TipoRigaCicloAttivo.DescrittivaStd2
                                        NumeroFattura = iRigaFattura.NumeroFattura & " - " & iRigaFattura.Prodotto
                                    Case TipoRigaCicloAttivo.Prodotto, TipoRigaCicloAttivo.DescrittivaNota
                                        NumeroFattura = iRigaFattura.NumeroFattura & " - " & iRigaFattura.DescProdotto
                                End Select

                                Return "at_contoprodotto"
                            End If

                            ' Cost-centre checks run only when the parameter exists and parses as
                            ' True. Boolean.Parse throws on any other text, which ends in
                            ' er_ContrTransferToContabilita_For. NumeroFattura is overwritten for
                            ' every row checked, so on success it holds the label of the last such
                            ' row.
                            If Parametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") Then
                                If Boolean.Parse(Parametri("ABILITAVOCE_CENTRODICOSTO")) Then
                                    Select Case iRigaFattura.TipoRiga
                                        Case TipoRigaCicloAttivo.DescrittivaStd1, TipoRigaCicloAttivo.DescrittivaStd2
                                            NumeroFattura = iRigaFattura.NumeroFattura & " - " & iRigaFattura.Prodotto
                                        Case TipoRigaCicloAttivo.Prodotto, TipoRigaCicloAttivo.DescrittivaNota
                                            NumeroFattura = iRigaFattura.NumeroFattura & " - " & iRigaFattura.DescProdotto
                                    End Select
                                    If (iRigaFattura.CentroDiCosto & "").Trim = "" Then
                                        Return "at_centrodicostodoc"
                                    End If

                                    If (iRigaFattura.VoceDiCosto & "").Trim = "" Then
                                        Return "at_vocedicostodoc"
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' Header-level accounting warnings are checked only after all rows of that
                    ' invoice have passed.
                    If (TestataDoc.StrErContabili & "").Trim <> "" Then Return "at_segnalazioni"

                End If
            Next
            ' An empty string means every invoice passed both passes.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ContrTransferToContabilita_For"
        End Try
    End Function

    ''' <summary>
    ''' Opens the company connection and the system connection (Login.DBString) without transactions
    ''' and delegates to the date-range overload; the destination connection is opened further down.
    ''' </summary>
    Public Function TransferToContabilita_For(ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal EscludiTrasferite As Boolean, ByVal CodCausale As String, ByVal RegIva As String, ByVal ChiaveTask As Integer) As Boolean
        Dim DBDataR As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Try
            DBDataR.ConnectionString = Login.DBAziendaString
            DBDataR.Open()
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            If Not TransferToContabilita_For(DBDataR, DBSys, SoftwareCont, DataInizio, DataFine, Errore, IndirizzoFile, UtenteNotifica, EscludiTrasferite, CodCausale, RegIva, ChiaveTask) Then Throw New Exception("er_TransferToContabilita_For")

            DBDataR.Close()
            DBSys.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataR.State <> ConnectionState.Closed Then DBDataR.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Date-range supplier transfer. It builds the same key query as
    ''' CostruisciChiaviTransferToContabilita_For, except that date bounds are applied only when
    ''' Utility.IsDate accepts them. It then passes the list to the overload that opens the
    ''' destination connection.
    ''' </summary>
    Public Function TransferToContabilita_For(ByRef DBdataRead As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal EscludiTrasferite As Boolean, ByVal CodCausale As String, ByVal RegIva As String, ByVal ChiaveTask As Integer) As Boolean
        Try
            Dim ListaChiaviFatt As String = ""
            Dim CausaleF As New FunzioniAnagrafiche.CausaleAcquisto
            Dim TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto = FunzioniAnagrafiche.TipoCausaleAcquisto.Nessuno

            ' An unknown causale code throws, so the transfer fails before any query runs.
            If (CodCausale & "").Trim <> "" Then
                CausaleF = Me.FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdataRead, (CodCausale & "").Trim)
                If (CausaleF.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & (CodCausale & "").Trim)
                TipoCausale = CausaleF.TipoCausale
            End If

            Dim ListaCausTrasferibili As String = RecuperaCausaliTrasferibili(DBdataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoCausale, RegIva)

            Dim StringaSQL As String = "SELECT CHIAVE FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            ' Same quoting as the key builder: each transferable code becomes a quoted item of the
            ' IN list.
            StringaSQL &= " AND CAUSALE IN ('" & ListaCausTrasferibili.Replace("'", "''").Replace(",", "','") & "')"
            If Utility.IsDate(DataInizio) Then StringaSQL = StringaSQL & " AND DATAFATTURA >= " & DataInizio
            If Utility.IsDate(DataFine) Then StringaSQL = StringaSQL & " AND DATAFATTURA <= " & DataFine
            If (CodCausale & "").Trim <> "" Then StringaSQL = StringaSQL & " AND CAUSALE LIKE '" & Utility.ValidateString(CodCausale, MatchType.EquivalentTo) & "'"
            If EscludiTrasferite Then StringaSQL = StringaSQL & " AND SENTCONTABILITA=0"

            StringaSQL = StringaSQL & " AND PREFATTURA=0"

            Dim CMD As New System.Data.Odbc.OdbcCommand(StringaSQL, DBdataRead)
            Dim Adapter As New System.Data.Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            Adapter.Fill(DataTable)
            'CREO LA LISTA DELLE CHIAVI DA PASSARE A TransferToContabilita_For()
            Dim Riga As DataRow
            For Each Riga In DataTable.Rows
                ListaChiaviFatt = ListaChiaviFatt & Riga("CHIAVE") & ","
            Next
            If ListaChiaviFatt.EndsWith(",") Then
                ListaChiaviFatt = ListaChiaviFatt.TrimEnd(",")
            End If

            ' Errore and IndirizzoFile flow back through the ByRef chain from the package routine.
            If Not TransferToContabilita_For(DBdataRead, DBSys, SoftwareCont, ListaChiaviFatt, Errore, IndirizzoFile, UtenteNotifica, ChiaveTask) Then Throw New Exception("er_TransferToContabilita_For")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' List-based supplier transfer that owns all its connections. The destination
    ''' (Login.DBAzienda2String) is opened only when the package is not PegasoWeb; for PegasoWeb,
    ''' DBDest stays Nothing.
    ''' </summary>
    Public Function TransferToContabilita_For(ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer) As Boolean
        Dim DBdataRead As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Dim DBDest As OdbcConnection = Nothing
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            If SoftwareCont <> SoftwareContabilita.PegasoWeb Then
                DBDest = New OdbcConnection
                DBDest.ConnectionString = Login.DBAzienda2String
                DBDest.Open()
            End If

            ' Goes straight to the dispatcher, where the destination connection is the second
            ' argument.
            If Not TransferToContabilita_For(DBdataRead, DBDest, DBSys, SoftwareCont, ListaChiaviFatt, Errore, IndirizzoFile, UtenteNotifica, ChiaveTask) Then Throw New Exception("er_TransferToContabilita_For")
            If SoftwareCont <> SoftwareContabilita.PegasoWeb Then DBDest.Close()
            DBdataRead.Close()
            DBSys.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes whatever is still open; DBDest needs the Nothing test
            ' because PegasoWeb never creates it.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
            If DBDest IsNot Nothing AndAlso DBDest.State <> ConnectionState.Closed Then DBDest.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that already hold read and system connections. It opens and closes only
    ''' its own destination connection and leaves the caller's connections open.
    ''' </summary>
    Public Function TransferToContabilita_For(ByRef DBDataRead As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer) As Boolean
        Dim DBDest As OdbcConnection = Nothing
        Try
            If SoftwareCont <> SoftwareContabilita.PegasoWeb Then
                DBDest = New OdbcConnection
                DBDest.ConnectionString = Login.DBAzienda2String
                DBDest.Open()
            End If

            If Not TransferToContabilita_For(DBDataRead, DBDest, DBSys, SoftwareCont, ListaChiaviFatt, Errore, IndirizzoFile, UtenteNotifica, ChiaveTask) Then Throw New Exception("er_TransferToContabilita_For")
            If SoftwareCont <> SoftwareContabilita.PegasoWeb Then DBDest.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDest IsNot Nothing AndAlso DBDest.State <> ConnectionState.Closed Then DBDest.Close()
        End Try
    End Function

    ''' <summary>
    ''' Dispatcher for supplier invoices. The argument order differs by package: WinLine and AS400
    ''' take DBDest first, while jGalileo takes the read connection first. An empty list sets
    ''' at_nessunafatturasel and returns True; an unlisted package returns True without doing
    ''' anything.
    ''' </summary>
    Public Function TransferToContabilita_For(ByRef DBdataRead As OdbcConnection, ByRef DBDest As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer) As Boolean
        Try
            If (ListaChiaviFatt & "").Trim <> "" Then
                Select Case SoftwareCont
                    Case SoftwareContabilita.GARROREL_WinLine
                        'deve scrivere le fatture sul db e caricarle in garrorel solo da applicazioneimportdatidalcliente
                        If Not GARROREL_WinLine_TransferToContabilita_For(DBDest, DBdataRead, DBSys, ListaChiaviFatt, Errore, ChiaveTask) Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_For")
                    Case SoftwareContabilita.PegasoWeb
                        ' PegasoWeb gets no destination connection, matching the callers that skip
                        ' opening it for this package. The error code carries the whole key list.
                        If Not PegasoWeb_TransfFor(DBdataRead, DBSys, ListaChiaviFatt, Errore, UtenteNotifica, ChiaveTask) Then Throw New Exception("er_PegasoWeb_TransfFor_" & ListaChiaviFatt)
                    Case SoftwareContabilita.Lorrenix_jGalileo
                        If Not Lorrenix_JGalileo_Transf_FTFO(DBdataRead, DBDest, DBSys, ListaChiaviFatt, Errore, UtenteNotifica, ChiaveTask) Then Throw New Exception("er_Lorrenix_JGalileo_Transf_FTFO_" & ListaChiaviFatt)

                    Case SoftwareContabilita.AS400_ACG
                        If Not AS400_ACG_TransfFor(DBDest, DBdataRead, DBSys, ListaChiaviFatt, Errore, UtenteNotifica, ChiaveTask) Then Throw New Exception("er_AS400_ACG_TransfFor_" & ListaChiaviFatt)


                End Select

            Else
                Errore = "at_nessunafatturasel"
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
