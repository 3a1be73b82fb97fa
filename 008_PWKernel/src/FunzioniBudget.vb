''' <summary>Budget screen (app GestioneBudget): the budget rows live in dt_budget_spese.</summary>
Public Class FunzioniBudget
    Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ReadOnly Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>Releases the budget rows the session (or, with SbloccaInteroLogin, every session of the login) holds.</summary>
    Public Function SbloccaRecordBudget(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Return RilasciaRecord(Login, Utility, "dt_budget_spese", SbloccaInteroLogin, SessionID)
    End Function

    ''' <summary>Clears INUSE/USERINUSE/PRGINUSE on the company's rows of Tabella held by the session or login.</summary>
    Friend Shared Function RilasciaRecord(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Utility As TelnoVan.TelnoVan, ByVal Tabella As String, ByVal SbloccaInteroLogin As Boolean, ByVal SessionID As String) As Boolean
        Dim DB As New OdbcConnection(Login.DBAziendaString)
        Try
            DB.Open()
            Dim Cmd As New OdbcCommand("UPDATE " & Tabella & " SET INUSE=0,USERINUSE='',PRGINUSE='' WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND USERINUSE" & If(SbloccaInteroLogin, " LIKE ?", "=?"), DB)
            Cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("?", If(SbloccaInteroLogin, Login.IDLogin & "%", If(SessionID = "SessionID", Login.SessionID, SessionID) & ""))
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            DB.Close()
        End Try
    End Function
End Class
