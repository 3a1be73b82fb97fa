Partial Public Class FunzioniMigrazioniDati

    ' Closing step of the VELVORO_IMPORTAZIONESTATFATTURATO module: releases the rows of the statistics import
    ' locked by the whole login or by one session, as the other Sblocca* closing steps do.
    Public Function Velvoro_Chiusura_ImportazioneStatFatturato(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection
            If SbloccaInteroLogin Then
                Filtro.Add("USERINUSE LIKE '" & Utility.ValidateString(Login.IDLogin, TelnoVan.TelnoVan.MatchType.Stringa) & "%'")
            Else
                Filtro.Add("USERINUSE='" & Utility.ValidateString(If(SessionID = "SessionID", Login.SessionID, SessionID), TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            End If
            If Not Utility.DBRecordLock(Login.DBAziendaString, "tm_velvoro_statfatturato", Filtro, False, "SessionID", "GestioneMigrazioneDati") Then Throw New Exception("er_SbloccaRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
