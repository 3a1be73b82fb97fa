' Moves sales invoices and customer payment records from the company database into an accounting
' destination chosen by SoftwareContabilita. ContrTransferToContabilita checks a comma list of
' invoice keys before any transfer and returns an empty string or a message code. The
' TransferToContabilita overloads chain downward: a wrapper opens the read connection
' (DBAziendaString) and the system connection (DBString), a date overload turns filters into a key
' list, the next overload opens the destination connection, and the last one dispatches to the
' routine for each software. The _PagClie and _RibaClie overloads have the same shape, but both
' connections run inside transactions that are committed only after the inner call succeeds.
Imports System.Web
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Validates in two passes and stops at the first problem. First each key goes through the
    ''' check for the chosen software, then the rows of every invoice are checked for accounting
    ''' data. It returns "" when all pass, an at_ code for a validation problem, or
    ''' er_ContrTransferToContabilita when an exception is thrown. NumeroFattura is ByRef so the
    ''' caller can show which invoice or row failed.
    ''' </summary>
    Public Function ContrTransferToContabilita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef NumeroFattura As String) As String
        Try
            Dim FunzioniFatture As New FunzioniFattureVendita(Login)
            ' Read once for both passes. If ABILITAVOCE_CENTRODICOSTO is absent, the cost-centre
            ' checks in the second pass are skipped. A value that Boolean.Parse rejects throws and
            ' ends in the catch.
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim ControlloOk As String = ""
            If If(ListaChiaviFatt, "").Trim <> "" Then
                ' Loaded once before the key loop, whether or not the chosen software's check uses
                ' them. The SortedList copy exists only for the PegasoWeb check, which takes that
                ' type.
                Dim HashCausali As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBdata, "")
                Dim SLCausali As New SortedList(HashCausali)
                ' Example: "12,,15" splits into "12", "" and "15". The empty piece is skipped by
                ' the next test, so stray or doubled commas are harmless.
                For Each ChiaveFatt As String In If(ListaChiaviFatt, "").Trim.Split(",")
                    If If(ChiaveFatt, "").Trim <> "" Then
                        ' A key that is not an integer throws FormatException, which the catch
                        ' turns into er_ContrTransferToContabilita.
                        Dim Chiave As Integer = Integer.Parse(ChiaveFatt)
                        Select Case SoftwareCont
                            ' No check is run for this software, so ControlloOk stays empty and
                            ' the key passes.
                            Case SoftwareContabilita.MELLALIA_TeamSystem

                            Case SoftwareContabilita.GALDANEX_IbmACG
                                ControlloOk = GALDANEX_IbmACG_ControllaFileContabilita(DBdata, Chiave, NumeroFattura)

                            Case SoftwareContabilita.GALDANEX_WinLine
                                ControlloOk = GALDANEX_WinLine_ControllaFileContabilita(DBdata, Chiave, NumeroFattura)

                            Case SoftwareContabilita.GARROREL_WinLine
                                ControlloOk = GARROREL_WinLine_ControllaFileContabilita(DBdata, Chiave, NumeroFattura)

                            Case SoftwareContabilita.Lorrenix_jGalileo
                                ControlloOk = Lorrenix_JGalileo_Transf_CheckDati(DBdata, Chiave, HashCausali, NumeroFattura)

                            Case SoftwareContabilita.PegasoWeb
                                ControlloOk = PegasoWeb_Transf_CheckDati(DBdata, Chiave, SLCausali, NumeroFattura, TipoFattura.DaProgrammare)

                            Case SoftwareContabilita.AS400_ACG
                                ControlloOk = AS400_ACG_Transf_CheckDati(DBdata, Chiave, HashCausali, NumeroFattura)

                        End Select
                        ' Any non-empty result returns at once, so ControlloOk is still empty when
                        ' each later key starts and needs no reset. Software with no case here,
                        ' such as Evtebex_MIRONO, always passes this first pass.
                        If If(ControlloOk, "").Trim <> "" Then
                            Return ControlloOk
                        End If
                    End If
                Next
                ' Reached only when every key passed its software check, so a software check error
                ' is reported before any row-level problem.
                Dim Righe As ArrayList = Nothing
                'se arrivo qui vuol dire che ho superato tutti i check e posso trasferire tutte le fatture sorgentemente, ora devo
                'controllare i dati degli articoli
                Dim TipoRighe As String = TipoRigaCicloAttivo.Articolo & "," & TipoRigaCicloAttivo.ImportoFisso & "," & TipoRigaCicloAttivo.Nota & "," & TipoRigaCicloAttivo.ScontoMerce
                For Each ChiaveFatt As String In If(ListaChiaviFatt, "").Trim.Split(",")
                    If If(ChiaveFatt, "").Trim <> "" Then
                        ' Here the key is converted with CInt. The first pass has already parsed
                        ' every non-empty key, so this conversion works on keys known to be
                        ' integers.
                        Righe = FunzioniFatture.RecuperaRigheFatturaVendita(DBdata, CInt(ChiaveFatt), "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, TipoRighe, "")
                        If Not (Righe Is Nothing) AndAlso Righe.Count > 0 Then
                            For Each Riga As FunzioniFattureVendita.RigaFattura In Righe
                                ' A missing product account fails the row whatever the cost-centre
                                ' setting is. Blank and Nothing count the same.
                                If If(Riga.ContoProdotto, "").Trim = "" Then
                                    ' The label sent back names the invoice and the row. Example:
                                    ' invoice "123" with product "ABC" gives "123 - ABC". Discount
                                    ' and fixed-amount rows use the description instead.
                                    Select Case Riga.TipoRiga
                                        Case TipoRigaCicloAttivo.Articolo, TipoRigaCicloAttivo.Nota
                                            NumeroFattura = Riga.NumeroFattura + " - " + Riga.Prodotto
                                        Case TipoRigaCicloAttivo.ScontoMerce, TipoRigaCicloAttivo.ImportoFisso
                                            NumeroFattura = Riga.NumeroFattura + " - " + Riga.DescrizioneProdotto
                                    End Select
                                    Return "at_contoprodotto"
                                Else
                                    ' The label is written before the cost-centre test, so a row
                                    ' that passes still overwrites NumeroFattura. A successful run
                                    ' with the setting on can therefore leave the last checked
                                    ' row's label in it.
                                    If Parametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(Parametri("ABILITAVOCE_CENTRODICOSTO")) Then
                                        Select Case Riga.TipoRiga
                                            Case TipoRigaCicloAttivo.Articolo, TipoRigaCicloAttivo.Nota
                                                NumeroFattura = Riga.NumeroFattura + " - " + Riga.Prodotto
                                            Case TipoRigaCicloAttivo.ScontoMerce, TipoRigaCicloAttivo.ImportoFisso
                                                NumeroFattura = Riga.NumeroFattura + " - " + Riga.DescrizioneProdotto
                                        End Select
                                        ' The cost centre is tested before the cost item, so a row
                                        ' missing both reports only at_centrodicostofatt.
                                        If If(Riga.CentroDiCosto, "").Trim = "" Then
                                            Return "at_centrodicostofatt"
                                        Else
                                            If If(Riga.VoceDiCosto, "").Trim = "" Then
                                                Return "at_vocedicostofatt"
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Else
                ' An empty or whitespace-only key list is reported as a validation code, not as an
                ' exception.
                Return "at_nessunafatturasel"
            End If
            ' Reached only when both passes found nothing to report.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ContrTransferToContabilita"
        End Try
    End Function

    ''' <summary>
    ''' Opens the read and system connections, runs the date-filtered transfer, and closes both. Any
    ''' failure returns False after logging. The connections are owned here and never leave this
    ''' method open.
    ''' </summary>
    Public Function TransferToContabilita(ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Codice As String, ByVal Causale As String, ByVal RegistroIva As String, ByVal EscludiGiaTrasferite As Boolean, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer, ByVal ListaKFattBollo As String) As Boolean
        Dim DBRead As New Odbc.OdbcConnection
        Dim DBWrite As New Odbc.OdbcConnection
        Try
            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()
            DBWrite.ConnectionString = Login.DBString
            DBWrite.Open()

            ' The inner overload logs its own exception and returns False. The exception thrown
            ' here gets logged a second time.
            If Not (TransferToContabilita(DBRead, DBWrite, SoftwareCont, DataInizio, DataFine, Codice, Causale, RegistroIva, EscludiGiaTrasferite, Errore, IndirizzoFile, UtenteNotifica, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_TransferToContabilita")
            DBRead.Close()
            DBWrite.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' After a successful run both connections are already closed, so the state checks keep
            ' Close from running twice. On failure they close whatever was left open.
            If Not (DBRead.State = System.Data.ConnectionState.Closed) Then DBRead.Close()
            If Not (DBWrite.State = System.Data.ConnectionState.Closed) Then DBWrite.Close()
        End Try
    End Function

    ''' <summary>
    ''' Turns date, number and causale filters into a comma list of invoice keys and hands it to the
    ''' key-list overload that opens the destination connection. Both connections passed in stay
    ''' open and belong to the caller.
    ''' </summary>
    Public Function TransferToContabilita(ByRef DBdataread As System.Data.Odbc.OdbcConnection, ByRef DBSys As System.Data.Odbc.OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Codice As String, ByVal Causale As String, ByVal RegistroIva As String, ByVal EscludiGiaTrasferite As Boolean, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer, ByVal ListaKFattBollo As String) As Boolean
        Try
            Dim indici As String = ""
            Dim TipoRegistroIva As New FunzioniAnagrafiche.CausaleVendita
            Dim TipoCausale As FunzioniAnagrafiche.TipoCausaleVendita = FunzioniAnagrafiche.TipoCausaleVendita.Nessuno
            ' Causale is optional. When it is given it must exist, or the method throws. Its
            ' TipoCausale then narrows which causali count as transferable. Without it TipoCausale
            ' stays Nessuno.
            If If(Causale, "").Trim <> "" Then
                TipoRegistroIva = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdataread, If(Causale, "").Trim)
                If If(TipoRegistroIva.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" + If(Causale, "").Trim)
                TipoCausale = TipoRegistroIva.TipoCausale
            End If
            ' RecuperaCausaliTrasferibili returns a comma list. Splitting it gives one placeholder
            ' per entry. Example: "V1,V2" gives "CAUSALE IN (?,?)". An empty list still yields one
            ' empty element, so the clause becomes IN (?) bound to "".
            Dim CausaleTras As String = RecuperaCausaliTrasferibili(DBdataread, FunzioniAnagrafiche.TipoCausale.Vendita, TipoCausale, RegistroIva)
            Dim ListaCausali As String() = CausaleTras.Split(","c)
            ' An invoice with a blank DITTA passes for any company. STATO must also be blank.
            Dim query = "SELECT CHIAVE FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            query = query + " AND CAUSALE IN (" + String.Join(",", Enumerable.Repeat("?", ListaCausali.Length)) + ")"

            ' Dates are integers added straight into the SQL. A bound is applied only when
            ' Utility.IsDate accepts it; otherwise that side of the range stays open.
            If (Utility.IsDate(DataInizio)) Then
                query = query + " AND DATAFATTURA >= " + DataInizio.ToString()
            End If
            If (Utility.IsDate(DataFine)) Then
                query = query + " AND DATAFATTURA <= " + DataFine.ToString()
            End If
            ' Codice matches anywhere inside NUMEROFATTURA because of the % wildcards on both
            ' sides.
            If Not If(Codice, "").Trim = "" Then
                query = query + " AND NUMEROFATTURA LIKE '%" + Utility.ValidateString(Codice, MatchType.Contains) + "%'"
            End If

            ' This filter is added as well as the IN list, so an invoice must satisfy both.
            If Not If(Causale, "").Trim = "" Then
                query = query + " AND CAUSALE LIKE '" + Utility.ValidateString(Causale, MatchType.Contains) + "'"
            End If

            ' SENTCONTABILITA=0 excludes invoices already sent. PREFATTURA=0 is always added, so
            ' pro-forma rows are never picked.
            If EscludiGiaTrasferite Then
                query = query + " AND SENTCONTABILITA=0"
            End If
            query += " AND PREFATTURA=0"

            ' ODBC binds ? placeholders by position, not by name. DITTA must be added first and
            ' then the causali in the same order as the IN list, or the values would land on the
            ' wrong placeholders.
            Dim command As New Odbc.OdbcCommand(query, DBdataread)
            command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            For Each CausaleLista As String In ListaCausali
                command.Parameters.AddWithValue("CAUSALE", CausaleLista)
            Next
            Dim Adapter As New Odbc.OdbcDataAdapter(command)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            ' Builds a list such as "5,9,12," and the trailing comma is trimmed next. When no rows
            ' match, indici stays empty, and the dispatcher then sets at_nessunafatturasel and
            ' still returns True.
            For Each riga In Tabella.Rows
                indici &= riga("CHIAVE") & ","
            Next
            If indici.EndsWith(",") Then indici = indici.Substring(0, indici.Length - 1)


            ' Nine arguments select the overload that opens the destination connection itself.
            If Not (TransferToContabilita(DBdataread, DBSys, SoftwareCont, indici, Errore, IndirizzoFile, UtenteNotifica, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_TransferToContabilita")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The GALDANEX_WinLine destination uses its own connection string, while every other software
    ''' except PegasoWeb uses DBAzienda2String. PegasoWeb leaves DBDest as Nothing, so each Open and
    ''' Close of DBDest must keep the PegasoWeb guard.
    ''' </summary>
    Public Function TransferToContabilita(ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer, ByVal ListaKFattBollo As String) As Boolean
        Dim DBRead As New Odbc.OdbcConnection
        Dim DBWrite As New Odbc.OdbcConnection
        Dim DBDest As Odbc.OdbcConnection = Nothing
        Try
            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()
            DBWrite.ConnectionString = Login.DBString
            DBWrite.Open()
            ' The choice of destination connection string depends on the software. PegasoWeb gets
            ' no connection at all.
            If SoftwareCont = SoftwareContabilita.GALDANEX_WinLine Then
                DBDest = New Odbc.OdbcConnection
                DBDest.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("GALDANEX_WinLineDB")

            ElseIf SoftwareCont = SoftwareContabilita.PegasoWeb Then
                'non serve aprire alcuna connessione
            Else
                DBDest = New Odbc.OdbcConnection
                DBDest.ConnectionString = Login.DBAzienda2String
            End If
            ' This guard is needed because DBDest is Nothing for PegasoWeb. Calling Open on it
            ' would throw.
            If Not (SoftwareCont = SoftwareContabilita.PegasoWeb) Then DBDest.Open()

            ' Passes DBDest first, which selects the dispatcher overload that opens nothing.
            If Not (TransferToContabilita(DBDest, DBRead, DBWrite, SoftwareCont, ListaChiaviFatt, Errore, IndirizzoFile, UtenteNotifica, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_TransferToContabilita")
            If Not (SoftwareCont = SoftwareContabilita.PegasoWeb) Then DBDest.Close()
            DBRead.Close()
            DBWrite.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Nothing test is needed for the PegasoWeb case. The state test avoids closing
            ' again after a successful run.
            If Not (DBDest Is Nothing) AndAlso (Not (DBDest.State = System.Data.ConnectionState.Closed)) Then DBDest.Close()
            If Not (DBRead.State = System.Data.ConnectionState.Closed) Then DBRead.Close()
            If Not (DBWrite.State = System.Data.ConnectionState.Closed) Then DBWrite.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload opens and closes only DBDest. The read and system connections belong to the
    ''' caller and stay open. Here Evtebex_MIRONO's destination is the company database, not
    ''' DBAzienda2String.
    ''' </summary>
    Public Function TransferToContabilita(ByRef DBdataread As System.Data.Odbc.OdbcConnection, ByRef DBSys As System.Data.Odbc.OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer, ByVal ListaKFattBollo As String) As Boolean
        Dim DBDest As Odbc.OdbcConnection = Nothing
        Try
            ' Same selection as the wrapper, except that Evtebex_MIRONO has its own branch here.
            If SoftwareCont = SoftwareContabilita.GALDANEX_WinLine Then
                DBDest = New Odbc.OdbcConnection
                DBDest.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("GALDANEX_WinLineDB")
            ElseIf SoftwareCont = SoftwareContabilita.Evtebex_MIRONO Then
                DBDest = New Odbc.OdbcConnection
                DBDest.ConnectionString = Login.DBAziendaString
            ElseIf SoftwareCont = SoftwareContabilita.PegasoWeb Then
                'non serve aprire alcuna connessione
            Else
                DBDest = New Odbc.OdbcConnection
                DBDest.ConnectionString = Login.DBAzienda2String
            End If
            ' Opened only here and closed before returning, so the dispatcher receives it already
            ' open.
            If Not (SoftwareCont = SoftwareContabilita.PegasoWeb) Then DBDest.Open()
            ' On success DBDest is closed before Return, and the Finally sees it closed and does
            ' nothing.
            If Not (TransferToContabilita(DBDest, DBdataread, DBSys, SoftwareCont, ListaChiaviFatt, Errore, IndirizzoFile, UtenteNotifica, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_TransferToContabilita")
            If Not (SoftwareCont = SoftwareContabilita.PegasoWeb) Then DBDest.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs after an exception and closes DBDest if it was opened. It is skipped when
            ' DBDest was never created.
            If Not (DBDest Is Nothing) AndAlso (Not (DBDest.State = System.Data.ConnectionState.Closed)) Then DBDest.Close()
        End Try
    End Function

    ''' <summary>
    ''' This dispatcher opens and closes no connection; the caller owns all three. DBDest is Nothing
    ''' for PegasoWeb and is passed only to the branches that use it. An empty key list is not a
    ''' failure: Errore gets at_nessunafatturasel and the result is True. MELLALIA_TeamSystem, or
    ''' software with no case, also returns True without transferring anything.
    ''' </summary>
    Public Function TransferToContabilita(ByRef DBDest As System.Data.Odbc.OdbcConnection, ByRef DBdataread As System.Data.Odbc.OdbcConnection, ByRef DBSys As System.Data.Odbc.OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByRef IndirizzoFile As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer, ByVal ListaKFattBollo As String) As Boolean
        Try
            ' Any exception thrown inside the Select, including the ones raised when a routine
            ' returns False, is logged and turns into False.
            If Not If(ListaChiaviFatt, "").Trim = "" Then
                Select Case SoftwareCont
                    ' No transfer is made for this software, and control falls through to Return
                    ' True.
                    Case SoftwareContabilita.MELLALIA_TeamSystem

                    Case SoftwareContabilita.GALDANEX_IbmACG
                        ' Uses only the read connection. IndirizzoFile is passed so the routine
                        ' can hand back the address of the file it writes.
                        If Not (GALDANEX_IbmACG_TransferToContabilita(DBdataread, ListaChiaviFatt, IndirizzoFile, ListaKFattBollo)) Then Throw New Exception("er_GALDANEX_IbmACG_TransferToContabilita")

                    Case SoftwareContabilita.GALDANEX_WinLine
                        ' The order of arguments differs from the other WinLine branch: the system
                        ' connection comes first here, then the destination, then the read
                        ' connection.
                        If Not (GALDANEX_WinLine_TransferToContabilita(DBSys, DBDest, DBdataread, ListaChiaviFatt, Errore, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_GALDANEX_WinLine_TransferToContabilita")

                    Case SoftwareContabilita.GARROREL_WinLine
                        If Not (GARROREL_WinLine_TransferToContabilita(DBDest, DBdataread, DBSys, ListaChiaviFatt, Errore, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita")

                    Case SoftwareContabilita.Evtebex_MIRONO
                        ' Only the read connection is passed. The destination that the outer
                        ' overload opened for this software is not handed to the routine.
                        If Not (EvteBex_TransferToContabilita(DBdataread, ListaChiaviFatt, Errore, IndirizzoFile, ListaKFattBollo)) Then Throw New Exception("er_EvteBex_TransferToContabilita")

                    Case SoftwareContabilita.Lorrenix_jGalileo
                        If Not (Lorrenix_JGalileo_Transf(DBDest, DBdataread, DBSys, ListaChiaviFatt, Errore, UtenteNotifica, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_Lorrenix_JGalileo_Transf")

                    Case SoftwareContabilita.PegasoWeb
                        ' Takes no destination connection, which matches the outer overloads
                        ' leaving DBDest as Nothing for PegasoWeb.
                        If Not (PegasoWeb_Transf(DBdataread, DBSys, ListaChiaviFatt, Errore, UtenteNotifica, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_PegasoWeb_Transf")

                    Case SoftwareContabilita.AS400_ACG
                        ' Receives the destination, read and system connections and also the
                        ' notification user and task key.
                        If Not (AS400_ACG_Transf(DBDest, DBdataread, DBSys, ListaChiaviFatt, Errore, UtenteNotifica, ChiaveTask, ListaKFattBollo)) Then Throw New Exception("er_AS400_ACG_Transf")

                End Select
            Else
                Errore = "at_nessunafatturasel"
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens both connections with a transaction on each, runs the date-filtered payment transfer,
    ''' and commits only after it succeeds. The destination commits first, then the company
    ''' database.
    ''' </summary>
    Public Function TransferToContabilita_PagClie(ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal EscludiGiaTrasferite As Boolean, ByRef Errore As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDest As New Odbc.OdbcConnection
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBDest.ConnectionString = Login.DBAzienda2String
            DBDest.Open()
            DBDestTran = DBDest.BeginTransaction()
            If Not (TransferToContabilita_PagClie(DBData, DBDataTran, DBDest, DBDestTran, SoftwareCont, DataInizio, DataFine, EscludiGiaTrasferite, Errore)) Then Throw New Exception("er_TransferToContabilita_PagClie")
            ' DBDestTran is cleared right after its commit so that, if the later commit of
            ' DBDataTran fails, the catch does not try to roll back a transaction that is already
            ' committed.
            DBDestTran.Commit()
            DBDestTran = Nothing
            DBDest.Close()
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Each transaction is rolled back only if it was started. If the failure happened
            ' before DBDest.Open, only the company transaction is rolled back.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            If Not (DBDestTran Is Nothing) Then DBDestTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DBData.State = System.Data.ConnectionState.Closed) Then DBData.Close()
            If Not (DBDest.State = System.Data.ConnectionState.Closed) Then DBDest.Close()
        End Try
    End Function

    ''' <summary>
    ''' Collects payment keys by registration date and delegates to the key-list overload. It
    ''' commits nothing; the caller owns both transactions.
    ''' </summary>
    Public Function TransferToContabilita_PagClie(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBDest As System.Data.Odbc.OdbcConnection, ByRef DBDestTran As Odbc.OdbcTransaction, ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal EscludiGiaTrasferite As Boolean, ByRef Errore As String) As Boolean
        Try
            Dim indici As String = ""
            ' DataInizio is always applied here, unlike the invoice query, while DataFine is added
            ' only when Utility.IsDate accepts it.
            Dim query = "SELECT CHIAVE FROM dt_scad_pagh WHERE DATAREGISTRAZIONE >= " + DataInizio.ToString()
            If (Utility.IsDate(DataFine)) Then query = query + " AND DATAREGISTRAZIONE <= " + DataFine.ToString()
            If EscludiGiaTrasferite Then query = query + " AND INVIATO=" + CStr(0)
            ' Limits the rows to the DEBITOR scadenziario type, written as its integer value.
            query = query + " AND TIPOSCADENZIARIO=" + CInt(FunzioniScadenziari.TipoScadenziario.DEBITOR).ToString
            ' DBDataTran is passed so the select runs inside the caller's transaction on this
            ' connection.
            Dim command As New Odbc.OdbcCommand(query, DBData, DBDataTran)
            Dim Adapter As New Odbc.OdbcDataAdapter(command)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            For Each riga In Tabella.Rows
                indici &= riga("CHIAVE") & ","
            Next
            ' When nothing matches, indici is empty, and the dispatcher sets at_nessunpagamentosel
            ' and returns True.
            If indici.EndsWith(",") Then indici = indici.Substring(0, indici.Length - 1)
            If Not (TransferToContabilita_PagClie(DBData, DBDataTran, DBDest, DBDestTran, SoftwareCont, indici, Errore)) Then Throw New Exception("er_TransferToContabilita_PagClie")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same open, commit and rollback pattern as the date wrapper above, but the caller supplies
    ''' the payment keys directly.
    ''' </summary>
    Public Function TransferToContabilita_PagClie(ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviPagamenti As String, ByRef Errore As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDest As New Odbc.OdbcConnection
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBDest.ConnectionString = Login.DBAzienda2String
            DBDest.Open()
            DBDestTran = DBDest.BeginTransaction()
            If Not (TransferToContabilita_PagClie(DBData, DBDataTran, DBDest, DBDestTran, SoftwareCont, ListaChiaviPagamenti, Errore)) Then Throw New Exception("er_TransferToContabilita_PagClie")
            ' Commits the destination first and clears DBDestTran so that a later failure does not
            ' roll it back.
            DBDestTran.Commit()
            DBDestTran = Nothing
            DBDest.Close()
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            If Not (DBDestTran Is Nothing) Then DBDestTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DBData.State = System.Data.ConnectionState.Closed) Then DBData.Close()
            If Not (DBDest.State = System.Data.ConnectionState.Closed) Then DBDest.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only GARROREL_WinLine transfers anything. Evtebex_MIRONO and any other software return True
    ''' without work, and an empty list sets at_nessunpagamentosel and also returns True.
    ''' </summary>
    Public Function TransferToContabilita_PagClie(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBDest As System.Data.Odbc.OdbcConnection, ByRef DBDestTran As Odbc.OdbcTransaction, ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviPagamenti As String, ByRef Errore As String) As Boolean
        Try
            ' Whitespace-only or Nothing counts as no selection.
            If If(ListaChiaviPagamenti, "").Trim <> "" Then
                Select Case SoftwareCont
                    Case SoftwareContabilita.Evtebex_MIRONO

                    Case SoftwareContabilita.GARROREL_WinLine
                        ' Only this branch does work. A False result becomes an exception, and the
                        ' catch logs it and returns False.
                        If Not (GARROREL_WinLine_TransferToContabilita_PagClie(DBData, DBDataTran, DBDest, DBDestTran, ListaChiaviPagamenti, Errore)) Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_PagClie")

                End Select
            Else
                Errore = "at_nessunpagamentosel"
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens both connections with transactions and delegates to the date-filtered RiBa overload.
    ''' It commits in the same order as the payment wrappers, destination first, and rolls back
    ''' whatever was started if anything fails.
    ''' </summary>
    Public Function TransferToContabilita_RibaClie(ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal EscludiGiaTrasferite As Boolean, ByRef Errore As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDest As New Odbc.OdbcConnection
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBDest.ConnectionString = Login.DBAzienda2String
            DBDest.Open()
            DBDestTran = DBDest.BeginTransaction()

            If Not (TransferToContabilita_RibaClie(DBData, DBDataTran, DBDest, DBDestTran, SoftwareCont, DataInizio, DataFine, EscludiGiaTrasferite, Errore)) Then Throw New Exception("er_TransferToContabilita_RibaClie")

            ' DBDestTran is cleared after its commit so that a failure on the company commit does
            ' not roll back the destination.
            DBDestTran.Commit()
            DBDestTran = Nothing
            DBDest.Close()
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            If Not (DBDestTran Is Nothing) Then DBDestTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DBData.State = System.Data.ConnectionState.Closed) Then DBData.Close()
            If Not (DBDest.State = System.Data.ConnectionState.Closed) Then DBDest.Close()
        End Try

    End Function

End Class
