' Reads and writes proof-of-delivery (POD) header rows in dt_ddtven_pod for sales delivery notes,
' groups delivery-note keys by invoicing customer, and archives either a POD PDF or a signed copy
' through the document-management functions. Most operations come as overload families: one opens
' its own company connection (and archive connection when needed), starts transactions, delegates,
' then commits or rolls back, while the others take already open connections and an optional
' transaction. Row data reaches callers only through RiempiStrutturaTestataPOD, which turns the
' current DataTable row into a TestataPOD. Errors are logged with Utility.LogRecord and returned
' as an empty structure, Nothing, -1 or False instead of being rethrown. The archiving methods
' reload the header by key and fail when it is not found, so a header created by CreaTestataPOD
' must exist first.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniFatturazioneElettronica
Imports PWKernel.FunzioniCodaEmail
Imports PWKernel.FunzioniContiDeposito
Imports System.IO

Partial Public Class FunzioniDDTVendita

#Region "POD"

    ''' <summary>
    ''' The enumerator must already be positioned on a row by MoveNext, since only Current is read.
    ''' If any column is missing or a value cannot be converted to its field, the partly filled
    ''' structure is discarded and a fresh empty TestataPOD is returned after logging.
    ''' </summary>
    Private Function RiempiStrutturaTestataPOD(ByVal RigheDati As IEnumerator) As TestataPOD
        Dim Dati As New TestataPOD
        Try
            Dati = New TestataPOD
            Dati.Chiave = RigheDati.Current("CHIAVE")
            Dati.NumeroPOD = RigheDati.Current("NUMEROPOD")
            Dati.DataPOD = RigheDati.Current("DATAPOD")
            Dati.ClieFatt = RigheDati.Current("CLIEFATT")
            Dati.DataDa = RigheDati.Current("DATADDTDA")
            Dati.DataA = RigheDati.Current("DATADDTA")
            ' Appending "" turns a DBNull INVIATO into an empty string before it is mapped to the
            ' send-state enumeration.
            Dati.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, RigheDati.Current("INVIATO") & "")
            Dati.KDocInviato = RigheDati.Current("KDOCINV")
            Dati.KDocArch = RigheDati.Current("KDOCARCH")
            Dati.DataArch = RigheDati.Current("DATAARCH")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Dati = New TestataPOD
        End Try

        Return Dati
    End Function

    ''' <summary>
    ''' Recupera la testata di un POD data la sua chiave
    ''' </summary>
    ''' <param name="Chiave">Chiave del POD da recuperare</param>
    ''' <returns>struttura TestataPOD; se c'è qualcosa che non va la struttura è vuota</returns>
    Public Function RecuperaTestataPOD(ByVal Chiave As Integer) As TestataPOD
        ' Owns its connection for the single read. The inner overload catches its own errors, so
        ' this catch mostly covers failures while opening, and Finally closes the connection on
        ' every path.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passing Nothing as the transaction makes the query run without a transaction.
            Dim ResultTrasp As TestataPOD = RecuperaTestataPOD(DBData, Nothing, Chiave)

            DBData.Close()

            Return ResultTrasp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TestataPOD
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera la testata di un POD data la sua chiave
    ''' </summary>
    ''' <param name="DBData">Azienda: deve essere aperta</param>
    ''' <param name="Chiave">Chiave del POD da recuperare</param>
    ''' <returns>struttura TestataPOD; se c'è qualcosa che non va la struttura è vuota</returns>
    Public Function RecuperaTestataPOD(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As TestataPOD
        ' For callers that hold an open connection but no transaction. It delegates with Nothing
        ' as the transaction.
        Try
            Return RecuperaTestataPOD(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TestataPOD
        End Try
    End Function

    ''' <summary>
    ''' Matches the key together with the current company or with rows whose DITTA is null or empty,
    ''' so shared rows are found too. If several rows match, the loop keeps the last one, and with
    ''' no match the empty TestataPOD built before the loop is returned.
    ''' </summary>
    Public Function RecuperaTestataPOD(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataPOD
        Dim Dati As TestataPOD
        Try
            Dim strSql As String = "SELECT * FROM dt_ddtven_pod WHERE " & _
                "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " & _
                "CHIAVE = " & Chiave
            Dim Cmd As OdbcCommand
            ' An ADO.NET command on a connection with a pending local transaction must carry that
            ' transaction, so the command is built with it whenever one is supplied.
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(strSql, DBData)
            Else
                Cmd = New OdbcCommand(strSql, DBData, DBDataTran)
            End If
            Dim DAdapt As New OdbcDataAdapter(Cmd)
            Dim DTable As New DataTable
            DAdapt.Fill(DTable)
            Dim myEnum As IEnumerator = DTable.Rows.GetEnumerator
            Dati = New TestataPOD
            While myEnum.MoveNext
                Dati = RiempiStrutturaTestataPOD(myEnum)
            End While

            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TestataPOD
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure, so callers must check for Nothing as well as for an empty
    ''' dictionary.
    ''' </summary>
    Public Function RecuperaHashClieFattKDDT(ByVal DataDDTDa As Integer, ByVal DataDDTA As Integer, ByVal FiltroClieFatt As String, ByVal FiltroNazione As Integer, ByVal FiltroLocEstEu As FunzioniAnagrafiche.LocaEst) As Dictionary(Of String, ArrayList)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ResultTrasp As Dictionary(Of String, ArrayList) = RecuperaHashClieFattKDDT(DBData, Nothing, DataDDTDa, DataDDTA, FiltroClieFatt, FiltroNazione, FiltroLocEstEu)

            DBData.Close()

            Return ResultTrasp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same query with no transaction. The filter value passed here reaches the core overload
    ''' positionally.
    ''' </summary>
    Public Function RecuperaHashClieFattKDDT(ByRef DBData As OdbcConnection, ByVal DataDDTDa As Integer, ByVal DataDDTA As Integer, ByVal FiltroClieFatt As String, ByVal FiltroNazione As Integer, ByVal FiltroLocEstEu As FunzioniAnagrafiche.LocaEst) As Dictionary(Of String, ArrayList)
        Try
            Return RecuperaHashClieFattKDDT(DBData, Nothing, DataDDTDa, DataDDTA, FiltroClieFatt, FiltroNazione, FiltroLocEstEu)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The dictionary maps each invoicing customer code to the list of delivery-note keys whose
    ''' holder belongs to it. The customer filter, whatever its name, is compared with
    ''' CODICEINTESTATARIO.
    ''' </summary>
    Public Function RecuperaHashClieFattKDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                            ByVal DataDDTDa As Integer, ByVal DataDDTA As Integer, _
                            ByVal FiltroClieSped As String, ByVal FiltroNazione As Integer, ByVal FiltroLocEstEu As FunzioniAnagrafiche.LocaEst) As Dictionary(Of String, ArrayList)
        Dim DRead As OdbcDataReader = Nothing
        Try
            Dim strSql As String = ""
            Dim Cmd As OdbcCommand = Nothing

            Dim Risultato As New Dictionary(Of String, ArrayList)
            ' Grouping by CHIAVEDDT collapses the several index rows of a delivery note into one,
            ' and the other columns are taken with MAX. The HAVING conditions that follow then
            ' test those aggregated values.
            strSql = "SELECT MAX(CODICEINTESTATARIO) AS CODICEINTESTATARIO, CHIAVEDDT, MAX(DATADDT) AS DATADDT, MAX(NAZIONE_CLIESPED) AS NAZIONE_CLIESPED FROM dt_ddtven_indi WHERE " & _
                        "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " & _
                        "(STATO IS NULL OR STATO = '')"
            strSql &= " GROUP BY CHIAVEDDT"
            ' The date range is inclusive on both ends and compares the integer DATADDT values.
            strSql &= " HAVING DATADDT >= " & DataDDTDa
            strSql &= " AND DATADDT <= " & DataDDTA
            ' An empty or Nothing filter adds no condition. Otherwise the trimmed value goes
            ' through Utility.ValidateString before it is quoted into the SQL.
            If (FiltroClieSped & "").Trim <> "" Then
                strSql &= " AND CODICEINTESTATARIO = '" & Utility.ValidateString((FiltroClieSped & "").Trim, MatchType.Inizio_e_fine) & "'"
            End If
            ' Zero means no nation filter. Any other value is ANDed with the LocaEst condition
            ' below, so contradictory combinations return no rows.
            If FiltroNazione <> 0 Then
                strSql &= " AND NAZIONE_CLIESPED = " & FiltroNazione
            End If
            ' Locale keeps the company's own nation and Estero keeps every other nation. Cee and
            ' ExtraCee pick active, non-empty nation codes other than the company's from
            ' an_nazioni with UE = 1 or UE = 0. Any other enumeration value adds no condition.
            Select Case FiltroLocEstEu
                Case FunzioniAnagrafiche.LocaEst.Locale
                    strSql &= " AND NAZIONE_CLIESPED = " & Login.NazioneAzienda
                Case FunzioniAnagrafiche.LocaEst.Estero
                    strSql &= " AND NAZIONE_CLIESPED <> " & Login.NazioneAzienda
                Case FunzioniAnagrafiche.LocaEst.Cee
                    strSql &= " AND NAZIONE_CLIESPED IN (SELECT CODICE FROM an_nazioni WHERE (STATO IS NULL OR STATO = '') AND CODICE <> '' AND CODICE <> '" & Login.NazioneAzienda & "' AND UE = 1)"
                Case FunzioniAnagrafiche.LocaEst.ExtraCee
                    strSql &= " AND NAZIONE_CLIESPED IN (SELECT CODICE FROM an_nazioni WHERE (STATO IS NULL OR STATO = '') AND CODICE <> '' AND CODICE <> '" & Login.NazioneAzienda & "' AND UE = 0)"
            End Select
            ' Ascending date order means each customer's ArrayList holds its keys from the oldest
            ' delivery note to the newest.
            strSql &= " ORDER BY DATADDT ASC"
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(strSql, DBData)
            Else
                Cmd = New OdbcCommand(strSql, DBData, DBDataTran)
            End If
            DRead = Cmd.ExecuteReader()

            ' RisColl caches each holder's registry record by trimmed code, so each distinct code
            ' is loaded at most once per call.
            Dim RisColl As New Hashtable
            Dim Anag As New AnagraficaElementi
            Dim Elem As New FunzioniElementi(Login)

            While DRead.Read
                If RisColl.ContainsKey((DRead("CODICEINTESTATARIO") & "").Trim) = False Then
                    ' Loads only base registry data, with no addresses and all optional flags
                    ' false. An empty Codice is treated as a failed lookup and aborts the whole
                    ' call, which then returns Nothing, instead of skipping the row.
                    Anag = Elem.PrelevaAnagraficaElementi(DBData, DBDataTran, (DRead("CODICEINTESTATARIO") & "").Trim, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    If (Anag.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & (DRead("CODICEINTESTATARIO") & "").Trim)
                    Else
                        RisColl.Add((DRead("CODICEINTESTATARIO") & "").Trim, Anag)
                    End If
                Else
                    Anag = CType(RisColl.Item((DRead("CODICEINTESTATARIO") & "").Trim), AnagraficaElementi)
                End If

                ' Holders that share an invoicing customer merge into one list. For example,
                ' holders A and B both invoiced to C with notes 10 and 11 give {"C": [10, 11]}. An
                ' empty ClienteFatturazione produces the key "".
                If Risultato.ContainsKey((Anag.ClienteFatturazione & "").Trim) = False Then
                    Risultato.Add((Anag.ClienteFatturazione & "").Trim, New ArrayList)
                End If
                Risultato((Anag.ClienteFatturazione & "").Trim).Add(DRead("CHIAVEDDT"))
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The reader is closed on every exit, including the thrown lookup failure, because the
            ' connection cannot run another command while a reader is open.
            If DRead IsNot Nothing AndAlso DRead.IsClosed = False Then DRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Crea una testata POD
    ''' </summary>
    ''' <returns>Ritorna la chiave del POD creata in caso di successo, -1 in caso di errore</returns>
    Public Function CreaTestataPOD(ByVal NumeroPOD As String, ByVal DataPOD As Integer, ByVal ClieFatt As String, ByVal DataDDTDa As Integer, ByVal DataDDTA As Integer) As Integer
        ' Runs the insert and the read-back in one transaction and commits only when a positive
        ' key comes back.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim Chiave As Integer = CreaTestataPOD(DBData, DBDataTran, NumeroPOD, DataPOD, ClieFatt, DataDDTDa, DataDDTA)

            ' The inner overload reports failure as -1 instead of throwing, so this check turns
            ' that result into an exception that reaches the rollback.
            If Chiave <= 0 Then Throw New Exception("er_CreaTestataPOD_" & NumeroPOD & "_" & DataPOD & "_" & ClieFatt & "_" & DataDDTDa & "_" & DataDDTA)

            DBDataTran.Commit()
            DBData.Close()

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only after the transaction has started.
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()

            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Crea una testata POD
    ''' </summary>
    ''' <returns>Ritorna la chiave del POD creata in caso di successo, -1 in caso di errore</returns>
    Public Function CreaTestataPOD(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NumeroPOD As String, ByVal DataPOD As Integer, ByVal ClieFatt As String, ByVal DataDDTDa As Integer, ByVal DataDDTA As Integer) As Integer
        ' Requires an open connection and a transaction, because the read-back below must see the
        ' row it has just inserted and not yet committed.
        Try
            Dim StrSql As String = "INSERT INTO dt_ddtven_pod(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, " & _
                "CHIAVE, NUMEROPOD, DATAPOD, CLIEFATT, DATADDTDA, DATADDTA, INVIATO, KDOCINV, KDOCARCH, DATAARCH" & _
                ") VALUES"
            ' The key is computed inside the INSERT as MAX(CHIAVE)+1 over the whole table with no
            ' company filter, giving 42 after a maximum of 41 and 1 on an empty table. INVIATO
            ' starts as 'N', and KDOCINV, KDOCARCH and DATAARCH start at 0. ArchiviaDocPOD later
            ' fills KDOCINV, and ArchiviaDocPODFirmato later fills KDOCARCH and DATAARCH.
            StrSql &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''," & _
                "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_pod AS NEWK)," & _
                "'" & Utility.ValidateString((NumeroPOD & "").Trim, MatchType.Inizio_e_fine) & "'," & _
                DataPOD & "," & _
                "'" & Utility.ValidateString((ClieFatt & "").Trim, MatchType.Inizio_e_fine) & "'," & _
                DataDDTDa & "," & DataDDTA & ",'N', 0, 0, 0);"

            Dim Cmd As New OdbcCommand(StrSql, DBData, DBDataTran)
            ' Exactly one inserted row is accepted. Any other count is treated as failure.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_INSERT INTO dt_ddtven_pod")

            ' The new key is read back as the highest CHIAVE among the rows that carry this
            ' session ID in USERINUSE, inside the same transaction. A NULL result cannot be
            ' converted to Integer, so that case ends in the catch and returns -1.
            StrSql = "SELECT MAX(CHIAVE) FROM dt_ddtven_pod WHERE USERINUSE = '" & Login.SessionID & "'"
            Cmd = New OdbcCommand(StrSql, DBData, DBDataTran)
            Dim Chiave As Integer = Cmd.ExecuteScalar
            If Chiave <= 0 Then Throw New Exception("er_SELECT MAX(CHIAVE) FROM dT_ddtven_pod")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Archivia un documento. Se necessario crea il TIPODOC
    ''' </summary>
    ''' <param name="ChiavePOD">chiave del POD</param>
    ''' <param name="IndirizzoFile">file da archiviare</param>
    ''' <returns>True in caso di avvenuto trasferimento. False se ci sono errori</returns>
    Public Function ArchiviaDocPOD(ByVal ChiavePOD As Integer, ByVal IndirizzoFile As String) As Boolean
        ' Uses two separate databases, company data and archive, each with its own transaction.
        ' The company transaction is committed first. Each variable is set to Nothing right after
        ' its commit, so the catch never rolls back a transaction that has already been committed.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArch As New OdbcConnection
        Dim DBArchTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBArch.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBArch.Open()

            DBDataTran = DBData.BeginTransaction
            DBArchTran = DBArch.BeginTransaction

            If ArchiviaDocPOD(DBData, DBDataTran, DBArch, DBArchTran, ChiavePOD, IndirizzoFile) = False Then
                Throw New Exception("er_ArchiviaDocPOD_" & ChiavePOD & "_" & IndirizzoFile)
            End If

            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchTran.Commit()
            DBArchTran = Nothing
            DBData.Close()
            DBArch.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
            If DBArchTran Is Nothing = False Then DBArchTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBArch.State <> ConnectionState.Closed Then
                DBArch.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Archivia un documento. Se necessario crea il TIPODOC
    ''' </summary>
    ''' <param name="DBData">Azienda: deve essere aperta</param>
    ''' <param name="DBArch">Archivio: deve essere aperto</param>
    ''' <param name="ChiavePOD">chiave del POD</param>
    ''' <param name="IndirizzoFile">file da archiviare</param>
    ''' <returns>True in caso di avvenuto trasferimento. False se ci sono errori</returns>
    Public Function ArchiviaDocPOD(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                            ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, _
                                            ByVal ChiavePOD As Integer, ByVal IndirizzoFile As String) As Boolean
        ' Each step needs the results of the previous ones. The steps are: reload the POD, resolve
        ' the document type for the sales causale "DDTPOD", save the file, set the search filters,
        ' queue the document for sending, store the document key in KDOCINV, and set the send
        ' state. Any failed step throws, returns False, and leads the wrapper to roll back both
        ' databases.
        Try
            Dim Fd As New FunzioniDocumentale(Login)

            Dim Pod As TestataPOD = RecuperaTestataPOD(DBData, DBDataTran, ChiavePOD)
            If Pod.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataPOD_" & ChiavePOD)

            Dim TipoDoc As String = Fd.RecuperaTipoDoc_DaCausale(DBData, DBDataTran, "DDTPOD", FunzioniAnagrafiche.TipoCausale.Vendita)
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("er_RecuperaTipoDoc_DaCausale_DDTPOD")

            ' The stored name is "POD_" plus the POD number plus ".pdf", whatever the source file
            ' is called. The call passes the POD key, number, POD date and invoicing customer
            ' along with the fixed "PROOFOFDELIVERY" tag and the archive path type. Any key of
            ' zero or less counts as failure.
            Dim KDocumento As Integer = Fd.SalvaFile(DBData, DBDataTran, DBArch, DBArchTran, _
                            "POD_" & Pod.NumeroPOD & ".pdf", IndirizzoFile, Pod.Chiave, "POD " & Pod.NumeroPOD, TipoDoc, Pod.NumeroPOD, _
                            "PROOFOFDELIVERY", Pod.Chiave, Login.Utente, 0, "pdf", Pod.DataPOD, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Pod.ClieFatt)
            If KDocumento <= 0 Then Throw New Exception("er_SalvaFile_" & IndirizzoFile)

            ' The invoicing customer fills all three customer positions of the search filters.
            If Fd.SettaFiltriRicercaDocumento(DBData, DBDataTran, KDocumento, Pod.ClieFatt, "", 0, "", Pod.ClieFatt, Pod.ClieFatt) = False Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            Dim FTransito As New FunzioniInvioDocumenti(Login)

            ' Places the saved document in the transit area handled by FunzioniInvioDocumenti,
            ' where documents are queued for sending.
            If FTransito.InserisciInDocumentiInAreaDiTransito(DBData, DBDataTran, KDocumento) = False Then
                Throw New Exception("er_InserisciInDocumentiInAreaDiTransito_" & KDocumento)
            End If

            Dim Where As New StringCollection
            Where.Add("CHIAVE = " & Pod.Chiave)
            ' SetFlag writes the document key into KDOCINV of the row matched by the Where list.
            ' Any result other than 1 is treated as failure.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_pod", KDocumento, "KDOCINV", Where) <> 1 Then
                Throw New Exception("er_Utility.SetFlag_KPOD_" & Pod.Chiave)
            End If

            ' The send state is computed from the saved document and then stored on it, after the
            ' POD row has been linked.
            Dim Stato As StatoInvioDocumento = Fd.CalcolaStatoInvioDocumento(DBData, DBDataTran, KDocumento)
            If Fd.SettaStatoInvioDocumento(DBData, DBDataTran, KDocumento, Stato) = False Then
                Throw New Exception("er_SettaStatoInvioDocumento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Archivia un documento. Se necessario crea il TIPODOC
    ''' </summary>
    ''' <param name="ChiavePOD">chiave del POD</param>
    ''' <param name="OriginalUploadedFile">file da archiviare</param>
    ''' <param name="FileTemporaneo">file da archiviare</param>
    ''' <returns>True in caso di avvenuto trasferimento. False se ci sono errori</returns>
    Public Function ArchiviaDocPODFirmato(ByVal ChiavePOD As Integer, OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        ' Same two-database transaction pattern as ArchiviaDocPOD. Both variables are cleared
        ' after their commits so the catch does not roll back committed work.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArch As New OdbcConnection
        Dim DBArchTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBArch.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBArch.Open()

            DBDataTran = DBData.BeginTransaction
            DBArchTran = DBArch.BeginTransaction

            If ArchiviaDocPODFirmato(DBData, DBDataTran, DBArch, DBArchTran, ChiavePOD, OriginalUploadedFile, FileTemporaneo) = False Then
                Throw New Exception("er_ArchiviaDocPOD_" & ChiavePOD & "_" & OriginalUploadedFile & "_" & FileTemporaneo)
            End If

            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchTran.Commit()
            DBArchTran = Nothing
            DBData.Close()
            DBArch.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
            If DBArchTran Is Nothing = False Then DBArchTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBArch.State <> ConnectionState.Closed Then
                DBArch.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Archivia un documento. Se necessario crea il TIPODOC
    ''' </summary>
    ''' <param name="DBData">Azienda: deve essere aperta</param>
    ''' <param name="DBArch">Archivio: deve essere aperto</param>
    ''' <param name="ChiavePOD">chiave del POD</param>
    ''' <param name="OriginalUploadedFile">file originale archiviato da archiviare</param>
    ''' <param name="FileTemporaneo">file da archiviare</param>
    ''' <returns>True in caso di avvenuto trasferimento. False se ci sono errori</returns>
    Public Function ArchiviaDocPODFirmato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                            ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, _
                                            ByVal ChiavePOD As Integer, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        ' Differs from ArchiviaDocPOD in several ways. The name and extension come from
        ' OriginalUploadedFile, and the content comes from decrypting FileTemporaneo. The document
        ' date is today and the document is not queued for sending. The POD row records the key in
        ' KDOCARCH and the archive date in DATAARCH, and KDOCINV is left unchanged.
        Try
            Dim Fd As New FunzioniDocumentale(Login)

            Dim Pod As TestataPOD = RecuperaTestataPOD(DBData, DBDataTran, ChiavePOD)
            If Pod.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataPOD_" & ChiavePOD)

            Dim EstensioneFileAnteprima As String = ""
            Dim NomeFile As String = ""
            Dim ContenutoBinarioFile As String = ""
            Dim OriginalNomeFile As String = OriginalUploadedFile & ""
            ' The extension keeps its leading dot, e.g. "C:\in\scan.pdf" gives ".pdf", and a name
            ' without a dot after the last backslash gets an empty extension.
            EstensioneFileAnteprima = If(OriginalNomeFile.LastIndexOf(".") > OriginalNomeFile.LastIndexOf("\"), OriginalNomeFile.Substring(OriginalNomeFile.LastIndexOf("."), OriginalNomeFile.Length - OriginalNomeFile.LastIndexOf(".")), "")
            ' Takes the text after the last backslash. With no backslash, LastIndexOf returns -1
            ' and the whole string is kept, so "D:\pod\firma.p7m" gives "firma.p7m" and
            ' "firma.p7m" stays the same.
            NomeFile = OriginalNomeFile.ToString.Substring(OriginalNomeFile.LastIndexOf("\") + 1)
            ' The decrypted content is passed to SalvaFile in the position where ArchiviaDocPOD
            ' passes a file path.
            ContenutoBinarioFile = Utility.DecryptData(FileTemporaneo)

            ' This call passes two extra empty strings compared with the overload used in
            ' ArchiviaDocPOD.
            Dim TipoDoc As String = Fd.RecuperaTipoDoc_DaCausale(DBData, DBDataTran, "DDTPOD", FunzioniAnagrafiche.TipoCausale.Vendita, "", "")
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("er_RecuperaTipoDoc_DaCausale_DDTPOD")

            ' The extension loses its dots before it is passed, so ".p7m" becomes "p7m". The
            ' document date is today formatted as yyyyMMdd and parsed to an integer, and the POD
            ' number and description positions are left as 0 and "".
            Dim KDocumento As Integer = Fd.SalvaFile(DBData, DBDataTran, DBArch, DBArchTran,
                NomeFile, ContenutoBinarioFile, 0, "", TipoDoc, "", "PROOFOFDELIVERY", Pod.Chiave, Login.Utente, 0, EstensioneFileAnteprima.Replace(".", ""),
                Integer.Parse(Date.Today.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Pod.ClieFatt)

            ' A zero document key returns False without logging, and the wrapper still rolls back
            ' both transactions.
            If KDocumento = 0 Then Return False

            If Not Fd.SettaFiltriRicercaDocumento(DBData, DBDataTran, KDocumento, Pod.ClieFatt, "", 0, "", Pod.ClieFatt, Pod.ClieFatt) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            Dim Where As New StringCollection
            Where.Add("CHIAVE = " & Pod.Chiave)
            ' Records the archived document's key in KDOCARCH. Any result other than exactly one
            ' updated row aborts the operation.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_pod", KDocumento, "KDOCARCH", Where) <> 1 Then
                Throw New Exception("er_Utility.SetFlag_KPOD_" & Pod.Chiave)
            End If

            ' DATAARCH receives today's date as a yyyyMMdd string, written through the same Where
            ' list and checked the same way.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_pod", Date.Today.ToString("yyyyMMdd"), "DATAARCH", Where) <> 1 Then
                Throw New Exception("er_Utility.SetFlag_KPOD_" & Pod.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
