Imports Ionic.Zip
Imports System.Data.odbc
Imports System.Xml.Serialization
Imports Siberix.ReportWriter

Imports PWKernel.PWEngine

Partial Public Class FunzioniPegasoWeb

#Region " Declaration "

#End Region
#Region " jobMonitor "
#Region " Recupera infoJob per tabella "
    ''' <summary>
    ''' Recupera infoJob in base a code Job
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema</param>
    Public Function RecuperainfoJob(ByRef DBsys As odbcConnection, ByRef DBsysTran As odbcTransaction, ByVal codeJobe As String) As infoJob
        Try
            Dim itemJob As New infoJob
            itemJob = Nothing

            'costruisco la commandField
            Dim fieldCmn As String = "SELECT * FROM an_backgroundtask WHERE " _
                                    & "(DITTA=? " _
                                    & "OR DITTA='' OR DITTA IS NULL)" _
                                    & " AND CODICE=?" _
                                    & " ORDER BY COALESCE(DITTA,'');"
            Dim ListCMD As odbcCommand
            ' ADO.NET requires a command to be enlisted in a transaction that is open on its
            ' connection, so the transaction is passed whenever the caller has one.
            If DBsysTran Is Nothing Then
                ListCMD = New odbcCommand(fieldCmn, DBsys)
            Else
                ListCMD = New odbcCommand(fieldCmn, DBsys, DBsysTran)
            End If
            ' The firm filter also accepts rows whose DITTA is blank or NULL, so those settings
            ' apply to every firm. Appending "" turns a Nothing company into an empty string,
            ' which then matches only the shared rows.
            ListCMD.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ListCMD.Parameters.AddWithValue("CODICE", codeJobe & "")
            Dim UCMD As New OdbcDataAdapter(ListCMD)

            Dim UDSet As New DataTable
            UCMD.Fill(UDSet)
            ' Each matching row overwrites the previous one. Rows are ordered so that a firm row
            ' comes after the shared rows and wins. With no rows the
            ' method returns the initial value.
            For Each row In UDSet.Rows
                itemJob.Codice = row("CODICE")
                itemJob.Ditta = row("DITTA")
                itemJob.Percorso = row("PERCORSO")
                itemJob.PercorsoDizionario = row("PERCORSODIZIONARIO")
                itemJob.Origine = row("ORIGINE")
                itemJob.DataBaseOrigine = row("DBORIGINE")
                itemJob.UserOrigine = row("USERORIGINE")
                itemJob.PasswordOrigine = row("PASSWORDORIGINE")
                itemJob.TabellaOrigine = row("NOMETABELLAORIGINE")
                itemJob.Destinazione = row("DESTINAZIONE")
                itemJob.DataBaseDestinazione = row("DBDESTINAZIONE")
                itemJob.UserDestinazione = row("USERDESTINAZIONE")
                itemJob.PasswordDestinazione = row("PASSWORDDESTINAZIONE")
                itemJob.TabellaDestinazione = row("NOMETABELLADESTINAZIONE")
                itemJob.Indici = row("INDICI")
                itemJob.Azione = row("AZIONE")
                itemJob.LimiteInizio = row("LIMITEINIZIO")
                itemJob.LimiteFine = row("LIMITEFINE")
                itemJob.CampiDaImportare = row("CAMPIDAIMPORTARE")
                itemJob.WhereConditions = row("WHERECONDITIONS")
                ' A blank or NULL NASCOSTO means hidden. Any text other than True or False makes
                ' Boolean.Parse throw, and the method then returns Nothing.
                itemJob.Nascosto = True
                If (row("NASCOSTO") & "").trim <> "" Then
                    itemJob.Nascosto = Boolean.Parse(row("NASCOSTO") & "")
                End If
                itemJob.Semaforo = row("SEMAFORO")
            Next

            Return (itemJob)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)

        End Try


    End Function

#End Region
    ''' <summary>
    ''' RigheDati must already be positioned on a row by a successful MoveNext. Any error is logged
    ''' and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturajobMonitor(ByRef RigheDati As IEnumerator) As FunzioniPegasoWeb.jobMonitor
        Try
            Dim itemjob As New FunzioniPegasoWeb.jobMonitor
            itemjob = Nothing
            itemjob.Chiave = RigheDati.Current("CHIAVE")
            itemjob.codiceJob = RigheDati.Current("CODICEJOB")
            itemjob.tipoJob = RigheDati.Current("TIPOJOB")
            itemjob.utenteImmissione = RigheDati.Current("UTENTEIMMISSIONE")
            itemjob.DataOraImmissione = RigheDati.Current("DATAORAIMMISSIONE")
            itemjob.sessionID = RigheDati.Current("SESSIONID")
            itemjob.Parametri = RigheDati.Current("PARAMETRI")
            itemjob.codaJob = RigheDati.Current("CODAJOB")
            ' INIZIO and FINE are NULL until the run starts and ends. They are then left at their
            ' default value instead of being converted.
            If RigheDati.Current("INIZIO") IsNot DBNull.Value Then
                itemjob.Inizio = RigheDati.Current("INIZIO")
            End If
            If RigheDati.Current("FINE") IsNot DBNull.Value Then
                itemjob.Fine = RigheDati.Current("FINE")
            End If
            itemjob.statoJob = RigheDati.Current("STATOJOB")
            itemjob.Avanzamento = RigheDati.Current("AVANZAMENTO")
            itemjob.noteEsito = RigheDati.Current("NOTEESITO")
            itemjob.kJobSched = RigheDati.Current("KJOBSCHED")
            itemjob.Analizzato = RigheDati.Current("ANALIZZATO")
            itemjob.credentialUser = RigheDati.Current("CREDENTIALUSER")
            itemjob.credentialPwd = RigheDati.Current("CREDENTIALPWD")
            itemjob.Hide = RigheDati.Current("HIDE")
            itemjob.oraMinAvvio = RigheDati.Current("ORAMINAVVIO")
            itemjob.oraMaxAvvio = RigheDati.Current("ORAMAXAVVIO")
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        End Try

    End Function

#Region " Recupera Job Da Chiave "
    ''' <summary>
    ''' - Recupera il jobMonitor che corrisponde alla chiave specificata.
    ''' - Apre e chiude la connessione col DB di sistema.
    ''' </summary>
    Public Function RecuperajobMonitor(ByVal chiave As Integer) As FunzioniPegasoWeb.jobMonitor
        Dim DBSys As New odbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            ' The connection opened here is passed on with no transaction.
            Dim itemjob As FunzioniPegasoWeb.jobMonitor = RecuperajobMonitor(DBSys, Nothing, chiave)
            DBSys.Close()
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            ' State 0 is ConnectionState.Closed. This also closes the connection when the query
            ' threw before the explicit Close.
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function
    ''' <summary>
    ''' - Recupera il jobMonitor che corrisponde alla chiave specificata.
    ''' - Utilizza la connessione specificata, lasciandola aperta per operazioni successive.
    ''' </summary>
    Public Function RecuperajobMonitor(ByRef DBsys As odbcConnection, ByVal chiave As Integer) As FunzioniPegasoWeb.jobMonitor
        Try
            Dim itemjob As FunzioniPegasoWeb.jobMonitor = RecuperajobMonitor(DBsys, Nothing, chiave)
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        End Try
    End Function
    ''' <summary>
    ''' - Recupera il jobMonitor che corrisponde alla chiave specificata.
    ''' - Utilizza la connessione e transazione specificate, lasciandole attive per operazioni successive.
    ''' </summary>
    Public Function RecuperajobMonitor(ByRef DBsys As odbcConnection, ByRef DBsysTran As odbcTransaction, ByVal chiave As Integer) As FunzioniPegasoWeb.jobMonitor
        Try
            Dim itemjob As New FunzioniPegasoWeb.jobMonitor
            itemjob = Nothing

            'costruisco la commandField
            Dim fieldCmn As String = "SELECT * FROM pw_jobmonitor " _
                                    & "WHERE CHIAVE=" & chiave
            Dim ListCMD As odbcCommand
            If DBsysTran Is Nothing Then
                ListCMD = New odbcCommand(fieldCmn, DBsys)
            Else
                ListCMD = New odbcCommand(fieldCmn, DBsys, DBsysTran)
            End If
            Dim UCMD As New OdbcDataAdapter(ListCMD)

            Dim UDSet As New DataTable
            UCMD.Fill(UDSet)
            Dim righe As IEnumerator = UDSet.Rows.GetEnumerator
            ' A key should match at most one row, but the last row read wins. Both "not found" and
            ' "error" return Nothing, so callers cannot tell them apart.
            While righe.MoveNext
                itemjob = RiempiStrutturajobMonitor(righe)
            End While

            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)

        End Try
    End Function
#End Region
#Region " Recupera ultimo jobMonitor effettuato per tabella "
    ''' <summary>
    ''' - Recupera il record con lo stato più recente
    ''' - Se i parametri sono resi su una business rul, utilizzando
    ''' l'apposita variable è possibile recuperare appunto la tabella
    ''' che si copia.
    ''' </summary>
    Public Function RecuperaLastjobDone(ByVal codiceJob As String, Optional ByVal ParametriLike As String = "") As jobMonitor
        Dim DBsys As New odbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' Nothing is passed as the transaction, so the query runs outside any transaction.
            Dim itemjob As jobMonitor = RecuperaLastjobDone(DBsys, Nothing, codiceJob, ParametriLike)
            DBsys.Close()
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If DBsys.State <> 0 Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' - Recupera il record con lo stato più recente, utilizzando la connessione indicata.
    ''' - Lascia aperta la connessione e non esegue il commit.
    ''' - Se i parametri sono resi su una business rul, utilizzando
    ''' l'apposita variable è possibile recuperare appunto la tabella
    ''' che si copia.
    ''' </summary>
    Public Function RecuperaLastjobDone(ByRef DBsys As odbcConnection, ByVal codiceJob As String, Optional ByVal ParametriLike As String = "") As jobMonitor
        Try
            Dim itemjob As jobMonitor = RecuperaLastjobDone(DBsys, Nothing, codiceJob, ParametriLike)
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        End Try
    End Function
    ''' <summary>
    ''' - Recupera il record con lo stato più recente, utilizzando la connessione e transazione indicata.
    ''' - Lascia aperta la connessione e non esegue il commit o rollback.
    ''' - Se i parametri sono resi su una business rul, utilizzando
    ''' l'apposita variable è possibile recuperare appunto la tabella
    ''' che si copia.
    ''' </summary>
    Public Function RecuperaLastjobDone(ByRef DBsys As odbcConnection, ByRef DBsysTran As odbcTransaction, ByVal codiceJob As String, Optional ByVal ParametriLike As String = "") As jobMonitor
        Try
            ' If no finished run matches, this initial value is returned.
            Dim itemjob As New jobMonitor
            itemjob = Nothing

            'costruisco la commandField
            Dim fieldCmn As String = "SELECT * FROM pw_jobmonitor" _
                                    & " WHERE (DITTA=?" _
                                    & " OR DITTA='' OR DITTA IS NULL)" _
                                    & " AND CODICEJOB=?"
            ' Both the outer query and the subquery keep only rows in state jobsState.Fine. VB
            ' writes the enum into the SQL as its numeric value, so the text depends on the enum's
            ' numbering.
            If ParametriLike <> "" Then
                fieldCmn = fieldCmn & " AND PARAMETRI LIKE ?"
            End If
            fieldCmn = fieldCmn & " AND STATOJOB=" & jobsState.Fine
            ' The subquery finds the latest FINE for this job and firm. Rows whose FINE is NULL
            ' never equal that maximum. The LIKE filter sits in the subquery, where it decides
            ' which end time counts, and in the outer query, which then matches only finished
            ' rows of the same job and firm that pass the filter and end at that exact time.
            fieldCmn = fieldCmn & " AND FINE = " _
                              & "(SELECT MAX(FINE) FROM pw_jobmonitor" _
                                    & " WHERE (DITTA=?" _
                                    & " OR DITTA='' OR DITTA IS NULL)" _
                                    & " AND CODICEJOB=?"
            If ParametriLike <> "" Then
                fieldCmn = fieldCmn & " AND PARAMETRI LIKE ?"
            End If
            fieldCmn = fieldCmn & " AND STATOJOB= " & jobsState.Fine & ")"
            Dim ListCMD As odbcCommand
            If DBsysTran Is Nothing Then
                ListCMD = New odbcCommand(fieldCmn, DBsys)
            Else
                ListCMD = New odbcCommand(fieldCmn, DBsys, DBsysTran)
            End If
            ' ODBC parameters are positional, and the names given here are ignored. The order must
            ' follow the placeholders: outer DITTA, outer CODICEJOB, outer PARAMETRI when present,
            ' subquery DITTA, subquery CODICEJOB, then subquery PARAMETRI when present.
            ListCMD.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ListCMD.Parameters.AddWithValue("CODICEJOB", codiceJob & "")
            If ParametriLike <> "" Then
                ListCMD.Parameters.AddWithValue("PARAMETRI", "%" & ParametriLike & "%")
            End If
            ListCMD.Parameters.AddWithValue("DITTAMAX", Login.Azienda & "")
            ListCMD.Parameters.AddWithValue("CODICEJOBMAX", codiceJob & "")
            If ParametriLike <> "" Then
                ' Wrapping the value in % gives a substring match. Any % or _ inside ParametriLike
                ' also acts as a wildcard.
                ListCMD.Parameters.AddWithValue("PARAMETRI", "%" & ParametriLike & "%")
            End If
            Dim UCMD As New OdbcDataAdapter(ListCMD)

            Dim UDSet As New DataTable
            UCMD.Fill(UDSet)
            Dim righe As IEnumerator = UDSet.Rows.GetEnumerator
            ' Several rows can share the maximum FINE. Only the first row the driver returns is
            ' used.
            While righe.MoveNext
                itemjob = RiempiStrutturajobMonitor(righe)
                Exit While
            End While

            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)

        End Try
    End Function
#End Region
#Region " Recupera ultimo jobMonitor per tabella "
    ''' <summary>
    ''' - RecuperaLastjob effettuato, senza considerare lo stato,
    ''' ma la data inizio job se presente, [oppure la data di immissione]
    ''' - Se i parametri sono resi su una business rul, utilizzando
    ''' l'apposita variable è possibile recuperare appunto la tabella
    ''' che si copia.
    ''' </summary>
    Public Function RecuperaLastjob(ByVal codiceJob As String, Optional ByVal ParametriLike As String = "") As jobMonitor
        Dim DBsys As New odbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim itemjob As jobMonitor = RecuperaLastjob(DBsys, Nothing, codiceJob, ParametriLike)
            DBsys.Close()
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If DBsys.State <> 0 Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' - RecuperaLastjob effettuato, senza considerare lo stato,
    ''' ma la data inizio job se presente, [oppure la data di immissione]
    ''' - Se i parametri sono resi su una business rul, utilizzando
    ''' l'apposita variable è possibile recuperare appunto la tabella
    ''' che si copia.
    ''' </summary>
    Public Function RecuperaLastjob(ByRef DBsys As odbcConnection, ByVal codiceJob As String, Optional ByVal ParametriLike As String = "") As jobMonitor
        Try
            Dim itemjob As jobMonitor = RecuperaLastjob(DBsys, Nothing, codiceJob, ParametriLike)
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        End Try

    End Function
    ''' <summary>
    ''' - RecuperaLastjob effettuato, senza considerare lo stato,
    ''' ma la data inizio job se presente, [oppure la data di immissione]
    ''' - Se i parametri sono resi su una business rul, utilizzando
    ''' l'apposita variable è possibile recuperare appunto la tabella
    ''' che si copia.
    ''' </summary>
    Public Function RecuperaLastjob(ByRef DBsys As odbcConnection, ByRef DBsysTran As odbcTransaction, ByVal codiceJob As String, Optional ByVal ParametriLike As String = "") As jobMonitor
        Try
            Dim itemjob As New jobMonitor
            itemjob = Nothing

            'costruisco la commandField
            Dim fieldCmn As String = "SELECT * FROM pw_jobmonitor WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICEJOB=?"
            If ParametriLike <> "" Then
                fieldCmn = fieldCmn & " AND PARAMETRI LIKE ?"
            End If
            ' Runs that have not started yet have no INIZIO, so they are ranked by their insertion
            ' time instead.
            fieldCmn = fieldCmn & " ORDER BY COALESCE(INIZIO, DATAORAIMMISSIONE) DESC"
            ' Only the first row is read below in any case.
            fieldCmn = fieldCmn & Utility.SQL_Paginate(0, 1)
            Dim ListCMD As odbcCommand
            If DBsysTran Is Nothing Then
                ListCMD = New odbcCommand(fieldCmn, DBsys)
            Else
                ListCMD = New odbcCommand(fieldCmn, DBsys, DBsysTran)
            End If
            ListCMD.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ListCMD.Parameters.AddWithValue("CODICEJOB", codiceJob & "")
            If ParametriLike <> "" Then
                ListCMD.Parameters.AddWithValue("PARAMETRI", "%" & ParametriLike & "%")
            End If
            Dim UCMD As New OdbcDataAdapter(ListCMD)

            Dim UDSet As New DataTable
            UCMD.Fill(UDSet)
            Dim righe As IEnumerator = UDSet.Rows.GetEnumerator
            ' At most one row is read, so the paging clause and this check agree on a single
            ' result.
            If righe.MoveNext Then
                itemjob = RiempiStrutturajobMonitor(righe)
            End If

            Return (itemjob)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)

        End Try
    End Function
#End Region
#Region " Recupera jobMonitor dai parametri dell'entry "
    ''' <summary>
    ''' Overload che crea e gestisce la connessione
    ''' </summary>
    Public Function RecuperajobMonFromUserPara(ByVal codeJob As String, ByVal user As String, ByVal para As String) As jobMonitor
        Dim DBsys As New odbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim itemjob As jobMonitor = RecuperajobMonFromUserPara(DBsys, Nothing, codeJob, user, para)
            DBsys.Close()
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If DBsys.State <> 0 Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' overload per richiedere la sola connessione
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema</param>
    Public Function RecuperajobMonFromUserPara(ByRef DBsys As odbcConnection, ByVal codeJob As String, ByVal user As String, ByVal para As String) As jobMonitor
        Try
            Dim itemjob As jobMonitor = RecuperajobMonFromUserPara(DBsys, Nothing, codeJob, user, para)
            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Overload commandField o fornito da chiamante in grado di 
    ''' condividere la transaction e senza commit
    ''' </summary>
    ''' <param name="DBsys">Connessione al DB di sistema</param>
    Public Function RecuperajobMonFromUserPara(ByRef DBsys As odbcConnection, ByRef DBsysTran As odbcTransaction, ByVal codeJob As String, ByVal user As String, ByVal para As String) As jobMonitor
        Try
            Dim itemjob As New jobMonitor
            itemjob = Nothing

            'costruisco la commandField
            Dim fieldCmn As String = "SELECT * FROM pw_jobmonitor" _
                                    & " WHERE CODICEJOB=?"
            fieldCmn = fieldCmn & " AND UTENTEIMMISSIONE=?"
            ' The test trims, but the value bound below is untrimmed and compared with exact
            ' equality. A para that is Nothing, empty or only spaces drops the PARAMETRI
            ' condition, so any parameters match.
            If If(para, "").Trim <> "" Then
                fieldCmn = fieldCmn & " AND PARAMETRI=?"
            End If

            Dim ListCMD As odbcCommand
            If DBsysTran Is Nothing Then
                ListCMD = New odbcCommand(fieldCmn, DBsys)
            Else
                ListCMD = New odbcCommand(fieldCmn, DBsys, DBsysTran)
            End If
            ' These must be added in the same order as the placeholders, with PARAMETRI only when
            ' its condition was added above.
            ListCMD.Parameters.AddWithValue("CODICEJOB", codeJob & "")
            ListCMD.Parameters.AddWithValue("UTENTEIMMISSIONE", user & "")
            If If(para, "").Trim <> "" Then
                ListCMD.Parameters.AddWithValue("PARAMETRI", para)
            End If
            Dim UCMD As New OdbcDataAdapter(ListCMD)

            Dim UDSet As New DataTable
            UCMD.Fill(UDSet)
            Dim righe As IEnumerator = UDSet.Rows.GetEnumerator
            ' When several entries match, the last one read is returned.
            While righe.MoveNext
                itemjob = RiempiStrutturajobMonitor(righe)
            End While

            Return (itemjob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)

        End Try
    End Function
#End Region
#Region " Inserisci nuovo job Monitor "
    ''' <summary>
    ''' - Overload per inserimento che crea e gestisce la connessione.
    ''' </summary>
    Public Function InserisciJobMonitor(ByVal codiceJob As String,
                                        ByVal tipoJob As jobsType,
                                        ByVal utenteImmissione As String,
                                        ByVal DataOraImmissione As Date,
                                        ByVal SessionID As String,
                                        ByVal Parametri As String,
                                        ByVal codaJob As String,
                                        ByVal kJobSched As Integer,
                                        ByVal credentialUser As String,
                                        ByVal credentialPwd As String,
                                        ByVal hide As Boolean,
                                        ByVal oraMinAvvio As Decimal,
                                        ByVal oraMaxAvvio As Decimal) As Integer
        Dim DBsys As New odbcConnection
        Dim DBsysTran As odbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' This overload owns the connection and the transaction. The inner insert neither
            ' commits nor rolls back.
            DBsysTran = DBsys.BeginTransaction
            Dim ChiaveJob As Integer = InserisciJobMonitor(DBsys, DBsysTran, codiceJob, tipoJob, utenteImmissione, DataOraImmissione, SessionID, Parametri, codaJob, kJobSched, credentialUser, credentialPwd,
                 hide, oraMinAvvio, oraMaxAvvio)
            ' A key of zero or less is treated as a failed insert. Throwing sends it to the
            ' rollback path, so nothing stays half written.
            If ChiaveJob <= 0 Then
                Throw New Exception("er_InserisciJobMonitor")
            End If
            DBsysTran.Commit()
            Return (ChiaveJob)
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' Every failure, including a rejected key, is reported to the caller as -1.
            Return (-1)

        Finally
            If DBsys.State <> 0 Then DBsys.Close()

        End Try
    End Function

#End Region


#End Region

End Class
