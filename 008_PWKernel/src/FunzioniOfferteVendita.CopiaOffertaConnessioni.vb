' Copies a sales offer as one unit of work across two ODBC databases. It opens the company and
' archive connections, starts a transaction on each, and passes both, with every parameter, to the
' CopiaOfferta overload that accepts them. A positive key from that call commits both transactions
' and is returned. Any exception, including a non-positive key, rolls back what is still pending,
' is logged against the current user and yields -1. The Finally block closes whichever connection
' is still open.
Imports System.Data.Odbc

Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Callers get either the new offer key, which is greater than zero, or -1, since the Catch
    ''' block logs exceptions instead of rethrowing them.
    ''' </summary>
    Public Function CopiaOfferta(ByVal ChiaveOffertaOriginale As Integer, ByVal NumeroProgetto As String, ByVal NumeroOfferta As String, ByVal DataOfferta As Integer, ByVal Intestatario As String, ByVal Valuta As String, ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal TempiConsegna As String, ByVal Imballo As String, ByVal PercentualeScarto As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal Consorzio As String, ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String, ByVal Negozio As String, ByVal AspettoEsterioreBeni As String, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal DataEsito As Integer, ByVal Ricorsiva As Ricorsiva, ByVal Validita As Integer, ByVal RicalcolaPrezzi As Boolean, ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, ByVal CopiaAllegati As Boolean, ByVal CopiaNote As Boolean, ByVal CopiaNoteCommerciali As Boolean, ByVal Contratto As Integer, ByVal ChiaveListino As Integer, ByVal ProdottiDaSostituire As String) As Integer
        Dim Connessione As New OdbcConnection
        Dim ConnessioneArchivio As New OdbcConnection
        ' Both start as Nothing so the Catch block can tell which transactions were begun. If
        ' opening a connection fails, they stay Nothing and no rollback is attempted.
        Dim Transazione As OdbcTransaction = Nothing
        Dim TransazioneArchivio As OdbcTransaction = Nothing

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            ConnessioneArchivio.ConnectionString = Login.DBArchivioString
            Connessione.Open()
            ConnessioneArchivio.Open()

            Transazione = Connessione.BeginTransaction
            TransazioneArchivio = ConnessioneArchivio.BeginTransaction

            Dim ChiaveOfferta As Integer = CopiaOfferta(Connessione, ConnessioneArchivio, Transazione, TransazioneArchivio, _
                                                        ChiaveOffertaOriginale, NumeroProgetto, NumeroOfferta, DataOfferta, Intestatario, _
                                                        Valuta, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, Descrizione, _
                                                        ModalitaPagamento, Magazzino, ModalitaConsegna, ModalitaSpedizione, TempiConsegna, _
                                                        Imballo, PercentualeScarto, Vettore, Vettore2, ContattoRifFatturazione, _
                                                        ContattoRifSpedizione, BancaAppoggio, OrigineMerce, Consorzio, Associazione, Capozona, _
                                                        Agente, Negozio, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, _
                                                        DataEsito, Ricorsiva, Validita, RicalcolaPrezzi, ScontoPagamento, Caparra, CopiaAllegati, _
                                                        CopiaNote, CopiaNoteCommerciali, Contratto, ChiaveListino, ProdottiDaSostituire)
            ' Turns a non-positive key into an exception, so control goes to the rollback path
            ' instead of committing.
            If ChiaveOfferta <= 0 Then Throw New Exception("er_CopiaOfferta")

            Transazione.Commit()
            ' Cleared right after commit so that, if the archive commit below fails, the Catch
            ' block skips rolling back the company transaction, which is already committed.
            Transazione = Nothing
            TransazioneArchivio.Commit()

            ConnessioneArchivio.Close()
            Connessione.Close()

            Return ChiaveOfferta
        Catch ex As Exception
            ' Rollback is attempted only for transactions still referenced; the company
            ' transaction is Nothing once committed.
            If Not Transazione Is Nothing Then Transazione.Rollback()
            If Not TransazioneArchivio Is Nothing Then TransazioneArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Runs on every path. The state check skips connections that the Try block already
            ' closed after committing.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If ConnessioneArchivio.State <> ConnectionState.Closed Then ConnessioneArchivio.Close()
        End Try
    End Function

End Class
