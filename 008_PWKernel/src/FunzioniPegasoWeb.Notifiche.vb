' Creates and updates notification rows in pw_notifiche on the caller's connection and
' transaction, and no method here commits or rolls back. Each method binds its values by position
' to "?" markers. Each stamps PWDATA with the database clock and PWUTENTE with Login.Utente. On an
' exception each logs it and returns a failure value, -1 or False. The updates find a row by
' company, CHIAVE and origin program, and the shorter ModificaNotifica fills the company in from
' Login.Azienda.
Partial Public Class FunzioniPegasoWeb

    ''' <summary>Inserts a row in pw_notifiche inside the caller's transaction; returns its CHIAVE, or -1.</summary>
    Public Function InserisciNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TitoloNotifica As String, ByVal DescNotifica As String, ByVal UtenteNotifica As String, ByVal DataOraNotifica As Date _
                              , ByVal KOrigine As String, ByVal ProgrammaOrigine As String, ByVal Link As String, ByVal SendMail As FunzioniPegasoWeb.SendMail _
                              , Optional ByVal Tipo As FunzioniPegasoWeb.TipoNotifica = FunzioniPegasoWeb.TipoNotifica.Generica _
                              , Optional ByVal Letto As Boolean = False, Optional ByVal Mostrata As Boolean = False) As Integer
        Try
            ' The new key is the highest CHIAVE plus one, read in the same transaction: an empty
            ' table gives COALESCE(NULL,0)+1 = 1, and a maximum of 41 gives 42.
            Dim Cmd As New OdbcCommand("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_notifiche", DBData, DBDataTran)
            Dim Chiave As Integer = CInt(Cmd.ExecuteScalar())
            Cmd = New OdbcCommand("INSERT INTO pw_notifiche (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,KORIGINE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,LINK,UTENTENOTIFICA," &
                                  "DATAORANOTIFICA,DATAORANOTIFICAORIGINALE,DATACREAZIONE,USERCREAZIONE,LETTO,CONSEGNATO,PINNED,SENDMAIL,MOSTRATA,TIPO)" &
                                  " VALUES (0,'','',CURRENT_TIMESTAMP,?,?,'',?,?,?,?,?,?,?,?,?,?,CURRENT_TIMESTAMP,?,?,0,0,?,?,?)", DBData, DBDataTran)
            ' The 17 values match the 17 markers in order. DataOraNotifica fills both
            ' DATAORANOTIFICA and DATAORANOTIFICAORIGINALE, booleans become 1 or 0, enums their
            ' integer value, and & "" turns Nothing into "".
            For Each v As Object In New Object() {Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", Chiave, KOrigine & "", ProgrammaOrigine & "", TitoloNotifica & "", DescNotifica & "", Link & "", UtenteNotifica & "",
                                                  DataOraNotifica, DataOraNotifica, Login.Utente & "", If(Letto, 1, 0), CInt(SendMail), If(Mostrata, 1, 0), CInt(Tipo)}
                Cmd.Parameters.AddWithValue("?", v)
            Next
            ' Any count other than one row is treated as a failure, so the catch returns -1.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_insert_pw_notifiche")
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The caller's transaction is left as it is, so the caller must check for -1 before
            ' committing.
            Return -1
        End Try
    End Function

    ''' <summary>Marks a notification of the login's company as shown.</summary>
    Public Function ImpostaNotificaMostrata(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ProgrammaOrigine As String) As Boolean
        Try
            Dim Cmd As New OdbcCommand("UPDATE pw_notifiche SET MOSTRATA=1,PWDATA=CURRENT_TIMESTAMP,PWUTENTE=? WHERE DITTA=? AND CHIAVE=? AND PROGRAMMAORIGINE=?", DBData, DBDataTran)
            For Each v As Object In New Object() {Login.Utente & "", Login.Azienda & "", Chiave, ProgrammaOrigine & ""}
                Cmd.Parameters.AddWithValue("?", v)
            Next
            ' Zero matching rows returns False without logging, the same result as an exception.
            Return Cmd.ExecuteNonQuery() > 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ProgrammaOrigine As String, ByVal DataOraNotifica As Date,
                                     ByVal Letto As Boolean, ByVal SendMail As FunzioniPegasoWeb.SendMail, ByVal TitoloNotifica As String, ByVal DescNotifica As String) As Boolean
        ' Uses the login's company as DITTA, so only that company's notifications can match.
        Return ModificaNotifica(DBData, DBDataTran, Login.Azienda, Chiave, ProgrammaOrigine, DataOraNotifica, Letto, SendMail, TitoloNotifica, DescNotifica)
    End Function

    ''' <summary>Sets read flag, time and mail state (read means shown; unread is shown again at the new time).
    ''' Title and text change only when given.</summary>
    Public Function ModificaNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ditta As String, ByVal Chiave As Integer, ByVal ProgrammaOrigine As String, ByVal DataOraNotifica As Date,
                                     ByVal Letto As Boolean, ByVal SendMail As FunzioniPegasoWeb.SendMail, ByVal TitoloNotifica As String, ByVal DescNotifica As String) As Boolean
        Try
            ' Letto is added twice because it sets both LETTO and MOSTRATA.
            Dim Valori As New List(Of Object) From {Login.Utente & "", Login.ApplicazioneDelTab & "", DataOraNotifica, If(Letto, 1, 0), If(Letto, 1, 0), CInt(SendMail)}
            Dim Sql As String = "UPDATE pw_notifiche SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?,DATAORANOTIFICA=?,LETTO=?,MOSTRATA=?,SENDMAIL=?"
            ' A blank or Nothing title or text keeps the stored value. With only a title given,
            ' seven values precede the WHERE values.
            If (TitoloNotifica & "").Trim <> "" Then Sql &= ",TITOLONOTIFICA=?" : Valori.Add(TitoloNotifica)
            If (DescNotifica & "").Trim <> "" Then Sql &= ",DESCNOTIFICA=?" : Valori.Add(DescNotifica)
            ' The WHERE values go last so the list keeps the same order as the markers in the
            ' finished SQL.
            Valori.AddRange({Ditta & "", Chiave, ProgrammaOrigine & ""})
            Dim Cmd As New OdbcCommand(Sql & " WHERE DITTA=? AND CHIAVE=? AND PROGRAMMAORIGINE=?", DBData, DBDataTran)
            For Each v In Valori
                Cmd.Parameters.AddWithValue("?", v)
            Next
            Return Cmd.ExecuteNonQuery() > 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
