' Checks each trimmed code with its own COUNT query and keeps the codes that are found, and any
' failure is logged and returns Nothing rather than a partial list.
Partial Public Class FunzioniPegasoWeb

    ' Codes of a comma (or semicolon) list of involved users that exist in an_utenti, without repeats.
    Public Function RecuperaUtentiCoinvolti(ByRef DBsys As OdbcConnection, ByVal UtentiCoinvolti As String) As ArrayList
        Try
            Dim Ritorno As New ArrayList
            ' Appending "" turns Nothing into an empty string, so a null input yields an empty
            ' list.
            For Each Codice As String In (UtentiCoinvolti & "").Split(","c, ";"c)
                Codice = Codice.Trim
                ' Repeats are compared case-sensitively, so "ab" and "AB" are both queried.
                If Codice = "" OrElse Ritorno.Contains(Codice) Then Continue For
                Dim Comando As New OdbcCommand("SELECT COUNT(*) FROM an_utenti WHERE CODICE=?", DBsys)
                Comando.Parameters.AddWithValue("@CODICE", Codice)
                If CInt(Comando.ExecuteScalar) > 0 Then Ritorno.Add(Codice)
            Next
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
