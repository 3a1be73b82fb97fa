' Manages the shift master table an_turni: it reads active shifts for the current company as a
' list ordered by start time or as a hash keyed by CODICE, locks and unlocks shift records for
' editing, picks view or edit mode, and inserts, updates, cancels and restores shifts. Almost
' every operation comes as a pair: a wrapper that opens its own connection from
' Login.DBAziendaString (plus a transaction for writes), commits or rolls back, and an overload
' that works on the caller's connection and transaction so several steps can share one unit of
' work. Errors are logged through Utility.LogRecord and surface as Nothing, False or
' Double.MinValue instead of being thrown. Insert and update both derive ORETEORICHE from
' CalcolaOreTeoricheTurno before building their SQL.
Imports System.IO
Imports System.Collections.Specialized
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.Data.Odbc


Partial Public Class FunzioniHR

#Region "AN_TURNI"

    ''' <summary>
    ''' Opens a private connection and reads with no transaction. The result is Nothing on any
    ''' error, so callers must check for it before iterating.
    ''' </summary>
    Public Function RecuperaListaTurniOrdinati() As ArrayList
        Dim ret As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' A Nothing transaction makes the read run outside any transaction.
            ret = Me.RecuperaListaTurniOrdinati(DBData, Nothing)

            DBData.Close()

            Return ret
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses an already open connection owned by the caller, who must keep it open and close it
    ''' afterwards.
    ''' </summary>
    Public Function RecuperaListaTurniOrdinati(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return Me.RecuperaListaTurniOrdinati(DBData, Nothing)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaTurniOrdinati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            ' Rows with no company, or a blank one, are shared with every company. Only rows whose
            ' STATO is null or empty are read, so shifts cancelled by AnnullaTurno (STATO = 'A')
            ' drop out. The company value is concatenated into the SQL text.
            Dim StrSQL As String = "SELECT * FROM an_turni WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Me.Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) ORDER BY ORAINIZIOTURNO ASC"
            ' A Nothing enumerator is turned into an exception so the caller receives Nothing
            ' rather than an empty list that would look like "no shifts".
            Dim rec = Me.Utility.GetIEnumerator(DBData, DBDataTran, StrSQL, Nothing)
            If rec Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSQL)

            Dim Lista As New ArrayList

            ' Each row the enumerator is on is mapped by RiempiStrutturaTurno, and whatever it
            ' returns is added, so the list keeps the ORDER BY sequence.
            While rec.MoveNext
                Lista.Add(Me.RiempiStrutturaTurno(rec))
            End While

            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same filter as the ordered list but without ORDER BY, since the result is looked up by code
    ''' rather than walked in order.
    ''' </summary>
    Public Function RecuperaHashTurni() As Hashtable
        Dim ret As Hashtable
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ret = Me.RecuperaHashTurni(DBData, Nothing)

            DBData.Close()

            Return ret
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaHashTurni(ByRef DBData As OdbcConnection) As Hashtable
        Try
            Return Me.RecuperaHashTurni(DBData, Nothing)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashTurni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Hashtable
        Try
            Dim StrSQL As String = "SELECT * FROM an_turni WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Me.Login.Azienda & "') AND (STATO IS NULL OR STATO = '' )"
            Dim rec = Me.Utility.GetIEnumerator(DBData, DBDataTran, StrSQL, Nothing)
            If rec Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSQL)

            Dim Hash As New Hashtable

            While rec.MoveNext
                ' Hashtable.Add throws on a duplicate key, so if two readable rows share the same
                ' CODICE (for example a shared row and a company row) the whole call logs the
                ' error and returns Nothing.
                Hash.Add(rec.Current("CODICE"), Me.RiempiStrutturaTurno(rec))
            End While

            Return Hash
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the edit lock on one shift in its own transaction and commits it, so the lock persists
    ''' after this call returns.
    ''' </summary>
    Public Function BloccaRecordTurno(ByVal CodiceTurno As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not Me.BloccaRecordTurno(DBData, DBDataTran, CodiceTurno) Then
                Throw New Exception("er_BloccaRecordTurno_" & CodiceTurno)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function BloccaRecordTurno(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceTurno As String) As Boolean
        Try
            Dim Where As New StringCollection

            ' The code is trimmed and validated before being quoted into the WHERE text used by
            ' both the lock check and the lock write.
            Where.Add("CODICE='" & Me.Utility.ValidateString((CodiceTurno & "").Trim(), MatchType.generico) & "'")

            ' The current lock state is read inside the caller's transaction, so the check and the
            ' lock that follows see the same data.
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, Where, "an_turni", True)

            ' Not locked: take the lock under program "HR_GestDipendenti". Locked by this same
            ' session: succeed without writing, so calling twice is harmless. Locked by another
            ' session: fail.
            If Not RecordLock.isLock Then
                If Not Me.Utility.DBRecordLock(DBdata, DBdataTran, "an_turni", Where, True, "SessionID", "HR_GestDipendenti", True) Then Throw New Exception("er_BloccaRecordTurno")
            ElseIf RecordLock.UserCode <> Me.Login.SessionID Then
                Throw New Exception("er_BloccaRecordTurno")
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default "SessionID" is a marker, not a real session; the inner overload swaps it for the
    ''' current Login.SessionID.
    ''' </summary>
    Public Function SbloccaRecordTurno(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not Me.SbloccaRecordTurno(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecord_" & SbloccaInteroLogin & "_" & SessionID)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function SbloccaRecordTurno(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Where As New StringCollection

            ' With SbloccaInteroLogin the filter is a prefix match on Login.IDLogin, so it
            ' releases every lock whose USERINUSE starts with that login ID, whatever the session.
            If SbloccaInteroLogin Then
                Where.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" selects the current session; any other value is
                ' validated and used as the session to release.
                If SessionID = "SessionID" Then
                    Where.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Where.Add("USERINUSE='" & Me.Utility.ValidateString((SessionID & "").Trim(), MatchType.generico) & "'")
                End If
            End If

            ' Limiting to PRGINUSE 'HR_GestDipendenti' leaves locks taken by other programs on the
            ' same rows untouched.
            Where.Add("PRGINUSE='HR_GestDipendenti'")

            ' The same helper used to lock in BloccaRecordTurno is called here with False,
            ' matching on the USERINUSE and PRGINUSE filters built above.
            If Not Me.Utility.DBRecordLock(DBdata, DBdataTran, "an_turni", Where, False, "SessionID", "HR_GestDipendenti", True) Then Throw New Exception("er_SbloccaRecordTurno")

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' RecordLock is returned to the caller filled with the lock state that was read. On error the
    ''' result is Nothing and the transaction is rolled back.
    ''' </summary>
    Public Function ImpostaModalitaTurno(ByVal CodiceTurno As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim ret As ModalitaScheda = Me.ImpostaModalitaTurno(DBData, DBDataTran, CodiceTurno, RecordLock, ModalitaDaImpostare)

            DBDataTran.Commit()
            DBData.Close()

            Return ret
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chooses view or edit mode from who holds the lock and the requested mode ("modifica" or
    ''' "visualizza", compared trimmed and case-insensitively), taking or releasing the lock as
    ''' needed in the caller's transaction.
    ''' </summary>
    Public Function ImpostaModalitaTurno(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceTurno As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try
            Dim ModalitaRitorno As ModalitaScheda
            ModalitaRitorno = Nothing

            Dim Where As New StringCollection

            Where.Add("CODICE = '" & Me.Utility.ValidateString((CodiceTurno & "").Trim(), MatchType.generico) & "'")

            ' The ByRef RecordLock is overwritten here, so the caller sees the lock state as it
            ' was before any lock taken or released below.
            RecordLock = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, Where, "an_turni", True)

            ' Held by this session: a "visualizza" request releases it and gives Visualizza, while
            ' any other request keeps editing. Held by someone else: always Visualizza.
            If RecordLock.isLock Then
                If RecordLock.UserCode = Login.SessionID Then
                    If (ModalitaDaImpostare & "").Trim.ToLower = "visualizza" Then
                        ' Narrowing the WHERE to this session and program releases only our own
                        ' lock on this code. If the release fails the record stays locked, so
                        ' Modifica is returned.
                        Where.Add("USERINUSE='" & Login.SessionID & "'")
                        Where.Add("PRGINUSE='HR_GestDipendenti'")
                        If Me.Utility.DBRecordLock(DBdata, DBdataTran, "an_turni", Where, False, "SessionID", "HR_GestDipendenti", True) Then
                            ModalitaRitorno = ModalitaScheda.Visualizza
                        Else
                            ModalitaRitorno = ModalitaScheda.Modifica
                        End If
                    Else
                        ModalitaRitorno = ModalitaScheda.Modifica
                    End If
                Else
                    ModalitaRitorno = ModalitaScheda.Visualizza
                End If
            Else
                ' Not locked: only an explicit "modifica" request tries to lock; an empty or other
                ' request opens in view mode without locking.
                If (ModalitaDaImpostare & "").Trim.ToLower = "modifica" Then
                    ' BloccaRecordTurno checks the lock again inside the same transaction before
                    ' writing it; if it fails the user falls back to view mode.
                    If Me.BloccaRecordTurno(DBdata, DBdataTran, CodiceTurno) Then
                        ModalitaRitorno = ModalitaScheda.Modifica
                    Else
                        ModalitaRitorno = ModalitaScheda.Visualizza
                    End If
                Else
                    ModalitaRitorno = ModalitaScheda.Visualizza
                End If
            End If

            Return ModalitaRitorno
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a shift inside its own transaction; a False from the inner overload triggers the
    ''' rollback.
    ''' </summary>
    Public Function InserisciTurno(ByVal Codice As String, ByVal Descrizione As String, ByVal OraInizioTurno As TimeSpan, ByVal OraFineTurno As TimeSpan, ByVal OraInizioPausa As TimeSpan, ByVal OraFinePausa As TimeSpan, ByVal TolleranzaInBef As Integer, ByVal TolleranzaInAft As Integer, ByVal TolleranzaOutBef As Integer, ByVal TolleranzaOutAft As Integer, ByVal TolleranzaInBefPausa As Integer, ByVal TolleranzaInAftPausa As Integer, ByVal TolleranzaOutBefPausa As Integer, ByVal TolleranzaOutAftPausa As Integer, ByVal Maggiorazioni As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not Me.InserisciTurno(DBData, DBDataTran, Codice, Descrizione, OraInizioTurno, OraFineTurno, OraInizioPausa, OraFinePausa, TolleranzaInBef, TolleranzaInAft, TolleranzaOutBef, TolleranzaOutAft, TolleranzaInBefPausa, TolleranzaInAftPausa, TolleranzaOutBefPausa, TolleranzaOutAftPausa, Maggiorazioni) Then
                Throw New Exception("er_InserisciTurno_" & Codice)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function InserisciTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal OraInizioTurno As TimeSpan, ByVal OraFineTurno As TimeSpan, ByVal OraInizioPausa As TimeSpan, ByVal OraFinePausa As TimeSpan, ByVal TolleranzaInBef As Integer, ByVal TolleranzaInAft As Integer, ByVal TolleranzaOutBef As Integer, ByVal TolleranzaOutAft As Integer, ByVal TolleranzaInBefPausa As Integer, ByVal TolleranzaInAftPausa As Integer, ByVal TolleranzaOutBefPausa As Integer, ByVal TolleranzaOutAftPausa As Integer, ByVal Maggiorazioni As Boolean) As Boolean
        Try
            ' Double.MinValue is the sentinel for a failed calculation, so a shift is never
            ' written with a bogus ORETEORICHE.
            Dim OreTeoriche As Double = Me.CalcolaOreTeoricheTurno(OraInizioTurno, OraFineTurno, OraInizioPausa, OraFinePausa)

            If OreTeoriche = Double.MinValue Then Throw New Exception("er_CalcolaOreTeoricheTurno_" & Codice)

            Dim StrSQL As String = "INSERT INTO an_turni (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, DESCRIZIONE, ORAINIZIOTURNO, ORAFINETURNO, ORAINIZIOPAUSA, ORAFINEPAUSA, TOLLERANZAINBEF, TOLLERANZAINAFT, TOLLERANZAOUTBEF, TOLLERANZAOUTAFT, TOLLERANZAINBEFPAUSA, TOLLERANZAINAFTPAUSA, TOLLERANZAOUTBEFPAUSA, TOLLERANZAOUTAFTPAUSA, MAGGIORAZIONI, ORETEORICHE) VALUES "
            ' The lock columns start empty and STATO is '' so the new shift is active at once.
            ' PWDATA takes the server clock, while user, program and company come from Login.
            StrSQL &= " (0, '', '', CURRENT_TIMESTAMP, '" & Me.Login.Utente & "', '" & Me.Login.ApplicazioneDelTab & "', '" & Me.Login.Azienda & "', '',"
            StrSQL &= " '" & Me.Utility.ValidateString((Codice & "").Trim(), MatchType.generico) & "',"
            StrSQL &= " '" & Me.Utility.ValidateString((Descrizione & "").Trim, MatchType.generico) & "',"
            ' The TimeSpan ticks become a DateTime on day one so they can be printed as a time.
            ' For example 8 h 30 m gives "08:30:00". The ":" in the format follows the culture's
            ' time separator, so Replace turns a dot separator back into a colon. A negative span
            ' makes the DateTime constructor throw, which ends in False.
            StrSQL &= " '" & (New DateTime(OraInizioTurno.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= " '" & (New DateTime(OraFineTurno.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= " '" & (New DateTime(OraInizioPausa.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= " '" & (New DateTime(OraFinePausa.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= TolleranzaInBef & ","
            StrSQL &= TolleranzaInAft & ","
            StrSQL &= TolleranzaOutBef & ","
            StrSQL &= TolleranzaOutAft & ","
            StrSQL &= TolleranzaInBefPausa & ","
            StrSQL &= TolleranzaInAftPausa & ","
            StrSQL &= TolleranzaOutBefPausa & ","
            StrSQL &= TolleranzaOutAftPausa & ","
            StrSQL &= Me.Utility.Convert_BooleanToInt(Maggiorazioni) & ","
            ' Rounded to six decimals away from zero. Replace turns a comma decimal separator into
            ' a point so the number is valid SQL under any culture. For example, 7.5 hours becomes
            ' "7.5" and not "7,5".
            StrSQL &= Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            StrSQL &= ");"

            Dim CMD As New OdbcCommand(StrSQL, DBData, DBDataTran)

            ' Exactly one inserted row is required; any other count is treated as failure.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTurno_" & Codice)

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates a shift inside its own transaction, rolling back if the inner overload returns
    ''' False.
    ''' </summary>
    Public Function ModificaTurno(ByVal Codice As String, ByVal Descrizione As String, ByVal OraInizioTurno As TimeSpan, ByVal OraFineTurno As TimeSpan, ByVal OraInizioPausa As TimeSpan, ByVal OraFinePausa As TimeSpan, ByVal TolleranzaInBef As Integer, ByVal TolleranzaInAft As Integer, ByVal TolleranzaOutBef As Integer, ByVal TolleranzaOutAft As Integer, ByVal TolleranzaInBefPausa As Integer, ByVal TolleranzaInAftPausa As Integer, ByVal TolleranzaOutBefPausa As Integer, ByVal TolleranzaOutAftPausa As Integer, ByVal Maggiorazioni As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not Me.ModificaTurno(DBData, DBDataTran, Codice, Descrizione, OraInizioTurno, OraFineTurno, OraInizioPausa, OraFinePausa, TolleranzaInBef, TolleranzaInAft, TolleranzaOutBef, TolleranzaOutAft, TolleranzaInBefPausa, TolleranzaInAftPausa, TolleranzaOutBefPausa, TolleranzaOutAftPausa, Maggiorazioni) Then
                Throw New Exception("er_ModificaTurno_" & Codice)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' CODICE, DITTA and STATO are left unchanged. ORETEORICHE is recomputed from the new times, so
    ''' it always matches the saved start, end and pause.
    ''' </summary>
    Public Function ModificaTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal OraInizioTurno As TimeSpan, ByVal OraFineTurno As TimeSpan, ByVal OraInizioPausa As TimeSpan, ByVal OraFinePausa As TimeSpan, ByVal TolleranzaInBef As Integer, ByVal TolleranzaInAft As Integer, ByVal TolleranzaOutBef As Integer, ByVal TolleranzaOutAft As Integer, ByVal TolleranzaInBefPausa As Integer, ByVal TolleranzaInAftPausa As Integer, ByVal TolleranzaOutBefPausa As Integer, ByVal TolleranzaOutAftPausa As Integer, ByVal Maggiorazioni As Boolean) As Boolean
        Try
            Dim OreTeoriche As Double = Me.CalcolaOreTeoricheTurno(OraInizioTurno, OraFineTurno, OraInizioPausa, OraFinePausa)

            If OreTeoriche = Double.MinValue Then Throw New Exception("er_CalcolaOreTeoricheTurno_" & Codice)

            Dim StrSQL As String = "UPDATE an_turni SET PWDATA = CURRENT_TIMESTAMP,"
            StrSQL &= " PWUTENTE = '" & Me.Login.Utente & "',"
            StrSQL &= " PWPROGRAMMA = '" & Me.Login.ApplicazioneDelTab & "',"
            StrSQL &= " DESCRIZIONE = '" & Me.Utility.ValidateString((Descrizione & "").Trim, MatchType.generico) & "',"
            StrSQL &= " ORAINIZIOTURNO = '" & (New DateTime(OraInizioTurno.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= " ORAFINETURNO = '" & (New DateTime(OraFineTurno.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= " ORAINIZIOPAUSA = '" & (New DateTime(OraInizioPausa.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= " ORAFINEPAUSA = '" & (New DateTime(OraFinePausa.Ticks)).ToString("HH:mm:ss").Replace(".", ":") & "',"
            StrSQL &= " TOLLERANZAINBEF = " & TolleranzaInBef & ","
            StrSQL &= " TOLLERANZAINAFT = " & TolleranzaInAft & ","
            StrSQL &= " TOLLERANZAOUTBEF = " & TolleranzaOutBef & ","
            StrSQL &= " TOLLERANZAOUTAFT = " & TolleranzaOutAft & ","
            StrSQL &= " TOLLERANZAINBEFPAUSA = " & TolleranzaInBefPausa & ","
            StrSQL &= " TOLLERANZAINAFTPAUSA = " & TolleranzaInAftPausa & ","
            StrSQL &= " TOLLERANZAOUTBEFPAUSA = " & TolleranzaOutBefPausa & ","
            StrSQL &= " TOLLERANZAOUTAFTPAUSA = " & TolleranzaOutAftPausa & ","
            StrSQL &= " MAGGIORAZIONI = " & Me.Utility.Convert_BooleanToInt(Maggiorazioni) & ","
            StrSQL &= " ORETEORICHE = " & Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            ' The row is found by CODICE alone. Because exactly one updated row is required, a
            ' code that matches zero rows or several rows counts as failure and the wrapper rolls
            ' back.
            StrSQL &= " WHERE CODICE = '" & Me.Utility.ValidateString((Codice & "").Trim(), MatchType.generico) & "'"

            Dim CMD As New OdbcCommand(StrSQL, DBData, DBDataTran)

            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTurno_" & Codice)

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the working hours of a shift, net of the pause, and handles shifts that cross
    ''' midnight. For example, 22:00–06:00 gives 1440 + 360 − 1320 = 480 minutes; a pause from 02:00
    ''' to 02:30 takes off 30, leaving 450 minutes, which is 7.5 hours.
    ''' </summary>
    Public Function CalcolaOreTeoricheTurno(ByVal OraInizioTurno As TimeSpan, ByVal OraFineTurno As TimeSpan, ByVal OraInizioPausa As TimeSpan, ByVal OraFinePausa As TimeSpan) As Double
        Try
            ' When the start is later than the end, 24*60 minutes are added so the end counts on
            ' the next day. Equal start and end give 0, not 24 hours.
            Dim Durata As Double = (If(OraInizioTurno > OraFineTurno, 24 * 60, 0) + OraFineTurno.TotalMinutes) - OraInizioTurno.TotalMinutes

            ' Equal pause start and end means "no pause". Otherwise the pause uses the same
            ' midnight rule as the shift.
            If OraInizioPausa <> OraFinePausa Then
                Durata = Durata - ((If(OraInizioPausa > OraFinePausa, 24 * 60, 0) + OraFinePausa.TotalMinutes) - OraInizioPausa.TotalMinutes)
            End If

            Return Durata / 60
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Double.MinValue is returned on error, and both InserisciTurno and ModificaTurno test
            ' for exactly that value.
            Return Double.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Cancels a shift without deleting it, in its own transaction.
    ''' </summary>
    Public Function AnnullaTurno(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not Me.AnnullaTurno(DBData, DBDataTran, Codice) Then Throw New Exception("er_AnnullaTurno_" & Codice)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' The inner overload already rolls the transaction back when it fails. The Connection
            ' check skips a second rollback once the transaction no longer reports a connection.
            If Not DBDataTran Is Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function AnnullaTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New StringCollection

            Where.Add("CODICE = '" & Me.Utility.ValidateString((Codice & "").Trim(), MatchType.generico) & "'")

            ' Setting STATO to 'A' hides the shift from both read queries in this file. Exactly
            ' one row must change.
            If Not Me.Utility.SetFlag(DBData, DBDataTran, "an_turni", "A", "STATO", Where) = 1 Then Throw New Exception("er_AnnullaTurno_" & Codice)

            Return True
        Catch ex As Exception
            ' Unlike the other inner overloads, this one rolls back the caller's transaction
            ' itself, so everything the caller did earlier in that transaction is undone too.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a cancelled shift in its own transaction, with the same double-rollback guard as
    ''' AnnullaTurno.
    ''' </summary>
    Public Function RipristinaTurno(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not Me.RipristinaTurno(DBData, DBDataTran, Codice) Then Throw New Exception("er_RipristinaTurno_" & Codice)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RipristinaTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New StringCollection

            Where.Add("CODICE = '" & Me.Utility.ValidateString((Codice & "").Trim(), MatchType.generico) & "'")

            ' Setting STATO back to empty makes the shift visible again to
            ' RecuperaListaTurniOrdinati and RecuperaHashTurni. Exactly one row must change.
            If Not Me.Utility.SetFlag(DBData, DBDataTran, "an_turni", "", "STATO", Where) = 1 Then Throw New Exception("er_RipristinaTurno_" & Codice)

            Return True
        Catch ex As Exception
            ' As in AnnullaTurno, a failure here rolls back the caller's whole transaction.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
