' Decides whether a set of sales invoices still needs the virtual stamp, sets or clears that stamp
' on an invoice header together with its note, and checks whether a customer has down-payment
' invoices that are not yet fully offset. ControlloFatturePerAppBolloVirt turns an action name and
' its filters into a comma list of header keys, then reads each header in turn. The
' ApplicaBolloVirtuale overloads chain from key to header: the outermost opens a connection and a
' transaction, and the inner ones work inside the caller's transaction and report failure by
' returning False. The VerificaPresenza overloads chain the same way, from connection to
' transaction to header. The checks answer with stResult (PassaDoc, FermaDoc, ErrBloccante), and
' amounts come from the GestioneFattureVendita parameters.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.IO

Imports System.Globalization
Imports Siberix.ReportWriter

Partial Public Class FunzioniFattureVendita

#Region "Funzioni DocWeb"

#Region "Verifiche Preliminari (Cruscotto)"
    ''' <summary>
    ''' Returns PassaDoc as soon as one resolved invoice is unsent, not verified for e-invoicing,
    ''' not transferred to accounting, VAT-exempt or carrying virtual-stamp VAT, above the minimum
    ''' total and still without a stamp. Returns FermaDoc when no invoice qualifies. Any exception
    ''' gives ErrBloccante, including an empty key list, a malformed key or a key with no header.
    ''' </summary>
    Public Function ControlloFatturePerAppBolloVirt(ByVal Azione As String, _
                                                     ByVal ListaChiaviFatt As String, _
                                                     Optional ByVal FiltroEscludiGiaTrasferite As String = "", _
                                                     Optional ByVal DataFatturaDa As String = "", _
                                                     Optional ByVal DataFatturaA As String = "", _
                                                     Optional ByVal DataCompetenzaDa As String = "", _
                                                     Optional ByVal DataCompetenzaA As String = "", _
                                                     Optional ByVal NumeroFattDa As String = "", _
                                                     Optional ByVal NumeroFattA As String = "", _
                                                     Optional ByVal FiltroCodice As String = "", _
                                                     Optional ByVal FiltroCausale As String = "", _
                                                     Optional ByVal FiltroRegistro As String = "", _
                                                     Optional ByVal TipoStampaDoc As String = "", _
                                                     Optional ByVal Stampato As String = "", _
                                                     Optional ByVal Inviato As String = "", _
                                                     Optional ByVal Sezione As String = "") As TelnoVan.TelnoVan.stResult
        ' Opened inside the Try and closed in Finally on every exit, including the early PassaDoc
        ' return.
        Dim DBDati As New Odbc.OdbcConnection

        Try

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            Dim FunzioniAnag As New FunzioniAnagrafiche(Login)
            Dim FunzioniCont As New FunzioniContabilita(Login)

            Dim Allineamenti As Decimal = 0

            Dim nfi As NumberFormatInfo = New NumberFormatInfo()
            nfi.CurrencyDecimalSeparator = ","

            '***** VALORI DI ALLINEAMENTO
            '****************************

            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)

            'MINIMO DA CUI SI APPLICA IL BOLLO PER LE FATTURE CON IVA ESENTE
            If Parametri.ContainsKey("IMPORTOFATTMINBOLLO") AndAlso Parametri("IMPORTOFATTMINBOLLO") <> "" Then
                ' Commas are turned into dots before parsing. A new NumberFormatInfo keeps "." as
                ' its number decimal separator, so "100,50" becomes "100.50" and parses to 100.50.
                Allineamenti = Decimal.Parse(Parametri("IMPORTOFATTMINBOLLO").Replace(",", "."), nfi)
            Else
                ' With no parameter the threshold is 0, so any invoice with a positive total
                ' passes the amount test.
                Allineamenti = 0
            End If

            Dim TabellaDaoIn As String = ""
            Dim strSQL As String = ""
            Dim CmdSQL As Odbc.OdbcCommand = Nothing
            Dim DbDaSQL As OdbcDataAdapter = Nothing
            Dim TabellaDocTeam As DataTable = Nothing
            Dim ObjRecordC As System.Collections.IEnumerator = Nothing

            ' Already transferred invoices are excluded by default. A non-empty filter must read
            ' "True" or "False" in any case; otherwise Boolean.Parse throws and the method returns
            ' ErrBloccante.
            Dim EscludiGiaTrasferita As Boolean = True
            If (FiltroEscludiGiaTrasferite Is Nothing OrElse FiltroEscludiGiaTrasferite.Trim() = "") = False Then
                EscludiGiaTrasferita = Boolean.Parse(FiltroEscludiGiaTrasferite)
            End If

            ' Each branch fills TabellaDaoIn, a comma-separated list of header keys. An empty or
            ' unrecognised Azione matches no branch, leaves the list empty and ends in
            ' ErrBloccante.
            If (Azione Is Nothing OrElse Azione.Trim() = "") = False AndAlso Azione.Trim() = "fattelettronicadaa" Then
                ' Gets the keys in the invoice-date range. Nothing counts as an error, and keys
                ' that are zero or negative are skipped.
                Dim RestituisciChiavi As ArrayList = RecuperaChiaviDaDate(DBDati, DataFatturaDa, DataFatturaA, EscludiGiaTrasferita, False)
                If RestituisciChiavi Is Nothing Then Throw New Exception("er_RecuperaChiaviDaDate_" & DataFatturaDa & "_" & DataFatturaA)

                For Each ChiaveDaIn As Integer In RestituisciChiavi
                    If ChiaveDaIn > 0 Then TabellaDaoIn = TabellaDaoIn & CStr(ChiaveDaIn) & ","
                Next

            ElseIf (Azione Is Nothing OrElse Azione.Trim() = "") = False AndAlso (Azione.Trim() = "fattelettronica" OrElse Azione.Trim() = "transfercontabilita") Then
                ' The caller's list is used as given. Each entry is validated later, in the final
                ' loop.
                TabellaDaoIn = If(ListaChiaviFatt, "").Trim()

            ElseIf (Azione Is Nothing OrElse Azione.Trim() = "") = False AndAlso Azione.Trim() = "transfercontabilitadaa" Then

                Dim DataDa As Integer = 0
                Dim DataA As Integer = 0

                Dim CodiceIns As String = ""
                Dim CausaleIns As String = ""
                Dim RegistroIns As String = ""

                ' Only dates that Utility.IsDate accepts become integer bounds. A bound left at 0
                ' is not added to the query.
                If Utility.IsDate(DataFatturaDa) Then DataDa = Integer.Parse(DataFatturaDa)
                If Utility.IsDate(DataFatturaA) Then DataA = Integer.Parse(DataFatturaA)

                If (FiltroCodice Is Nothing OrElse FiltroCodice.Trim() = "") = False Then CodiceIns = FiltroCodice.Trim()
                If (FiltroCausale Is Nothing OrElse FiltroCausale.Trim() = "") = False Then CausaleIns = FiltroCausale.Trim()
                If (FiltroRegistro Is Nothing OrElse FiltroRegistro.Trim() = "") = False Then RegistroIns = FiltroRegistro.Trim()

                ' The causal type stays Nessuno unless a causal filter is given. An unknown causal
                ' code raises an error instead of giving an empty result.
                Dim TipoCaus As FunzioniAnagrafiche.TipoCausaleVendita = FunzioniAnagrafiche.TipoCausaleVendita.Nessuno
                Dim CausVendita As New FunzioniAnagrafiche.CausaleVendita
                If (CausaleIns Is Nothing OrElse CausaleIns.Trim() = "") = False Then
                    CausVendita = FunzioniAnag.RecuperaCausaleVendita(DBDati, CausaleIns.Trim())
                    If (CausVendita.Codice Is Nothing OrElse CausVendita.Codice.Trim() = "") Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleIns.Trim())
                    TipoCaus = CausVendita.TipoCausale
                End If

                '***** RECUPERO ELENCO CAUSALI TRASFERIBILI (Ordini, DDT, Fatture) IN BASE AI PARAMETRI PASSATI
                Dim ListaCausaliTrasferibili As String = FunzioniCont.RecuperaCausaliTrasferibili(DBDati, FunzioniAnagrafiche.TipoCausale.Vendita, TipoCaus, RegistroIns)

                ' Only headers of the logged company, or with no company, and with an empty STATO
                ' are read. The transferable causal list becomes a quoted IN list, so "A,B" turns
                ' into IN ('A','B').
                strSQL = "SELECT CHIAVE FROM dt_fatven_head" & _
                         " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                         " AND (STATO IS NULL OR STATO = '')"

                strSQL = strSQL & " AND CAUSALE IN ('" & ListaCausaliTrasferibili.Replace(",", "','") & "')"

                If DataDa > 0 Then strSQL = strSQL & " AND DATAFATTURA >= " & DataDa
                If DataA > 0 Then strSQL = strSQL & " AND DATAFATTURA <= " & DataA
                ' The number filter matches anywhere inside NUMEROFATTURA. The causal filter is
                ' used as a LIKE pattern with no wildcards added.
                If (CodiceIns Is Nothing OrElse CodiceIns.Trim() = "") = False Then strSQL = strSQL & " AND NUMEROFATTURA LIKE '%" & Utility.ValidateString(CodiceIns, TelnoVan.TelnoVan.MatchType.SqlLike) & "%'"
                If (CausaleIns Is Nothing OrElse CausaleIns.Trim() = "") = False Then strSQL = strSQL & " AND CAUSALE LIKE '" & Utility.ValidateString(CausaleIns, TelnoVan.TelnoVan.MatchType.SqlLike) & "'"

                ' This branch never selects pre-invoices. SENTCONTABILITA=0 is added only when
                ' transferred invoices are excluded.
                strSQL = strSQL & " AND PREFATTURA=0"
                If EscludiGiaTrasferita Then strSQL = strSQL & " AND SENTCONTABILITA=0"

                CmdSQL = New Odbc.OdbcCommand(strSQL, DBDati)
                DbDaSQL = New OdbcDataAdapter(CmdSQL)
                TabellaDocTeam = New DataTable
                DbDaSQL.Fill(TabellaDocTeam)
                ObjRecordC = TabellaDocTeam.Rows.GetEnumerator
                While ObjRecordC.MoveNext
                    ' Keys are appended in row order, each followed by a comma that is trimmed
                    ' after the branches.
                    If ObjRecordC.Current("CHIAVE") > 0 Then TabellaDaoIn = TabellaDaoIn & ObjRecordC.Current("CHIAVE") & ","
                End While
            ElseIf (Azione Is Nothing OrElse Azione.Trim() = "") = False AndAlso _
           (Azione.Trim() = "xmlsemplificato" OrElse _
            Azione.Trim() = "stampadocumento" OrElse _
            Azione.Trim() = "anteprimapdf" OrElse _
            Azione.Trim() = "archiviapdf" OrElse _
            Azione.Trim() = "archiviapdfinviamail" OrElse _
            Azione.Trim() = "anteprimaxml" OrElse _
            Azione.Trim() = "inviamail") Then
                TabellaDaoIn = If(ListaChiaviFatt, "").Trim()
            ElseIf (Azione Is Nothing OrElse Azione.Trim() = "") = False AndAlso Azione.Trim() = "stampafattureinblocco" Then
                ' Holds the values for the ? placeholders in the order they are appended to
                ' strSQL, because ODBC parameters bind by position.
                Dim ValoriFiltro As New List(Of String)

                strSQL = "SELECT CHIAVE FROM dt_fatven_head" & _
                        " WHERE " & _
                        " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                        " AND (STATO IS NULL OR STATO = '')"

                ' With "docselezionati" the selection replaces every other filter, including the
                ' PREFATTURA one.
                If (TipoStampaDoc Is Nothing OrElse TipoStampaDoc.Trim() = "") = False _
                   AndAlso TipoStampaDoc.Trim() = "docselezionati" Then

                    '***** FILTRO PER LISTA CHIAVI IN BASE ALLA SELEZIONE 
                    Dim ChiaviSelezionate As String = If(ListaChiaviFatt, "").Trim()
                    If ChiaviSelezionate <> "" Then
                        ' Every entry must parse as an integer before the list is pasted into the
                        ' IN clause. One bad entry aborts with er_Chiave_.
                        For Each ChiaveSel As String In ChiaviSelezionate.Split(","c)
                            Dim ChiaveNum As Integer
                            If Integer.TryParse(ChiaveSel, ChiaveNum) = False Then Throw New Exception("er_Chiave_" & ChiaveSel)
                        Next
                    End If
                    strSQL = strSQL & " AND CHIAVE IN (" & ChiaviSelezionate & ")"
                    ' An empty selection fails here, after the SQL text is built but before the
                    ' query runs.
                    If ChiaviSelezionate = "" Then
                        Throw New Exception("er_NoChiaviFatture")
                    End If
                Else
                    '***** FILTRI WHERE IN BASE AI PARAMETRI DI STAMPA 
                    If Utility.IsDate(If(DataFatturaDa, "").Trim()) Then _
                        strSQL = strSQL & " AND DATAFATTURA>=" & DataFatturaDa

                    If Utility.IsDate(If(DataFatturaA, "").Trim()) Then _
                        strSQL = strSQL & " AND DATAFATTURA<=" & DataFatturaA

                    If Utility.IsDate(If(DataCompetenzaDa, "").Trim()) Then _
                        strSQL = strSQL & " AND DATACOMPETENZA>=" & DataCompetenzaDa

                    If Utility.IsDate(If(DataCompetenzaA, "").Trim()) Then _
                        strSQL = strSQL & " AND DATACOMPETENZA<=" & DataCompetenzaA

                    If (NumeroFattDa Is Nothing OrElse NumeroFattDa.Trim() = "") = False Then
                        strSQL = strSQL & " AND NUMEROFATTURA>=?"
                        ValoriFiltro.Add(NumeroFattDa)
                    End If

                    If (NumeroFattA Is Nothing OrElse NumeroFattA.Trim() = "") = False Then
                        strSQL = strSQL & " AND NUMEROFATTURA<=?"
                        ValoriFiltro.Add(NumeroFattA)
                    End If

                    If (Stampato Is Nothing OrElse Stampato.Trim() = "") = False Then
                        strSQL = strSQL & " AND STAMPATO=?"
                        ValoriFiltro.Add(Stampato)
                    End If

                    If (Inviato Is Nothing OrElse Inviato.Trim() = "") = False Then
                        strSQL = strSQL & " AND INVIATO=?"
                        ValoriFiltro.Add(Inviato)
                    End If

                    ' Sezione "prefatture" selects only pre-invoices. Any other value, including
                    ' empty, selects only final invoices.
                    If (Sezione Is Nothing OrElse Sezione.Trim() = "") = False AndAlso Sezione.Trim() = "prefatture" Then
                        strSQL = strSQL & " AND PREFATTURA=1"
                    Else
                        strSQL = strSQL & " AND PREFATTURA=0"
                    End If
                End If

                ' Descending order makes the key list, and so the checks below, start from the
                ' highest invoice number.
                strSQL = strSQL & " ORDER BY NUMEROFATTURA DESC"

                CmdSQL = New Odbc.OdbcCommand(strSQL, DBDati)
                For Each ValoreFiltro As String In ValoriFiltro
                    ' Added in ValoriFiltro order to match the ? markers.
                    CmdSQL.Parameters.AddWithValue("?", ValoreFiltro)
                Next
                DbDaSQL = New OdbcDataAdapter(CmdSQL)
                TabellaDocTeam = New DataTable
                DbDaSQL.Fill(TabellaDocTeam)
                ObjRecordC = TabellaDocTeam.Rows.GetEnumerator

                While ObjRecordC.MoveNext
                    If ObjRecordC.Current("CHIAVE") > 0 Then TabellaDaoIn = TabellaDaoIn & ObjRecordC.Current("CHIAVE") & ","
                End While
            End If

            ' A query with no rows also ends here, so it is reported as ErrBloccante, not
            ' FermaDoc.
            If (TabellaDaoIn Is Nothing OrElse TabellaDaoIn.Trim() = "") = True Then Throw New Exception("er_listaChiavi")
            ' Removes the trailing comma so Split yields no empty last item: "12,15," becomes
            ' "12,15" and then {"12","15"}.
            If TabellaDaoIn.Trim().EndsWith(",") = True Then TabellaDaoIn = TabellaDaoIn.Trim().TrimEnd(",")

            Dim OggDaoRiga As New TestataFatturaVendita
            Dim ChiaveTestata As Integer = 0

            ' One non-numeric or non-positive entry, or a key with no header, aborts the whole
            ' check with ErrBloccante, even after valid keys.
            For Each StrChiave As String In TabellaDaoIn.Split(",")
                ChiaveTestata = 0
                If Integer.TryParse(StrChiave, ChiaveTestata) = False OrElse ChiaveTestata <= 0 Then
                    Throw New Exception("er_Chiave_" & StrChiave)
                Else
                    OggDaoRiga = RecuperaTestataFatturaVendita(DBDati, ChiaveTestata)
                    If OggDaoRiga.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveTestata)
                    Else
                        ' Invoices already sent, verified or transferred are skipped silently.
                        If OggDaoRiga.Inviato = FunzioniDocumentale.StatoInvioDocumento.NonInviato AndAlso OggDaoRiga.StatoFattElettronica = StatoFatturazioneElettronica.NonVerificato AndAlso OggDaoRiga.SentContabilita = False Then
                            ' The VAT check runs only when EsenzioneIva is 0, because of OrElse.
                            ' Example: threshold 50, no exemption, the VAT check returns FermaDoc,
                            ' total 60, no stamp gives PassaDoc. The same invoice with total 50 is
                            ' skipped, since 50 is not greater than 50.
                            If (OggDaoRiga.EsenzioneIva > 0 OrElse VerificaPresenzaIvaBolloVirtInFatt(DBDati, OggDaoRiga.Chiave) = TelnoVan.TelnoVan.stResult.FermaDoc) AndAlso _
                                OggDaoRiga.TotaleValAzienda > Allineamenti AndAlso OggDaoRiga.BolloVirtuale = False Then
                                ' Early return. Finally still closes the connection.
                                Return TelnoVan.TelnoVan.stResult.PassaDoc
                            End If
                        End If
                    End If
                End If
            Next

            DBDati.Close()
            ' Every key was checked and none needs the stamp.
            Return TelnoVan.TelnoVan.stResult.FermaDoc

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

#End Region

#Region "Bollo Virtuale"

    'ELIMINA ANCHE LE NOTE INERENTI IL BOLLO VIRTUALE NON PIU' PRESENTE NELLA FATTURA
    Public Function ApplicaBolloVirtuale(ByVal ChiaveFattura As Integer, _
                                         ByVal BolloVirtuale As Boolean) As Boolean
        ' Runs the header update and the note insert or delete in one transaction, so they commit
        ' together or not at all.
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            DBTran = DBDati.BeginTransaction
            If ApplicaBolloVirtuale(DBDati, DBTran, ChiaveFattura, BolloVirtuale) = False Then Throw New Exception("er_ApplicaBolloVirtuale_" & ChiaveFattura)
            ' Commits only after the inner overload returned True. A False is turned into an
            ' exception so the catch rolls back.
            DBTran.Commit()

            DBDati.Close()
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            ' DBTran is Nothing when Open or BeginTransaction failed, so there is nothing to roll
            ' back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    'ELIMINA ANCHE LE NOTE INERENTI IL BOLLO VIRTUALE NON PIU' PRESENTE NELLA FATTURA
    Public Function ApplicaBolloVirtuale(ByRef DBdata As Odbc.OdbcConnection, _
                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                                         ByVal ChiaveFattura As Integer, _
                                         ByVal BolloVirtuale As Boolean) As Boolean
        ' Reads the current header inside the caller's transaction so the old stamp flag is known
        ' before the update. It never commits or rolls back; the caller owns the transaction.
        Try
            Dim ObjVecchiaTestataFatt As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If ObjVecchiaTestataFatt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)

            If ApplicaBolloVirtuale(DBdata, DBdataTran, ObjVecchiaTestataFatt, BolloVirtuale) = False Then Throw New Exception("er_ApplicaBolloVirtuale_" & ObjVecchiaTestataFatt.Chiave)

            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function

    'ELIMINA ANCHE LE NOTE INERENTI IL BOLLO VIRTUALE NON PIU' PRESENTE NELLA FATTURA
    Public Function ApplicaBolloVirtuale(ByRef DBdata As Odbc.OdbcConnection, _
                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                                         ByVal OldTestataFattura As TestataFatturaVendita, _
                                         ByVal BolloVirtuale As Boolean) As Boolean
        ' Writes the flag and amount, resets the printed state, and syncs the stamp note only when
        ' the flag changes. A False return leaves the caller to roll back any partial work.
        Try
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim nfi As NumberFormatInfo = New NumberFormatInfo()
            nfi.CurrencyDecimalSeparator = ","
            Dim ImportoBollo As Decimal = 0
            ' When removing the stamp, or when IMPORTOBOLLODEF is missing, ImportoBollo stays 0,
            ' so IMPORTOBOLLO is written as 0.
            If BolloVirtuale = True Then
                If Parametri.ContainsKey("IMPORTOBOLLODEF") AndAlso Parametri("IMPORTOBOLLODEF") <> "" Then
                    ImportoBollo = Decimal.Parse(Parametri("IMPORTOBOLLODEF").Replace(",", "."), nfi)
                End If
            End If

            '**** Aggiornamento Testata Fattura
            Dim StrSql As String = "UPDATE dt_fatven_head "

            ' Records the time, user and program of the change.
            StrSql = StrSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & " PWUTENTE='" & Login.Utente & "',"
            StrSql = StrSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Any stamp change marks the invoice as not printed, so it has to be printed again.
            StrSql = StrSql & " STAMPATO='false',"
            StrSql = StrSql & " BOLLOVIRTUALE=" & Utility.Convert_BooleanToInt(BolloVirtuale) & ","
            ' Rounded to 6 decimals, and a comma separator is turned into a dot so the SQL literal
            ' does not depend on culture. For example, 2.00 printed as "2,00" is sent as 2.00.
            StrSql = StrSql & " IMPORTOBOLLO=" & Math.Round(ImportoBollo, 6).ToString.Replace(",", ".")

            StrSql = StrSql & " WHERE CHIAVE=" & OldTestataFattura.Chiave

            Dim CmdTestataFatt As New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            ' Exactly one row must change. A missing key (0 rows) or a duplicate key aborts.
            If CmdTestataFatt.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataFatturaVendita")

            ' The comparison uses the header read before the update, so applying the same value
            ' again leaves the notes alone.
            If OldTestataFattura.BolloVirtuale <> BolloVirtuale Then
                'AGGIORNO LE NOTE
                Dim ListaNote As ArrayList = RecuperaNoteTestataFatturaVendita(DBdata, DBdataTran,
                                                                              OldTestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html,
                                                                              FunzioniCommenti.NoteDaRecuperare.Tutte)
                Dim ChiaveNotaBollo As Integer = 0

                ' Takes the first note whose TIPONOTA is BolloVirtuale. Any later ones are
                ' ignored.
                For Each ObjNota As FunzioniCommenti.Nota In ListaNote
                    If ObjNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.BolloVirtuale Then
                        ChiaveNotaBollo = ObjNota.Chiave
                        Exit For
                    End If
                Next

                If BolloVirtuale = True Then
                    ' A note is added only if none exists and NOTABOLLO is set. With no NOTABOLLO,
                    ' the stamp is applied without a note and the method still succeeds.
                    If ChiaveNotaBollo <= 0 AndAlso Parametri.ContainsKey("NOTABOLLO") AndAlso (Parametri("NOTABOLLO") Is Nothing OrElse Parametri("NOTABOLLO").Trim() = "") = False Then
                        If InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, Parametri("NOTABOLLO").Trim(), "FONDO", True, "", 0, FunzioniCommenti.TipoNota.BolloVirtuale, 0, Login.Utente) = False Then
                            Throw New Exception("er_InserisciNotaTestataFatturaVenditaBOLLO")
                        End If
                    End If
                Else
                    ' Removing the stamp deletes only the first stamp note found.
                    If ChiaveNotaBollo > 0 Then
                        If EliminaNotaTestataFatturaVendita(DBdata, DBdataTran, ChiaveNotaBollo, False) = False Then Throw New Exception("er_EliminaNotaTestataFatturaVenditaBOLLO_" & ChiaveNotaBollo)
                    End If
                End If
            End If

            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#Region "FunzioniLegateGestAccontoEOrdini"

    ' VERIFICA PER VERIFICHE DI CUI SI FA USO NELLE VERIFICHE DOCTEAM, SE CI SONO fatture di acconto collegabili
    Public Function VerificaPresenzaFattAccontoCollegabili(ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        ' Owns this connection: opens it, delegates without a transaction, and closes it in
        ' Finally.
        Dim DBDati As New Odbc.OdbcConnection

        Try

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Return VerificaPresenzaFattAccontoCollegabili(DBDati, ChiaveFattura)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    Public Function VerificaPresenzaFattAccontoCollegabili(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ' Passes Nothing so the commands run outside any transaction.
            Return VerificaPresenzaFattAccontoCollegabili(DBdata, Nothing, ChiaveFattura)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        End Try
    End Function

    ''' <summary>
    ''' Verifica se esistono prefatture acconto collegabili rispetto alla preFattura
    ''' Ritorna 0 se non presente, Lo 0 coincide con TelnoVan.TelnoVan.stResult.PassaDoc
    ''' Ritorna 1 se presente, L'1 coincide con TelnoVan.TelnoVan.stResult.FermaDoc
    ''' Ritorna 2 in caso di errori
    ''' </summary>
    ''' <param name="DBdata">Connessione al db necessaria ad eseguire qualsiasi tipo di transazione</param>
    ''' <param name="DBdataTran">Transazione al db che possono essere eventualmente passate</param>
    ''' <param name="ChiaveFattura">Testata fattura vendita che costituisce il filtro principale per le verifiche</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerificaPresenzaFattAccontoCollegabili(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ' Turns the key into a header. An unknown key gives ErrBloccante.
            Dim ObjTestataFattura As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If ObjTestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)

            Return VerificaPresenzaFattAccontoCollegabili(DBdata, DBdataTran, ObjTestataFattura)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        End Try
    End Function

    Public Function VerificaPresenzaFattAccontoCollegabili(ByRef DBdata As Odbc.OdbcConnection, ByVal ObjTestataFattura As TestataFatturaVendita) As TelnoVan.TelnoVan.stResult
        Try
            Return VerificaPresenzaFattAccontoCollegabili(DBdata, Nothing, ObjTestataFattura)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        End Try
    End Function

    ''' <summary>
    ''' Verifica se esistono prefatture acconto collegabili rispetto alla testata passata
    ''' Ritorna 0 se non presente, Lo 0 coincide con TelnoVan.TelnoVan.stResult.PassaDoc
    ''' Ritorna 1 se presente, L'1 coincide con TelnoVan.TelnoVan.stResult.FermaDoc
    ''' Ritorna 2 in caso di errori
    ''' </summary>
    ''' <param name="DBdata">Connessione al db necessaria ad eseguire qualsiasi tipo di transazione</param>
    ''' <param name="DBdataTran">Transazione al db che possono essere eventualmente passate</param>
    ''' <param name="ObjTestataFattura">Testata fattura vendita che costituisce il filtro principale per le verifiche</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerificaPresenzaFattAccontoCollegabili(ByRef DBdata As Odbc.OdbcConnection, Optional ByRef DBdataTran As Odbc.OdbcTransaction = Nothing, Optional ByVal ObjTestataFattura As TestataFatturaVendita = Nothing) As TelnoVan.TelnoVan.stResult
        ' Looks for other down-payment invoices of the same company and original holder, with an
        ' empty STATO. Returns FermaDoc at the first one whose total exceeds the amounts already
        ' linked to it in dt_fatven_acco, and PassaDoc if there is none.
        Try
            Dim ObjFatAcco As New FunzioniAnagrafiche(Login)
            ' Down-payment causals come back as a comma list and are turned into a quoted IN list
            ' below.
            Dim CauselAcconto As String = ObjFatAcco.RecuperaCausaliVenditaDaTipo(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausaleVendita.Acconto)

            Dim IsPresent As Boolean = False
            Dim PrimaFattAcco As New TestataFatturaVendita
            Dim CmdSql As OdbcCommand = Nothing
            Dim result As Object = Nothing
            Dim ValAccontoAccount As Decimal = 0

            Dim StrSql As String = "SELECT CHIAVE FROM dt_fatven_head" & _
                                   " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                                   " AND (STATO IS NULL OR STATO='')"

            ' Excludes the invoice itself. Called without a header, this access throws and the
            ' method returns ErrBloccante.
            StrSql = StrSql & " AND CHIAVE<>" & ObjTestataFattura.Chiave

            StrSql = StrSql & " AND INTESTATARIO=?" & _
                                " AND CAUSALE IN ('" & CauselAcconto.Replace(",", "','") & "')"

            If DBdataTran Is Nothing Then
                CmdSql = New OdbcCommand(StrSql, DBdata)
            Else
                CmdSql = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' A holder of Nothing is bound as an empty string.
            CmdSql.Parameters.AddWithValue("?", If(ObjTestataFattura.IntestatarioOriginale, ""))

            Using DbRead As OdbcDataReader = CmdSql.ExecuteReader
            While DbRead.Read = True
                ValAccontoAccount = 0
                result = Nothing

                ' Each candidate is reloaded to get its Totale.
                PrimaFattAcco = RecuperaTestataFatturaVendita(DBdata, DBdataTran, DbRead("CHIAVE"))
                If PrimaFattAcco.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & DbRead("CHIAVE"))

                ' Sums what has already been linked to this down-payment.
                StrSql = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURAACCONTO=" & DbRead("CHIAVE")

                If DBdataTran Is Nothing Then
                    CmdSql = New OdbcCommand(StrSql, DBdata)
                Else
                    CmdSql = New OdbcCommand(StrSql, DBdata, DBdataTran)
                End If

                result = CmdSql.ExecuteScalar()
                ' With no linked rows SUM is null and the linked value stays 0, so the whole total
                ' counts as open.
                If (result Is Nothing OrElse result Is DBNull.Value) = False Then ValAccontoAccount = Decimal.Parse(result)

                ' Example: total 1000 with 600 linked leaves 400 > 0, so FermaDoc. With 1000
                ' linked the result is 0 and the next candidate is checked.
                If (PrimaFattAcco.Totale - ValAccontoAccount) > 0 Then
                    IsPresent = True
                    ' Stops at the first open down-payment; the remaining rows are not read.
                    Exit While
                End If
            End While

            DbRead.Close()
            End Using

            ' FermaDoc here means a linkable down-payment exists, not that an error occurred.
            If IsPresent = True Then
                Return TelnoVan.TelnoVan.stResult.FermaDoc
            Else
                Return TelnoVan.TelnoVan.stResult.PassaDoc
            End If
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        End Try
    End Function


    Public Function VerificaPresenzaFattAccontoCollegataOrdine(ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        ' Same pattern as above: opens its own connection, delegates, and closes it in Finally.
        Dim DBDati As New Odbc.OdbcConnection

        Try

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Return VerificaPresenzaFattAccontoCollegataOrdine(DBDati, ChiaveFattura)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    Public Function VerificaPresenzaFattAccontoCollegataOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ' Runs outside any transaction.
            Return VerificaPresenzaFattAccontoCollegataOrdine(DBdata, Nothing, ChiaveFattura)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        End Try
    End Function

    ''' <summary>
    ''' Verifica se esistono prefatture acconto collegabili rispetto all'ordine fattura padre (per verif DT)
    ''' Ritorna 0 se non presente, Lo 0 coincide con TelnoVan.TelnoVan.stResult.PassaDoc
    ''' Ritorna 1 se presente, L'1 coincide con TelnoVan.TelnoVan.stResult.FermaDoc
    ''' Ritorna 2 in caso di errori
    ''' </summary>
    ''' <param name="DBdata">Connessione al db necessaria ad eseguire qualsiasi tipo di transazione</param>
    ''' <param name="DBdataTran">Transazione al db che possono essere eventualmente passate</param>
    ''' <param name="ChiaveFattura">Testata fattura vendita che costituisce il filtro principale per le verifiche</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerificaPresenzaFattAccontoCollegataOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ' Resolves the key to a header, then delegates to the header overload. An unknown key
            ' gives ErrBloccante.
            Dim ObjTestataFattura As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If ObjTestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
            Return VerificaPresenzaFattAccontoCollegataOrdine(DBdata, DBdataTran, ObjTestataFattura)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ErrBloccante
        End Try
    End Function
#End Region

#End Region

End Class
