' Entry points for the block check on sales orders: the first opens its own connection from
' Login.DBAziendaString and hands it on, the second forwards to a further overload with Nothing
' after the connection. Errors are logged with Login.Utente and not rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniVendita

#Region " Controlla Blocchi"

    Public Function ControllaBlocchi(ByVal Azione As String, Elemento As String, Causale As String, DataOrdine As Integer, Prodotto As String, ChiaveRiga As String, ListaChiaviRighe As String, ChiaveTestataOrdine As Integer, ChiaveTestataOfferta As Integer, ReqTipoRiga As String, Quantita As Decimal, ChiaveListino As Integer, ValoreDaAggiungere As Decimal) As Hashtable
        Dim DBData As New OdbcConnection
        Dim BlockStatus As New Hashtable

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Nothing is passed for ProdottiObsoletiDaSostituire, so this entry point supplies no
            ' obsolete products to replace.
            BlockStatus = ControllaBlocchi(DBData, Azione, Elemento, Causale, DataOrdine, Prodotto, ChiaveRiga, ListaChiaviRighe, ChiaveTestataOrdine, ChiaveTestataOfferta, ReqTipoRiga, Quantita, ChiaveListino, ValoreDaAggiungere, Nothing)
            DBData.Close()
            Return BlockStatus
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' If opening or the check fails, the empty Hashtable created above is returned.
            Return BlockStatus
        Finally
            ' Covers the exception path, where the Close inside Try was skipped.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' DBData must already be open; this overload never opens or closes it.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, Azione As String, Elemento As String, Causale As String, DataOrdine As Integer, Prodotto As String, ChiaveRiga As String, ListaChiaviRighe As String, ChiaveTestataOrdine As Integer, ChiaveTestataOfferta As Integer, ReqTipoRiga As String, Quantita As Decimal, ChiaveListino As Integer, ValoreDaAggiungere As Decimal, ProdottiObsoletiDaSostituire As String) As Hashtable
        Dim BlockStatus As New Hashtable

        Try
            BlockStatus = ControllaBlocchi(DBData, Nothing, Azione, Elemento, Causale, DataOrdine, Prodotto, ChiaveRiga, ListaChiaviRighe, ChiaveTestataOrdine, ChiaveTestataOfferta, ReqTipoRiga, Quantita, ChiaveListino, ValoreDaAggiungere, ProdottiObsoletiDaSostituire)
            Return BlockStatus
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return BlockStatus
        End Try
    End Function

#End Region

End Class
