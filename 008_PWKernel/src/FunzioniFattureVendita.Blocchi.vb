' Checks whether a sales-invoice operation is blocked for its customer or product, and gathers the
' results into a table of tables keyed by block category. The overload without a connection opens
' one and delegates to the overload that takes a connection and transaction. Both turn errors into
' an entry under category -1 instead of throwing. FvBlocchi creates a category's inner table on
' first read, so a message is added with a single indexed assignment. An empty result means no
' block was found.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ' Block categories (TipoBloccoMov) to messages; a category never filled reads as an empty table.
    Private Class FvBlocchi
        Inherits Hashtable
        ''' <summary>
        ''' Reading a missing category stores a new empty table under it. After the read the key
        ''' exists and is counted in Count and enumeration.
        ''' </summary>
        Default Public Overrides Property Item(ByVal Chiave As Object) As Object
            Get
                If Not ContainsKey(Chiave) Then MyBase.Item(Chiave) = New Hashtable
                Return MyBase.Item(Chiave)
            End Get
            Set(ByVal Valore As Object)
                MyBase.Item(Chiave) = Valore
            End Set
        End Property
    End Class

    Public Function ControllaBlocchi(ByVal Azione As String, ByVal Elemento As String, ByVal Causale As String, ByVal Prodotto As String, ByVal ListaChiaviRigheOrdini As String, ByVal ListaChiaviRigheDDT As String,
                                     ByVal ChiaveTestataFattura As Integer, ByVal ChiaveTestataDDT As Integer, ByVal ReqTipoRiga As String, ByVal TipoConferma As String, ByVal ValoreDaAggiungere As Decimal) As Hashtable
        Dim Cn As OdbcConnection = Nothing
        Try
            ' No transaction is started here; the inner overload receives Nothing as its
            ' transaction.
            Cn = FvConnessione()
            Return ControllaBlocchi(Cn, Nothing, Azione, Elemento, Causale, Prodotto, ListaChiaviRigheOrdini, ListaChiaviRigheDDT, ChiaveTestataFattura, ChiaveTestataDDT, ReqTipoRiga, TipoConferma, ValoreDaAggiungere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Dim B As New FvBlocchi
            B(CType(-1, TipoBloccoMov))(ex.Message) = ex.Message
            Return B
        Finally
            If Cn IsNot Nothing Then Cn.Close()
        End Try
    End Function

    ' Movement blocks for an invoice operation: the customer (of the invoice, or given) and the product are checked
    ' against their sales-invoice blocks; a block goes under key -1 with its note.
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Azione As String, ByVal Elemento As String, ByVal Causale As String, ByVal Prodotto As String,
                                     ByVal ListaChiaviRigheOrdini As String, ByVal ListaChiaviRigheDDT As String, ByVal ChiaveTestataFattura As Integer, ByVal ChiaveTestataDDT As Integer,
                                     ByVal ReqTipoRiga As String, ByVal TipoConferma As String, ByVal ValoreDaAggiungere As Decimal) As Hashtable
        Dim Blocchi As New FvBlocchi
        Try
            Dim PW As New FunzioniPegasoWeb(Login)
            ' A blank customer with a positive invoice key is replaced by the invoice's billing
            ' customer. With key 0 and no customer, the customer check is skipped.
            If (Elemento & "").Trim = "" AndAlso ChiaveTestataFattura > 0 Then Elemento = RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveTestataFattura).ClienteFatturazione
            Dim Controlli As New List(Of KeyValuePair(Of FunzioniPegasoWeb.BloccoMov_Soggetto, String)) From {
                New KeyValuePair(Of FunzioniPegasoWeb.BloccoMov_Soggetto, String)(FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, (Elemento & "").Trim),
                New KeyValuePair(Of FunzioniPegasoWeb.BloccoMov_Soggetto, String)(FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, (Prodotto & "").Trim)}
            For Each C In Controlli
                ' An empty code skips its check, so when both codes are empty the result is empty.
                If C.Value = "" Then Continue For
                Dim Codice As String = C.Value, Nota As String = ""
                Dim Esito As String = PW.ControllaBloccoMov(DBData, DBDataTran, C.Key, FunzioniPegasoWeb.BloccoMov_Funzione.FatVen, Codice, Nota)
                ' Entries are keyed by outcome and code. Outcome B with code C01 gives B_C01, so a
                ' customer and a product with different codes make two entries, each holding its
                ' note as the value.
                If (Esito & "").Trim <> "" Then Blocchi(CType(-1, TipoBloccoMov))(Esito & "_" & Codice) = Nota
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure part-way keeps any blocks already found and adds the error message
            ' alongside them.
            Blocchi(CType(-1, TipoBloccoMov))(ex.Message) = ex.Message
        End Try
        Return Blocchi
    End Function

End Class
