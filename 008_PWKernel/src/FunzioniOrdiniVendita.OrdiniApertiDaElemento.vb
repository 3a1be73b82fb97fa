' Counts the current company's sales orders that are open and not fully invoiced for an element
' code, matching the holder and, when asked, the billing customer. Rows with a null or empty
' company match any company.
Partial Public Class FunzioniOrdiniVendita

    'True se l'elemento (intestatario, o anche cliente di fatturazione) ha ordini di vendita non completamente fatturati; gemella di FunzioniDDTVendita.ControllaPresenzaDDTApertiDaElemento.
    Public Function ControllaPresenzaOrdiniApertiDaElemento(ByRef DBData As OdbcConnection, ByVal CodiceElemento As String, ByVal FiltraClienteFatturazione As Boolean) As Boolean
        Try
            Dim Cmd As New OdbcCommand("SELECT COUNT(*) FROM dt_ordven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND (INTESTATARIO=?" &
                                       If(FiltraClienteFatturazione, " OR CLIENTEFATTURAZIONE=?", "") & ") AND AVANZAMENTOFATTURAZIONE<>'C'", DBData)
            ' ODBC parameters bind by position, so they must be added in the order of the ?
            ' markers. The third is added only when its clause exists.
            Cmd.Parameters.AddWithValue("@P0", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@P1", If(CodiceElemento, ""))
            If FiltraClienteFatturazione Then Cmd.Parameters.AddWithValue("@P2", If(CodiceElemento, ""))
            Return CInt(Cmd.ExecuteScalar()) > 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged and reported as False.
            Return False
        End Try
    End Function

End Class
