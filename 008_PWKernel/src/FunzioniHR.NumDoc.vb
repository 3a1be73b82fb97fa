Partial Public Class FunzioniHR
    ''' <summary>The numbering parts (pw_confcodici) of a document kind (GRUPPO) for a code, in ORDINE order.</summary>
    Private Function parolaChiavePerConfigurazioneNumDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoDoc As String, ByVal Codice As String) As ArrayList
        Return New FunzioniPegasoWeb(Login).recuperaConfCodici(DBData, DBDataTran, TipoDoc, Codice)
    End Function
End Class
