' Launches jobs as external executables and checks whether movement blocks stop an element,
' product, sales order or sales delivery note from being used by a given function. LanciaJob
' writes the job to the monitor table and commits that on its own. Then, if the current time is
' inside the allowed start window, LanciaJob_exe runs the queue, lock and already-running checks
' in a second transaction, builds the command line, starts the exe and moves the scheduler's next
' start forward. Times are decimals whose fraction holds the minutes, so 8.30 means 08:30. The
' block checks are overload chains that open a connection when none is given and return error
' codes instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Data.SqlClient
Imports System.Data
Imports PWKernel.FunzioniPassword
Imports PWKernel.FunzioniConnessioni
Imports PWKernel.FunzioniCondiviseWebServices
Imports System.Collections.Specialized
Imports System.Web
Imports PWKernel.FunzioniFileManager


Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Returns the new monitor key, or -1 on any failure. The key is also returned when the start
    ''' window is closed: the job is then recorded but not launched.
    ''' </summary>
    Public Function LanciaJob(ByRef DBsys As OdbcConnection, ByVal kJobSched As Integer, ByVal codiceJob As String, ByVal tipoJob As jobsType, ByVal codeDitta As String, ByVal utenteImmissione As String, ByVal DataOraImmissione As Date, _
                              ByVal SessionID As String, ByVal Parametri As String, ByVal codaJob As String, ByVal credentialUser As String, ByVal credentialPwd As String, ByVal Hide As Boolean,
                              ByVal oraMinAvvio As Decimal, ByVal oraMaxAvvio As Decimal) As Integer 'Funzione richiamata da utilizzi giornalieri, quindi apre e chiude la transazione
        Dim kJob As Integer = 0
        Dim DBsysTran As OdbcTransaction = Nothing

        Try
            DBsysTran = DBsys.BeginTransaction
            ' The monitor row is committed before the launch, so the job stays recorded even if
            ' LanciaJob_exe later fails. In that case it is marked as an error rather than
            ' removed.
            kJob = InserisciJobMonitor(DBsys, DBsysTran, codiceJob, tipoJob, utenteImmissione, DataOraImmissione, SessionID, Parametri, codaJob, kJobSched, credentialUser, credentialPwd, Hide, oraMinAvvio, oraMaxAvvio)
            If kJob <= 0 Then Throw New Exception("er_InserisciJobMonitor")
            DBsysTran.Commit()
            ' Clearing the reference keeps the Catch block from rolling back a transaction that
            ' has already been committed.
            DBsysTran = Nothing

            If checkAvviaJob(oraMinAvvio, oraMaxAvvio) Then
                If Not LanciaJob_exe(DBsys, kJob, kJobSched, codiceJob, tipoJob, codeDitta, utenteImmissione, DataOraImmissione, SessionID, Parametri, codaJob, credentialUser, credentialPwd, Hide) Then Throw New Exception("er_LanciaJob_exe_" & kJob)
            End If

            LanciaJob = kJob
        Catch ex As Exception
            If kJob > 0 Then
                ' This uses the overload that takes no connection, so the error state is written
                ' apart from DBsys. If this update fails, the new exception leaves the method
                ' instead of returning -1.
                If Not aggJobMonitorState(kJob, jobsState.Errore, "", ex.Message) Then Throw New Exception("er_aggJobMonitorState_" & kJob)
            End If
            Utility.LogRecord(ex, Login.Utente)
            If DBsysTran IsNot Nothing Then
                DBsysTran.Rollback()
            End If
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the transaction commits, including the cases where the job was only marked
    ''' Locked or the queue check said no. Returns False after logging and rolling back on any
    ''' error.
    ''' </summary>
    Public Function LanciaJob_exe(ByRef DBsys As OdbcConnection, ByVal kJob As Integer, ByVal kJobSched As Integer, ByVal codiceJob As String, ByVal tipoJob As jobsType, ByVal codeDitta As String, ByVal utenteImmissione As String, ByVal DataOraImmissione As Date, _
                                  ByVal SessionID As String, ByVal Parametri As String, ByVal codaJob As String, ByVal credentialUser As String, ByVal credentialPwd As String, ByVal Hide As Boolean) As Boolean 'Funzione richiamata da utilizzi giornalieri, quindi apre e chiude la transazione
        Dim DBsysTran As OdbcTransaction = Nothing

        Try
            DBsysTran = DBsys.BeginTransaction

            Dim info As infoJob = RecuperainfoJob(DBsys, DBsysTran, codiceJob)
            ' A job definition with a blank code counts as not found.
            If If(info.Codice, "").Trim = "" Then Throw New Exception("er_RecuperainfoJob_" & codiceJob)
            ' When the queue check is false, nothing is launched, no state changes and no
            ' reschedule happens, yet the method still commits and returns True.
            If ControllaCodaJob(DBsys, DBsysTran, codaJob, codeDitta) Then
                Dim trovato As Boolean = False
                If ControllaLock(DBsys, DBsysTran, info.Semaforo, codeDitta) Then
                    ' codeNo means the executable is not running, so launching may go ahead.
                    If Utility.CheckExeRunnig(info.Percorso) = TelnoVan.TelnoVan.stResult.codeNo Then
                        Dim ParametriExe As String = ""
                        ' The full copy-style command line is built only when all six source and
                        ' target fields are filled. In that case the caller's Parametri is
                        ' ignored.
                        If info.Origine.Trim <> "" AndAlso
                            info.DataBaseOrigine.Trim <> "" AndAlso
                            info.TabellaOrigine.Trim <> "" AndAlso
                            info.Destinazione.Trim <> "" AndAlso
                            info.DataBaseDestinazione.Trim <> "" AndAlso
                            info.TabellaDestinazione.Trim <> "" Then
                            ' Every token is preceded by a space, so the finished string starts
                            ' with a space. User and password tokens are appended even when they
                            ' are empty.
                            ParametriExe = ParametriExe & " " & info.Origine & " " & info.DataBaseOrigine & " " & info.UserOrigine & " " & info.PasswordOrigine & " " & info.TabellaOrigine
                            ParametriExe = ParametriExe & " " & info.Destinazione & " " & info.DataBaseDestinazione & " " & info.UserDestinazione & " " & info.PasswordDestinazione & " " & info.TabellaDestinazione
                            ' Empty optional settings become fixed placeholder words or 0, so the
                            ' executable always receives 16 tokens in the same positions.
                            If info.Azione.Trim <> "" Then
                                ParametriExe = ParametriExe & " " & info.Azione
                            Else
                                ParametriExe = ParametriExe & " nessunaazione"
                            End If
                            If info.Indici.Trim <> "" Then
                                ParametriExe = ParametriExe & " " & info.Indici
                            Else
                                ParametriExe = ParametriExe & " nessunindice"
                            End If
                            If info.LimiteInizio.Trim <> "" Then
                                ParametriExe = ParametriExe & " " & info.LimiteInizio
                            Else
                                ParametriExe = ParametriExe & " 0"
                            End If
                            If info.LimiteFine.Trim <> "" Then
                                ParametriExe = ParametriExe & " " & info.LimiteFine
                            Else
                                ParametriExe = ParametriExe & " 0"
                            End If
                            If info.CampiDaImportare.Trim <> "" Then
                                ParametriExe = ParametriExe & " " & info.CampiDaImportare
                            Else
                                ParametriExe = ParametriExe & " nessuncampodaimportare"
                            End If
                            If info.WhereConditions.Trim <> "" Then
                                ParametriExe = ParametriExe & " " & info.WhereConditions
                            Else
                                ParametriExe = ParametriExe & " nessunawhereconditions"
                            End If
                        ElseIf info.WhereConditions.Trim.Trim <> "" AndAlso Parametri Is Nothing Then
                            ParametriExe = ParametriExe & " " & info.WhereConditions
                        ElseIf Parametri IsNot Nothing Then
                            ParametriExe = ParametriExe & " " & Parametri
                        End If
                        ' info.Nascosto from the job definition decides visibility here; the Hide
                        ' argument of this method is not used.
                        If Not Utility.lanciaExe(kJob, codiceJob, codeDitta, info.Percorso, credentialUser, credentialPwd, info.Nascosto, ParametriExe) Then Throw New Exception("er_lanciaExe_" & codiceJob & "_k" & kJob)
                    Else
                        ' CheckExeRunnig is called a second time to tell an error apart from
                        ' "already running". Only codeErrore aborts; any other result marks the
                        ' job Locked.
                        If Utility.CheckExeRunnig(info.Percorso) = TelnoVan.TelnoVan.stResult.codeErrore Then Throw New Exception("er_CheckExeRunnig_" & kJob)
                        If Not aggJobMonitorState(DBsys, DBsysTran, kJob, jobsState.Locked, "", "exe already running") Then Throw New Exception("er_aggJobMonitorState_" & kJob)
                    End If
                Else
                    ' The lock given by info.Semaforo is held for this company, so the job is
                    ' recorded as Locked and not started.
                    If Not aggJobMonitorState(DBsys, DBsysTran, kJob, jobsState.Locked, "", "locked") Then Throw New Exception("er_aggJobMonitorState_" & kJob)
                End If
                ' Scheduled jobs are moved forward both after a launch and after being marked
                ' Locked, so a blocked run is skipped rather than retried at once.
                If kJobSched > 0 Then
                    If Not setjobSchedulerNextStart(DBsys, DBsysTran, kJobSched) Then Throw New Exception("er_setjobSchedulerNextStart_" & kJobSched)
                End If
            Else
                If kJobSched > 0 Then
                Else
                End If
            End If

            DBsysTran.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBsysTran IsNot Nothing Then
                DBsysTran.Rollback()
            End If
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the scheduler row by key and delegates to the overload that takes the record. A key of
    ''' zero or less counts as not found.
    ''' </summary>
    Private Function setjobSchedulerNextStart(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal kJobSched As Integer) As Boolean

        Try
            Dim JobSched As jobScheduler = RecuperajobScheduler(DBsys, DBsysTran, kJobSched)
            If JobSched.Chiave <= 0 Then Throw New Exception("er_JobSched.Chiave_" & kJobSched)

            If Not setjobSchedulerNextStart(DBsys, DBsysTran, JobSched) Then Throw New Exception("er_setjobSchedulerNextStart_" & kJobSched)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Without a Ripeti day list there is nothing to reschedule, and the method returns True with
    ''' no update.
    ''' </summary>
    Private Function setjobSchedulerNextStart(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal JobSched As FunzioniPegasoWeb.jobScheduler) As Boolean

        Try
            'calcolo next start
            If If(JobSched.Ripeti, "").Trim <> "" Then
                Dim NextStart As Date = CalcolaJobScedulerNextStart(JobSched)
                ' Year 1 is the default Date and means no next start could be computed. This is
                ' reported as False without writing anything.
                If NextStart.Year > 1 Then
                    Dim listacampichiave As New StringCollection
                    listacampichiave.Add("CHIAVE=" & JobSched.Chiave)
                    ' NEXTSTART is written on the pw_jobscheduler row whose CHIAVE matches. Any
                    ' result other than 1 counts as failure.
                    If Utility.SetFlag(DBsys, DBsysTran, "pw_jobscheduler", NextStart, "NEXTSTART", listacampichiave) <> 1 Then
                        Throw New Exception("er_set_NEXTSTART_pw_jobscheduler_" & JobSched.Chiave)
                    End If
                Else
                    Return False
                End If
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' On error it returns the default Date (year 1), which callers read as "no next start".
    ''' </summary>
    Private Function CalcolaJobScedulerNextStart(ByVal JobSched As FunzioniPegasoWeb.jobScheduler) As Date
        Try
            Return CalcolaJobScedulerNextStart(JobSched.Ripeti, JobSched.Ricorsivo, JobSched.oraInizio, JobSched.oraFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Example: Ripeti "135" with OraInizio 8.30 and no recurrence, run on a Tuesday at 10:00.
    ''' Today's 08:30 has passed, so incr is 1. Day +1 is Wednesday, DayOfWeek 3, which is in the
    ''' string, so the result is Wednesday at 08:30.
    ''' </summary>
    Public Function CalcolaJobScedulerNextStart(ByVal Ripeti As String, ByVal Ricorsivo As Integer, ByVal OraInizio As Decimal, ByVal OraFine As Decimal) As Date
        Try
            Dim NextStart As Date = Nothing

            If If(Ripeti, "").Trim <> "" Then
                Dim Adesso As Date = Date.Now

                'controllo se deve essere start ricorsivo
                Dim flagRipeti As Boolean = False
                ' Repeating within the day needs all three values positive. Ricorsivo is in
                ' minutes, and OraInizio to OraFine is the window in which repeats happen.
                If Ricorsivo > 0 AndAlso OraInizio > 0 AndAlso OraFine > 0 Then
                    'controllo se è impostato orario limite
                    Dim oreStart As Integer = Math.Truncate(OraInizio)
                    ' The fraction times 100 gives the minutes: 8.30 becomes 8 hours and 30
                    ' minutes.
                    Dim minStart As Integer = (OraInizio - oreStart) * 100
                    Dim TSorainiziostart As TimeSpan = New TimeSpan(oreStart, minStart, 0)

                    Dim oreEnd As Integer = Math.Truncate(OraFine)
                    Dim minEnd As Integer = (OraFine - oreEnd) * 100
                    Dim TSorainiziostop As TimeSpan = New TimeSpan(oreEnd, minEnd, 0)

                    If Adesso.TimeOfDay >= TSorainiziostart AndAlso Adesso.TimeOfDay <= TSorainiziostop Then
                        Dim TSripeti As TimeSpan = New TimeSpan(0, Ricorsivo, 0)
                        ' Inside the window the next run is simply now plus Ricorsivo minutes, for
                        ' example 14:10 plus 15 gives 14:25 on the same day. Outside the window
                        ' NextStart stays at year 1, and the day search below runs.
                        NextStart = Adesso.AddMinutes(Ricorsivo)
                    End If

                End If

                If NextStart.Year = 1 AndAlso OraInizio > 0 AndAlso Not flagRipeti Then
                    'controlla qual'è il giorno successivo, iniziando da domani
                    Dim oreStart As Integer = Math.Truncate(OraInizio)
                    Dim minStart As Integer = (OraInizio - oreStart) * 100

                    Dim incr As Integer = 0
                    ' Compares now with today at the start time. Once that time has passed, the
                    ' search begins tomorrow so the next run cannot fall in the past.
                    If Date.Now > Date.ParseExact(Date.Now.ToString("yyyyMMdd") & oreStart.ToString.PadLeft(2, "0") & minStart.ToString.PadLeft(2, "0"), _
                                                  "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo) Then incr = 1
                    Dim NextDate As Date
                    For i As Integer = incr To 7
                        ' Ripeti is read as a set of digits for DayOfWeek, with 0 for Sunday
                        ' through 6 for Saturday. Each candidate day's number is looked up in it
                        ' as a substring.
                        If If(Ripeti, "").Trim.IndexOf(CInt(Adesso.AddDays(i).DayOfWeek).ToString) <> -1 Then
                            NextDate = Adesso.AddDays(i)
                            Exit For
                        End If
                    Next

                    ' If no day matched, NextDate keeps its default year-1 value. The result then
                    ' has year 1, which callers treat as no next start.
                    NextStart = Date.ParseExact(NextDate.ToString("yyyyMMdd") & oreStart.ToString.PadLeft(2, "0") & minStart.ToString.PadLeft(2, "0"), _
                                                "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo)
                End If
            End If

            Return NextStart
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' True when either limit is zero or less, meaning no window is set. Otherwise True only while
    ''' the current time is inside the window, with both ends included, and False on error.
    ''' </summary>
    Public Function checkAvviaJob(oraMinAvvio As Decimal, oraMaxAvvio As Decimal) As Boolean
        Try
            Dim ret As Boolean = True
            If oraMinAvvio > 0 AndAlso oraMaxAvvio > 0 Then
                Dim oreMin As Integer = Math.Truncate(oraMinAvvio)
                Dim minMin As Integer = (oraMinAvvio - oreMin) * 100
                Dim TorarioMin As TimeSpan = New TimeSpan(oreMin, minMin, 0)

                Dim oreMax As Integer = Math.Truncate(oraMaxAvvio)
                Dim minMax As Integer = (oraMaxAvvio - oreMax) * 100
                Dim TorarioMax As TimeSpan = New TimeSpan(oreMax, minMax, 0)

                Dim tdata As Date = Date.Now

                ' A start time later than the end time means the window crosses midnight, e.g.
                ' 22.00 to 06.00. A time at or after the start is inside; otherwise it must be at or
                ' before the end: at 23:00 the check is now >= 22:00 (true), at 05:00 it is
                ' now <= 06:00 (true), and at 18:00 or 10:00 it is false.
                If TorarioMin > TorarioMax Then
                    If tdata.TimeOfDay >= TorarioMin Then
                        If tdata.TimeOfDay >= TorarioMin Then
                            ret = True
                        Else
                            ret = False
                        End If
                    Else
                        If tdata.TimeOfDay <= TorarioMax Then
                            ret = True
                        Else
                            ret = False
                        End If
                    End If
                Else
                    ' A normal window such as 08.00 to 18.00: 12:00 is inside and 19:00 is not.
                    If tdata.TimeOfDay >= TorarioMin AndAlso tdata.TimeOfDay <= TorarioMax Then
                        ret = True
                    Else
                        ret = False
                    End If
                End If

            End If
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to the company database for this one check and closes it in
    ''' Finally, even after an error.
    ''' </summary>
    Public Function ControllaBloccoMov(ByVal Soggetto As BloccoMov_Soggetto, ByVal Funzione As BloccoMov_Funzione, ByVal CodiceDaControllare As String, ByRef Nota As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ControllaBloccoMov = ControllaBloccoMov(DBData, Soggetto, Funzione, CodiceDaControllare, Nota)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllabloccomov"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the check without a transaction. CodiceDaControllare is passed here as a ByVal copy, so
    ''' the caller never sees the order number that the full overload may write into it.
    ''' </summary>
    Public Function ControllaBloccoMov(ByRef DBData As OdbcConnection, ByVal Soggetto As BloccoMov_Soggetto, ByVal Funzione As BloccoMov_Funzione, ByVal CodiceDaControllare As String, ByRef Nota As String) As String
        Try
            ControllaBloccoMov = ControllaBloccoMov(DBData, Nothing, Soggetto, Funzione, CodiceDaControllare, Nota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllabloccomov"
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when nothing blocks. It returns "ba_" plus a suffix for an automatic block, "be_"
    ''' plus a suffix for an explicit block, and "er_controllabloccomov" on error. Nota and, for
    ''' sales orders, CodiceDaControllare are passed back to the caller through ByRef.
    ''' </summary>
    Public Function ControllaBloccoMov(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Soggetto As BloccoMov_Soggetto, ByVal Funzione As BloccoMov_Funzione, ByRef CodiceDaControllare As String, ByRef Nota As String) As String
        Try
            Dim ret As String = ""

            If Soggetto = BloccoMov_Soggetto.Elemento Then
                Dim FunzElementi As New FunzioniElementi(Login)
                Dim Elemento As FunzioniElementi.ParametriFinanziari = FunzElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, CodiceDaControllare)
                ' An element that is not found (Codice zero or less) gives "" with no error, the
                ' same as not blocked. Sales orders and delivery notes, by contrast, throw when
                ' not found.
                If Elemento.Codice > 0 Then
                    Dim BlkMov As TipoBloccoMov = RecuperaBlkDaControllareDaSoggettoFunzione(Soggetto, Funzione, Elemento)
                    If BlkMov = -1 Then Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Elemento_Funzione_" & Funzione & "_CodEle_" & CodiceDaControllare)

                    Dim interfaceext As String = ""
                    ' The suffix names the interface that makes the check, so callers can tell
                    ' which flow was blocked.
                    Select Case Funzione
                        Case BloccoMov_Funzione.CnsParRow, BloccoMov_Funzione.CnsParOrd
                            interfaceext = "cnspar"
                        Case BloccoMov_Funzione.OrdinDDT
                            interfaceext = "ordinddt"
                        Case BloccoMov_Funzione.DDTinFat
                            interfaceext = "ddtinfat"
                        Case Else
                            interfaceext = "elemento"
                    End Select

                    Select Case BlkMov
                        ' Visibility-only blocks do not stop movement, so they return "" just like
                        ' an undefined block. Values not listed also leave ret empty.
                        Case TipoBloccoMov.Non_Definito, TipoBloccoMov.Bloccato_Visibile
                            ret = ""
                        Case TipoBloccoMov.Bloccato_Automatico
                            ret = "ba_" & interfaceext
                        Case TipoBloccoMov.Bloccato_Esplicito
                            ret = "be_" & interfaceext
                    End Select
                    ' The explicit note replaces the caller's Nota, and the automatic note is
                    ' appended with a comma. For example "A" and "B" give "A,B". With an empty
                    ' explicit note, the automatic note is appended to whatever the caller passed
                    ' in.
                    If Elemento.NotaBlk <> "" Then Nota = Elemento.NotaBlk
                    If If(Elemento.NotaBlkAuto, "").Trim <> "" Then
                        If If(Nota, "").Trim <> "" Then
                            Nota = Nota & "," & Elemento.NotaBlkAuto
                        Else
                            Nota = Elemento.NotaBlkAuto
                        End If
                    End If

                End If
            ElseIf Soggetto = BloccoMov_Soggetto.Prodotto Then
                Dim FunzProdotti As New FunzioniProdotti(Login)
                Dim Prodotto As FunzioniProdotti.BloccoMovProdotto = FunzProdotti.RecuperaBloccoMovProdotto(DBData, DBDataTran, CodiceDaControllare)
                ' A product with an empty code counts as not found and is not blocked.
                If Prodotto.CodiceProdotto <> "" Then
                    Dim BlkMov As TipoBloccoMov = RecuperaBlkDaControllareDaSoggettoFunzione(Soggetto, Funzione, Prodotto)
                    If BlkMov = -1 Then Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Prodotto_Funzione_" & Funzione & "_CodProd_" & CodiceDaControllare)

                    Select Case BlkMov
                        Case TipoBloccoMov.Non_Definito, TipoBloccoMov.Bloccato_Visibile
                            ret = ""
                        Case TipoBloccoMov.Bloccato_Automatico
                            ret = "ba_prodotto"
                        Case TipoBloccoMov.Bloccato_Esplicito
                            ret = "be_prodotto"
                    End Select
                    If Prodotto.NotaBlk <> "" Then Nota = Prodotto.NotaBlk
                End If
            ElseIf Soggetto = BloccoMov_Soggetto.OrdineVendita Then
                Dim FunzOrdVen As New FunzioniOrdiniVendita(Login)
                Dim OrdinVen As FunzioniOrdiniVendita.TestataOrdineVendita = FunzOrdVen.RecuperaTestataOrdineVendita(DBData, DBDataTran, CodiceDaControllare)
                If OrdinVen.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & CodiceDaControllare)

                Dim BlkMov As TipoBloccoMov
                Dim interfaceext As String = ""
                ' Each function reads its own block flag on the order header.
                Select Case Funzione
                    Case BloccoMov_Funzione.OrdinDDT
                        BlkMov = OrdinVen.BlkOrdInDDT
                        interfaceext = "ordinddt"
                    Case BloccoMov_Funzione.DDTinFat
                        BlkMov = OrdinVen.BlkDDTInFat
                        ' In this case Nota returns the order number rather than a block note.
                        Nota = OrdinVen.NumeroOrdine
                        interfaceext = "ddtinfat_ord"
                    Case Else
                        BlkMov = OrdinVen.BlkConsegne
                        interfaceext = "ordven"
                        If OrdinVen.NotaBlk <> "" Then Nota = OrdinVen.NotaBlk
                        ' Because the parameter is ByRef, the caller gets the order number back in
                        ' place of the code it passed.
                        CodiceDaControllare = OrdinVen.NumeroOrdine
                End Select

                Select Case BlkMov
                    Case TipoBloccoMov.Non_Definito, TipoBloccoMov.Bloccato_Visibile
                        ret = ""
                    Case TipoBloccoMov.Bloccato_Automatico
                        ret = "ba_" & interfaceext
                    Case TipoBloccoMov.Bloccato_Esplicito
                        ret = "be_" & interfaceext
                End Select

            ElseIf Soggetto = BloccoMov_Soggetto.DDTVendita Then
                Dim FunzOrdVen As New FunzioniDDTVendita(Login)

                Dim DDTVen As FunzioniDDTVendita.TestataDDTVendita = FunzOrdVen.RecuperaTestataDDTVendita(DBData, DBDataTran, CodiceDaControllare)
                If DDTVen.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & CodiceDaControllare)
                Dim BlkMov As TipoBloccoMov = DDTVen.BlkDDTInFat
                ' Nota always returns the delivery note number here, whatever the block state.
                Nota = DDTVen.NumeroDDT

                Select Case BlkMov
                    Case TipoBloccoMov.Non_Definito, TipoBloccoMov.Bloccato_Visibile
                        ret = ""
                    Case TipoBloccoMov.Bloccato_Automatico
                        ret = "ba_ddtinfat_ddt"
                    Case TipoBloccoMov.Bloccato_Esplicito
                        ret = "be_ddtinfat_ddt"
                End Select

            End If

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllabloccomov"
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns -1 if the lookup fails. Callers such as
    ''' ControllaBloccoMov treat -1 as an error.
    ''' </summary>
    Public Function RecuperaBlkDaControllareDaSoggettoFunzione(ByVal Soggetto As BloccoMov_Soggetto, ByVal Funzione As BloccoMov_Funzione, ByVal CodiceDaControllare As String) As TipoBloccoMov
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaBlkDaControllareDaSoggettoFunzione = RecuperaBlkDaControllareDaSoggettoFunzione(DBData, Nothing, Soggetto, Funzione, CodiceDaControllare)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaBlkDaControllareDaSoggettoFunzione(ByRef DBData As OdbcConnection, ByVal Soggetto As BloccoMov_Soggetto, ByVal Funzione As BloccoMov_Funzione, ByVal CodiceDaControllare As String) As TipoBloccoMov
        Try
            ' Runs the lookup without a transaction and returns -1 on error, like the overload
            ' that opens its own connection.
            RecuperaBlkDaControllareDaSoggettoFunzione = RecuperaBlkDaControllareDaSoggettoFunzione(DBData, Nothing, Soggetto, Funzione, CodiceDaControllare)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
