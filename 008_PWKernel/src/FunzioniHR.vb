' Manages edit locks on HR employee records in the an_hr_dipendenti table, and releases HR
' counters held in pw_contatori. Each operation comes as a pair of overloads. The first opens its
' own ODBC connection from the login's company connection string, starts a transaction, calls the
' second overload and commits. The second works inside a connection and transaction the caller
' already holds, catches and logs its own errors, and reports failure through its result. Three of
' the self-contained overloads turn that failure into a rollback. The login state and the utility
' object set in the constructor are shared by every method.
Partial Public Class FunzioniHR

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    Public Const LIVELLO_COINVOLGI_ALL = -1
    Public Const LIVELLO_COINVOLGI_NESSUNO = 0

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        ' Utility is built from the same login, so the lock checks, lock writes and error logging
        ' below all act as the same user and session.
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "GESTIONE BLOCCO RECORD"
    Public Function BloccaRecord(ByVal CodiceElemento As String, ByVal TipoElemento As String) As Boolean
        BloccaRecord = False
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload logs its own error and only returns False, so throwing here is
            ' what turns that failure into a rollback instead of a commit.
            If BloccaRecord(DBdata, DBdataTran, CodiceElemento, TipoElemento) = False Then _
                Throw New Exception("er_BloccaRecord_" & CodiceElemento & "_" & TipoElemento)

            DBdataTran.Commit()
            DBdata.Close()
            BloccaRecord = True
        Catch ex As Exception
            ' DBdataTran stays Nothing when Open or BeginTransaction fails, so a rollback is
            ' attempted only once a transaction exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecord = False
        Finally
            ' This runs on every path and closes the connection after a failure, when the Close
            ' inside the Try was skipped.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            DBdata = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes the caller's connection and transaction and passes both to the lock helpers, leaving
    ''' commit or rollback to the caller.
    ''' </summary>
    Public Function BloccaRecord( _
            ByRef DBdata As Odbc.OdbcConnection, _
            ByRef DBdataTran As Odbc.OdbcTransaction, _
            ByVal CodiceElemento As String, _
            ByVal TipoElemento As String) As Boolean
        BloccaRecord = False

        Try
            Dim arrConditions As New Specialized.StringCollection
            ' Single quotes are doubled, so a code such as O'NEIL stays inside the SQL literal.
            arrConditions.Add("CODICE='" & Replace(CodiceElemento, "'", "''") & "'")
            arrConditions.Add("TIPO='" & Replace(TipoElemento, "'", "''") & "'")

            ' A record already locked by this session is left as it is and reported as success.
            ' A lock held by another session is reported as failure. A new lock is written only
            ' when none exists.
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, arrConditions, "an_hr_dipendenti", True)
            If RecordLock.isLock = False Then
                ' The True passed here is left at its default in the release calls further down,
                ' which otherwise use the same table and program name.
                If Utility.DBRecordLock(DBdata, DBdataTran, "an_hr_dipendenti", arrConditions, True, , "HR_GestDipendenti") = False Then _
                    Throw New Exception("er_BloccaRecord")
            ElseIf RecordLock.UserCode <> Login.SessionID Then
                Throw New Exception("er_BloccaRecord")
            End If

            BloccaRecord = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecord = False
        End Try
    End Function

    Public Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        SbloccaRecord = False
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' As with BloccaRecord, the failure code thrown here carries the arguments, so the
            ' logged entry shows which release was attempted.
            If SbloccaRecord(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then _
                Throw New Exception("er_SbloccaRecord_" & SbloccaInteroLogin & "_" & SessionID)

            DBdataTran.Commit()
            DBdata.Close()
            SbloccaRecord = True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecord = False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            DBdata = Nothing
        End Try
    End Function
    Public Function SbloccaRecord( _
            ByRef DBdata As Odbc.OdbcConnection, _
            ByRef DBdataTran As Odbc.OdbcTransaction, _
            ByVal SbloccaInteroLogin As Boolean, _
            Optional ByVal SessionID As String = "SessionID") As Boolean
        SbloccaRecord = False

        Try
            Dim arrConditions As New Specialized.StringCollection
            ' With SbloccaInteroLogin, the LIKE pattern matches every USERINUSE value that begins
            ' with the login id, so locks from all of that login's sessions are targeted;
            ' otherwise only one session's locks are.
            If SbloccaInteroLogin = True Then
                arrConditions.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal default "SessionID" stands for the current session. Any other value
                ' is taken as an explicit session id and quote-escaped.
                If SessionID = "SessionID" Then
                    arrConditions.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    arrConditions.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' Restricts the release to locks taken under HR_GestDipendenti, so locks the same
            ' session holds through other programs are not matched.
            arrConditions.Add("PRGINUSE='HR_GestDipendenti'")
            If Utility.DBRecordLock(DBdata, DBdataTran, "an_hr_dipendenti", arrConditions, , , "HR_GestDipendenti") = False Then _
                Throw New Exception("er_SbloccaRecord")

            SbloccaRecord = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecord = False
        End Try
    End Function

    Public Function ImpostaModalitaSchedaElemento(ByVal CodiceElemento As String, _
                                                 ByVal TipoElemento As String, _
                                                 ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                                 Optional ByVal ModalitaDaImpostare As String = ""
                                                 ) As TelnoVan.TelnoVan.ModalitaScheda
        ImpostaModalitaSchedaElemento = Nothing
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload catches its own errors, so a failure reaches here only as a
            ' Nothing result, and the transaction is still committed.
            ImpostaModalitaSchedaElemento = ImpostaModalitaSchedaElemento(DBdata, DBdataTran, CodiceElemento, TipoElemento, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()
            DBdata.Close()
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaSchedaElemento = Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            DBdata = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Chooses between Modifica and Visualizza for a record and adjusts the lock to match. If this
    ''' session holds the lock, the result is Modifica unless viewing was asked for and the release
    ''' succeeds. If another session holds it, the result is Visualizza. If the record is unlocked,
    ''' the result is Modifica only when editing was asked for and BloccaRecord succeeds; otherwise
    ''' it is Visualizza.
    ''' </summary>
    Public Function ImpostaModalitaSchedaElemento(ByRef DBdata As Odbc.OdbcConnection, _
                                                 ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                 ByVal CodiceElemento As String, _
                                                 ByVal TipoElemento As String, _
                                                 ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                                 Optional ByVal ModalitaDaImpostare As String = ""
                                                 ) As TelnoVan.TelnoVan.ModalitaScheda
        ImpostaModalitaSchedaElemento = Nothing

        Try
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda
            Modalita = Nothing

            Dim arrConditions As New Specialized.StringCollection
            arrConditions.Add("CODICE = '" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.beginString) & "'")
            arrConditions.Add("TIPO = '" & Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.beginString) & "'")
            ' RecordLock goes back to the caller by reference and describes the lock as found
            ' here, before any lock or release made below.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, arrConditions, "an_hr_dipendenti", True)
            If RecordLock.isLock = True Then
                If RecordLock.UserCode = Login.SessionID Then
                    ' If(...) turns Nothing into an empty string, and Trim plus ToLower let "
                    ' Visualizza " match. When the release fails, this session still holds the
                    ' lock, so the result stays Modifica.
                    If If(ModalitaDaImpostare, "").Trim().ToLower() = "visualizza" Then
                        ' The session and program conditions are appended to the CODICE/TIPO ones,
                        ' so only this session's lock on this record is released.
                        arrConditions.Add("USERINUSE='" & Login.SessionID & "'")
                        arrConditions.Add("PRGINUSE='HR_GestDipendenti'")
                        If Utility.DBRecordLock(DBdata, DBdataTran, "an_hr_dipendenti", arrConditions, , , "HR_GestDipendenti") = True Then
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ' Another session holds the lock, so this one can only view.
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                ' For example, "Modifica" on an unlocked record calls BloccaRecord inside the same
                ' transaction. It yields Modifica if that returns True, and Visualizza if the lock
                ' write fails.
                If If(ModalitaDaImpostare, "").Trim().ToLower() = "modifica" Then
                    If BloccaRecord(DBdata, DBdataTran, CodiceElemento, TipoElemento) = True Then
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If

            ImpostaModalitaSchedaElemento = Modalita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaSchedaElemento = Nothing
        End Try
    End Function

    Public Function SbloccaContatoriElemento(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        SbloccaContatoriElemento = False
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload returns False only after logging, so this throw is what makes the
            ' rollback below happen.
            If SbloccaContatoriElemento(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then _
                Throw New Exception("er_SbloccaContatori")

            DBdataTran.Commit()
            DBdata.Close()
            SbloccaContatoriElemento = True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            SbloccaContatoriElemento = False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            DBdata = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The result is never set to False explicitly; after an exception it keeps the Boolean default
    ''' of False.
    ''' </summary>
    Public Function SbloccaContatoriElemento( _
            ByRef DBdata As Odbc.OdbcConnection, _
            ByRef DBdataTran As Odbc.OdbcTransaction, _
            ByVal SbloccaInteroLogin As Boolean, _
            Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            Dim arrConditions As New Specialized.StringCollection
            If SbloccaInteroLogin = True Then
                ' The session selection matches SbloccaRecord, but it is applied to the
                ' pw_contatori table instead of the employee table.
                arrConditions.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    arrConditions.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    arrConditions.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' Only counters whose CODICE starts with HR are released, combined with the USERINUSE
            ' condition above.
            arrConditions.Add("CODICE LIKE 'HR%'")

            ' An empty program name is passed here, unlike the an_hr_dipendenti calls, which pass
            ' HR_GestDipendenti.
            If Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", arrConditions, , , "") = False Then _
                Throw New Exception("er_SbloccaContarori")

            SbloccaContatoriElemento = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function
#End Region


End Class
