' Transfers selected supplier invoices from the company database into an external accounting
' library, one invoice at a time. The main function splits a comma-separated key list and, for
' each invoice, opens one transaction on the company connection and one on the destination
' connection, then commits or rolls back both together. The second function checks whether the
' same document is already posted in the accounting movement table and, if so, records a
' notification instead of transferring. Progress is reported to a job monitor through the system
' connection, and lookup tables are loaded once and shared by every invoice in the batch.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.Odbc
Imports OfficeOpenXml
Imports System.Drawing
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports Siberix

Partial Public Class FunzioniContabilita

#Region "LORRENIX_JGalileo"

    ''' <summary>
    ''' Returns False only when a failure escapes the per-invoice handler, such as an open or
    ''' job-monitor error before the loop. An invoice that fails is logged and rolled back, and the
    ''' loop moves on to the next key, so a True result does not mean every invoice was transferred.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf_FTFO(ByRef DBDataRead As OdbcConnection, ByRef DBDest As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer) As Boolean

        Dim SQLstring As String = ""
        ' Owned by this function and opened from the company connection string, so the per-invoice
        ' transactions below are separate from the caller's read connection; the Finally block
        ' closes it.
        Dim DBData As New OdbcConnection
        Dim trans As OdbcTransaction
        Dim transDest As OdbcTransaction

        Try

            trans = Nothing
            transDest = Nothing

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim FunzFatture As FunzioniFattureFornitore
            Dim FunzElementi As FunzioniElementi
            Dim FunzPegWeb As FunzioniPegasoWeb

            FunzPegWeb = New FunzioniPegasoWeb(Me.Login)
            FunzFatture = New FunzioniFattureFornitore(Me.Login)
            FunzElementi = New FunzioniElementi(Me.Login)

            Dim HashAssogFisc As SortedList
            ' Tax-liability, purchase-causale and country tables are read once through the read
            ' connection and reused for every invoice instead of being queried again each time.
            HashAssogFisc = Me.FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)
            Dim HashCausaliAcquisto As SortedList
            HashCausaliAcquisto = Me.FunzioniAnagrafiche.RecuperaHashCausaliAcquisto(DBDataRead)
            Dim HashNazioni As SortedList
            HashNazioni = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            ' Caches element records by trimmed element code, so invoices from the same supplier
            ' in one batch load the record only once.
            Dim HashElementiConstruct As New Hashtable()

            'INIZIALIZZO OGGETTI
            Dim objAnagrafica As New FunzioniElementi.AnagraficaElementi
            Dim objCausaleA As New FunzioniAnagrafiche.CausaleAcquisto
            Dim objFattura As New FunzioniFattureFornitore.TestataFatturaFornitore

            'COMMAND GENERICO
            Dim SQLCmd As OdbcCommand = Nothing
            Dim objCount As Object = Nothing

            'INIZIALIZZO LIBRERIE
            Dim LibreriaFatt As String = "PGS_FIL"
            ' Prefixes the table names in the destination queries, giving for example
            ' LOM90DAT.CGMOV00W.
            Dim LibreriaContabilita As String = "LOM90DAT"

            Dim Num As Integer = 0
            ' With a blank key list nothing is transferred and the function still returns True.
            If (ListaChiaviFatt & "").Trim <> "" Then
                If ChiaveTask > 0 Then
                    ' Progress is written as "done-total"; for the list "12,15,,20" the first
                    ' message is "0-4", because blank entries still count toward the total even
                    ' though they are skipped below.
                    If FunzPegWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Num & "-" & (ListaChiaviFatt & "").Trim.Split(",").Count(), "") = False Then Errore = "er_aggJobMonitorState" : Throw New Exception("er_aggJobMonitorState")
                End If
                For Each IDFattureSel As String In (ListaChiaviFatt & "").Trim.Split(",")
                    ' Skips empty entries and the literal text "null", which can appear when the
                    ' key list is built from client values.
                    If (IDFattureSel & "").Trim <> "" AndAlso (IDFattureSel & "").Trim <> "null" Then
                        Try
                            'INIZIO LE TRANSAZIONI
                            trans = DBData.BeginTransaction
                            ' Both transactions are started for each invoice, so a failure at any
                            ' step below undoes that invoice's changes on both sides.
                            transDest = DBDest.BeginTransaction

                            'RECUPERO TESTATA FATTURA
                            objFattura = FunzFatture.RecuperaTestataFatturaFornitore(DBData, trans, Integer.Parse(IDFattureSel.Trim))

                            ' A key of zero or less means the header was not found for that ID.
                            If objFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Integer.Parse(IDFattureSel.Trim))

                            Dim bForzaCalcoloTotali As Boolean = False
                            Dim bForzaUpdDataSUddCoan As Boolean = False
                            ' When totals are not fixed or the cost-allocation step has not run,
                            ' the header is updated first and then read again, so the transfer
                            ' uses the refreshed values.
                            If objFattura.TotaliForzati = False Then bForzaCalcoloTotali = True
                            If objFattura.EseguitoSUddCoan = False Then bForzaUpdDataSUddCoan = True
                            If bForzaCalcoloTotali = True OrElse bForzaUpdDataSUddCoan = True Then
                                If FunzFatture.AggiornaTestataFatturaFornitore(DBData, trans, DBDataRead, Integer.Parse(IDFattureSel.Trim), False, "transfercontabilita", True, False, bForzaCalcoloTotali, bForzaUpdDataSUddCoan) = False Then
                                    Throw New Exception("er_AggiornaTestataFatturaFornitore_" & Integer.Parse(IDFattureSel.Trim))
                                End If
                                objFattura = FunzFatture.RecuperaTestataFatturaFornitore(DBData, trans, Integer.Parse(IDFattureSel.Trim))
                                If objFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Integer.Parse(IDFattureSel.Trim))
                            End If

                            'RECUPERO CODICE ELEMENTO
                            If (objFattura.CodiceElemento & "").Trim <> "" Then
                                If HashElementiConstruct.ContainsKey((objFattura.CodiceElemento & "").Trim) = True Then
                                    objAnagrafica = CType(HashElementiConstruct.Item((objFattura.CodiceElemento & "").Trim), FunzioniElementi.AnagraficaElementi)
                                Else
                                    objAnagrafica = FunzElementi.PrelevaAnagraficaElementi(DBData, trans, (objFattura.CodiceElemento & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                    ' An empty code means the element was not found; it is not
                                    ' cached, and the invoice fails.
                                    If (objAnagrafica.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (objFattura.CodiceElemento & "").Trim)
                                    HashElementiConstruct.Add((objFattura.CodiceElemento & "").Trim, objAnagrafica)
                                End If
                            Else
                                Throw New Exception("er_vuoto_objFattura.CodiceElemento_" & objFattura.Chiave)
                            End If

                            'RECUPERO CAUSALE A
                            If HashCausaliAcquisto.ContainsKey(objFattura.Causale) = False Then Throw New Exception("er_hashCausali_" & objFattura.Causale)
                            objCausaleA = CType(HashCausaliAcquisto.Item(objFattura.Causale), FunzioniAnagrafiche.CausaleAcquisto)
                            If (objCausaleA.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleA_" & objFattura.Causale)

                            Dim LocaEst As FunzioniAnagrafiche.LocaEst
                            LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
                            If (CStr(objAnagrafica.Nazione) & "").Trim = Me.Login.NazioneAzienda Then
                                LocaEst = FunzioniAnagrafiche.LocaEst.Locale
                            Else
                                LocaEst = FunzioniAnagrafiche.LocaEst.Estero
                            End If

                            Dim TipoMov As String = "FATACQ"
                            Dim CausaleFiscale As String = ""
                            If (objCausaleA.CausaleFiscale & "").Trim <> "" Then
                                CausaleFiscale = objCausaleA.CausaleFiscale
                            End If
                            'CONTROLLO CAUSALE CONTABILE
                            If CausaleFiscale = "" Then Throw New Exception("er_CausaleContabile_" & objCausaleA.Codice)
                            Dim objCausale As FunzioniAnagrafiche.CausaleContabile
                            objCausale = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, (CausaleFiscale & "").Trim)
                            If (objCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & CausaleFiscale)
                            If (objCausale.CodRegIva & "").Trim = "" Then Throw New Exception("er_RegistroIvaCausaleContabile_" & objCausale.CodRegIva)
                            ' The document number is filtered and cut to at most 7 characters, so
                            ' "12345678" becomes "1234567"; the same value is used in the
                            ' existence check, in the delete and in the transfer.
                            Dim strNumCGMOV00F As String = Utility.ValidateString(objFattura.Numero, TelnoVan.TelnoVan.MatchType.Number)
                            If (strNumCGMOV00F & "").Trim.Length > 7 Then strNumCGMOV00F = strNumCGMOV00F.Substring(0, 7)
                            ' CInt needs the register code to be numeric, otherwise the invoice
                            ' fails. A True result means the document is already posted, so the
                            ' transfer is skipped, but both transactions still commit, which keeps
                            ' the notification inserted by the check.
                            If Lorrenix_JGalileo_Transf_FTFO_CheckEsist(DBData, trans, DBDest, transDest, objFattura, objAnagrafica, LibreriaContabilita, CInt((objCausale.CodRegIva & "").Trim), UtenteNotifica, strNumCGMOV00F) = False Then

                                'CANCELLO FatturaPs Movimento
                                SQLstring = "SELECT COUNT(*) FROM "
                                If LibreriaContabilita <> "" Then SQLstring &= LibreriaContabilita & "."
                                SQLstring &= "CGMOV00W WHERE DTDOCM = ? AND NRDOCM = ? AND TPGICM = ?"
                                SQLCmd = New OdbcCommand(SQLstring, DBDest, transDest)
                                SQLCmd.Parameters.AddWithValue("@DTDOCM", objFattura.Data)
                                SQLCmd.Parameters.AddWithValue("@NRDOCM", Utility.ValidateString(strNumCGMOV00F, TelnoVan.TelnoVan.MatchType.DateEng))
                                SQLCmd.Parameters.AddWithValue("@TPGICM", (objCausale.CodRegIva & "").Trim)
                                objCount = SQLCmd.ExecuteScalar

                                ' A null count is treated as a query failure rather than as zero.
                                If objCount Is DBNull.Value OrElse objCount Is Nothing Then
                                    Throw New Exception("er_Count_CGMOV00W_Contabilita_" & objFattura.Chiave)
                                End If
                                If Integer.Parse(CStr(objCount)) > 0 Then
                                    SQLstring = "DELETE FROM " & LibreriaContabilita & ".CGMOV00W WHERE DTDOCM = ? AND NRDOCM = ? AND TPGICM = ?"
                                    SQLCmd = New OdbcCommand(SQLstring, DBDest, transDest)
                                    SQLCmd.Parameters.AddWithValue("@DTDOCM", objFattura.Data)
                                    SQLCmd.Parameters.AddWithValue("@NRDOCM", Utility.ValidateString(strNumCGMOV00F, TelnoVan.TelnoVan.MatchType.DateEng))
                                    SQLCmd.Parameters.AddWithValue("@TPGICM", (objCausale.CodRegIva & "").Trim)
                                    SQLCmd.ExecuteNonQuery()
                                End If

                                '*******************************************************************************************
                                '************************** TRASFERIMENTO FATTURE FORNITORE NOW ****************************
                                '*******************************************************************************************
                                If Lorrenix_JGalileo_Transf_FTFO_Dati(DBData, trans, DBDataRead, DBDest, transDest, TipoMov, objFattura, HashCausaliAcquisto, HashAssogFisc, HashNazioni, LibreriaFatt, LibreriaContabilita, objAnagrafica, strNumCGMOV00F) = False Then
                                    Throw New Exception("er_Lorrenix_JGalileo_Transf_Dati_" & objFattura.Chiave)
                                End If

                                'AGGIORNO FLAG ef_SentContabilita TESTATA FATT. FOR.
                                If FunzFatture.SettaFlagSentContabilita(DBData, trans, objFattura.Chiave, True) = False Then
                                    Throw New Exception("er_SettaFlagSentContabilita_" & objFattura.Chiave)
                                End If
                            End If

                            ' The destination is committed first, then the company database.
                            transDest.Commit()
                            trans.Commit()

                            ' Counts only invoices that reached the commits, skipped-as-existing
                            ' ones included; the progress update after the commits is still inside
                            ' the try block.
                            Num += 1
                            If ChiaveTask > 0 Then
                                If FunzPegWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Num & "-" & (ListaChiaviFatt & "").Trim.Split(",").Count(), "") = False Then Errore = "er_aggJobMonitorState" : Throw New Exception("er_aggJobMonitorState")
                            End If

                        Catch ex As Exception
                            'In caso di errore in questa singola fattura, annullo tutto quello fatto fino a ora, 
                            'e passo alla prossima fattura da migrare e calcolare
                            Me.Utility.LogRecord(ex, "Lorrenix_JGalileo")
                            ' A transaction that was already committed or rolled back has no
                            ' Connection, so the check avoids calling Rollback on it.
                            If Not trans Is Nothing AndAlso Not trans.Connection Is Nothing Then trans.Rollback()
                            If Not transDest Is Nothing AndAlso Not transDest.Connection Is Nothing Then transDest.Rollback()
                        End Try
                    End If
                Next
            End If

            DBData.Close()

            ' Reached even when some invoices failed; those failures appear only in the log.
            Return True

        Catch ex As Exception
            'In caso di errore generico (non prevedibile con Try/Catch), torno FALSE
            Me.Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return False
        Finally
            ' Closes the connection when an exception leaves the function before the explicit
            ' Close.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when a movement with the same date, number, VAT register and account already
    ''' exists in CGMOV00F, after inserting a notification inside the caller's company transaction.
    ''' Errors are logged and rethrown, so the caller rolls back the invoice.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf_FTFO_CheckEsist(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByVal objFattura As FunzioniFattureFornitore.TestataFatturaFornitore, ByVal objIntestatario As FunzioniElementi.AnagraficaElementi, ByVal LibreriaContabilita As String, ByVal RegistroIva As Integer, ByVal UtenteNotifica As String, ByVal NumFatturaOnlyNum As String) As Boolean

        Try
            Dim FunzPegWeb As New FunzioniPegasoWeb(Me.Login)
            Dim Presente As Boolean = False

            Dim SQLString As String = ""
            Dim objCount As Object = Nothing
            Dim ContoInteg As String = ""

            ' The account comes from the element's standard financial account when that is set;
            ' otherwise the company code decides.
            If objIntestatario.AttributiFinanziari.Codice > 0 AndAlso (objIntestatario.AttributiFinanziari.ContoStandard & "").Trim <> "" Then
                ContoInteg = objIntestatario.AttributiFinanziari.ContoStandard
            Else
                Select Case Me.Login.Azienda
                    Case "GARROREL"
                        If objIntestatario.Tipo = "FORNITORE" Then
                            ' For suppliers under this company code the account is the code with
                            ' "O" inserted after its first character, so "F00123" becomes
                            ' "FO00123"; an empty code makes Substring throw, and other element
                            ' types keep an empty account.
                            ContoInteg = objIntestatario.Codice.Substring(0, 1) & "O" & objIntestatario.Codice.Substring(1, objIntestatario.Codice.Length - 1)
                        End If
                    Case Else
                        ' For any other company, the account is the invoice's element code.
                        ContoInteg = objFattura.CodiceElemento
                End Select
            End If

            'CONTROLLO ESISTENZA MOVIMENTO 
            SQLString = "SELECT COUNT(*) FROM "
            If LibreriaContabilita <> "" Then SQLString &= LibreriaContabilita & "."
            SQLString &= "CGMOV00F WHERE DTDOCM = ? AND NRDOCM = ?" _
            & " AND TPGICM = ?" _
            & " AND CONTCM = ?"
            Dim SQLCmd As New OdbcCommand(SQLString, DBDest)
            ' Runs inside the destination transaction when one is given, so the check sees rows
            ' written earlier in the same transaction.
            If Not DBDestTran Is Nothing Then SQLCmd = New OdbcCommand(SQLString, DBDest, DBDestTran)
            SQLCmd.Parameters.AddWithValue("@DTDOCM", objFattura.Data)
            SQLCmd.Parameters.AddWithValue("@NRDOCM", Utility.ValidateString(NumFatturaOnlyNum, TelnoVan.TelnoVan.MatchType.DateEng))
            SQLCmd.Parameters.AddWithValue("@TPGICM", CStr(RegistroIva))
            SQLCmd.Parameters.AddWithValue("@CONTCM", Utility.ValidateString((ContoInteg & "").Trim, TelnoVan.TelnoVan.MatchType.Text))
            objCount = SQLCmd.ExecuteScalar

            If objCount Is DBNull.Value OrElse objCount Is Nothing Then
                Throw New Exception("er_Count_CGMOV00F_Contabilita_" & objFattura.Chiave)
            End If
            If Integer.Parse(CStr(objCount)) > 0 Then
                Dim TitoloNoti As String = "Fattura gia contabilizzata"
                Dim TestoNoti As String = "Fattura N. " & objFattura.Numero & " del " & objFattura.Data & " gia in contabilita"
                ' UtenteNotifica is passed by value, so falling back to the logged-in user only
                ' affects this call.
                If (UtenteNotifica & "").Trim = "" Then UtenteNotifica = Me.Login.Utente
                'NB: NOTIFICA PER L'AMMINISTRATORE...
                If FunzPegWeb.InserisciNotifica(DBData, DBDataTran, TitoloNoti, TestoNoti, UtenteNotifica, DateTime.Now, "", Me.Login.TitoloApplicazioneDelTab, "", PWKernel.FunzioniPegasoWeb.SendMail.DaInviare, PWKernel.FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then
                    Throw New Exception("er_InserisciNotifica_FatturaVendita_" & objFattura.Chiave)
                End If
                Presente = True
            End If
            Return Presente

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "Lorrenix_JGalileo")
            ' Rethrowing instead of returning False keeps a failed check from being read as "not
            ' present", which would let a duplicate transfer go ahead.
            Throw
        End Try

    End Function

#End Region

End Class
