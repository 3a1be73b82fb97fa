' Offers a way to run the block check without a transaction: it forwards every argument to the
' overload that takes an ODBC transaction and turns any exception into a logged, empty result.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Math

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' On failure the caller gets an empty Hashtable instead of an exception.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As System.Data.Odbc.OdbcConnection,
                                     ByVal Azione As String,
                                     ByVal Elemento As String,
                                     ByVal Causale As String,
                                     ByVal Prodotto As String,
                                     ByVal ListaChiaviRigheOrdini As String,
                                     ByVal ListaChiaviRigheDDT As String,
                                     ByVal ChiaveTestataFattura As Integer,
                                     ByVal ChiaveTestataDDT As Integer,
                                     ByVal ReqTipoRiga As String,
                                     ByVal TipoConferma As String,
                                     ByVal ValoreDaAggiungere As Decimal) As System.Collections.Hashtable
        Try
            ' Nothing is passed as the transaction; all other arguments go through unchanged and
            ' in the same order as the overload's parameters.
            Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
            Return ControllaBlocchi(DBData, Transazione, Azione, Elemento, Causale, Prodotto, ListaChiaviRigheOrdini, ListaChiaviRigheDDT, ChiaveTestataFattura, ChiaveTestataDDT, ReqTipoRiga, TipoConferma, ValoreDaAggiungere)
        Catch ex As Exception
            ' The exception is logged together with the current user and then swallowed.
            Utility.LogRecord(ex, Login.Utente)
            ' A new empty Hashtable is returned, never Nothing, so callers can read the result
            ' without a null check.
            Return New System.Collections.Hashtable()
        End Try
    End Function
End Class
