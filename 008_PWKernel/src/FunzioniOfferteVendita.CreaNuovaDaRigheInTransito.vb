' Creates a sales offer from in-transit rows. The public entry point first writes the offer
' header. It then moves the in-transit offer, bill-of-materials and promotion rows into the real
' offer. Next it resolves the sales causal and its numbering configuration for the "OFFVEN"
' document type, and it advances the offer-number counter. A second overload opens its own
' connection and transaction, delegates to the key-based overload, and commits or rolls back. The
' key-based overload loads the header and passes it to the header-based overload. Every step
' signals failure by throwing a short error code, which is caught, logged with Utility.LogRecord
' and turned into -1 or False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Imports Ionic.Zip
Imports TelnoVan.Parametri.Connessione
Imports TelnoVan.Parametri.Percorso

Partial Public Class FunzioniOfferteVendita

#Region "Crea offerta vendita da righe in transito"

    ''' <summary>
    ''' crea una nuova offerta di vendita e sposta righe offerta e distinta da transito a reali (questa funzione è usata dai mambri di configuratore)
    ''' </summary>
    ''' <param name="DBdata">connessione al DB con eventuale transazione aperta</param>
    ''' <param name="DBdataTran">transazione da eventualmente utilizzare</param>
    ''' <returns>chiave offerta vendita appena creata</returns>
    Public Function CreaNuovaOffertaDaRigheInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                      ByVal NumeroProgetto As String,
                                                      ByVal NumeroOfferta As String, ByVal Revisione As String, ByVal DataOfferta As Integer,
                                                      ByVal Intestatario As String, ByVal Valuta As String,
                                                      ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal Descrizione As String,
                                                      ByVal ModalitaPagamento As String, ByVal Magazzino As String,
                                                      ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String,
                                                      ByVal TempiConsegna As String, ByVal Imballo As String,
                                                      ByVal PercentualeScarto As String, ByVal Vettore As String,
                                                      ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer,
                                                      ByVal BancaAppoggio As String, ByVal OrigineMerce As String,
                                                      ByVal ListaChiaviRigheOffertaInTransito As String,
                                                      ByVal ListaChiaviRigheDistintaInTransito As String,
                                                      ByVal ListaChiaviRighePromozioniInTransito As String,
                                                      ByVal InserisciDistintaBaseInTabellaDistinta As Boolean,
                                                      ByVal Consorzio As String, ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String,
                                                      ByVal Negozio As String, ByVal AspettoEsterioreBeni As String,
                                                      ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal,
                                                      ByVal DataEsito As Integer, ByVal Ricorsiva As Ricorsiva, ByVal Validita As Integer, ByVal ScontoPagamento As Decimal, ByVal Contratto As Integer, ByVal ChiaveListino As Integer) As Integer

        Try

            'Scrivo testata offerta
            Dim ChiaveOfferta As Integer

            ' Revisione goes through CInt, so a non-numeric revision throws here and the method
            ' returns -1. The fixed False and 0 arguments are passed unchanged on every call.
            ChiaveOfferta = Me.CreaTestataOffertaVendita(DBdata, DBdataTran,
                                                         NumeroProgetto, NumeroOfferta,
                                                         CInt(Revisione), DataOfferta, Intestatario, IndirizzoAlternativo,
                                                         Valuta, CausaleVendita, Descrizione,
                                                         ModalitaPagamento, Magazzino,
                                                         ModalitaConsegna, ModalitaSpedizione,
                                                         TempiConsegna, Imballo, PercentualeScarto,
                                                         Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione,
                                                         BancaAppoggio, OrigineMerce,
                                                         Consorzio, Associazione, Capozona, Agente, Negozio,
                                                         AspettoEsterioreBeni,
                                                         PesoNetto, PesoLordo, Colli, Pallet, PesoPallet,
                                                         DataEsito, False, Ricorsiva, Validita, ScontoPagamento, 0, Contratto, ChiaveListino)

            ' A key of zero or less from the header writer is treated as a failure.
            If ChiaveOfferta <= 0 Then Throw New Exception("er_CreaNuovaOffertaDaRigheInTransito")

            ' The header-update flag is always True on this path, unlike the public overloads
            ' where the caller chooses it.
            If Not Me.DaRigheInTranstitoARigheOfferta(DBdata, DBdataTran, ChiaveOfferta, ListaChiaviRigheOffertaInTransito, ListaChiaviRigheDistintaInTransito, ListaChiaviRighePromozioniInTransito, InserisciDistintaBaseInTabellaDistinta, True) Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            Dim FAnag As New FunzioniAnagrafiche(Login)
            ' The causal is looked up inside the same transaction, so it reads whatever this
            ' transaction has already written.
            Dim TestataCausaleVendita As FunzioniAnagrafiche.CausaleVendita = FAnag.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            ' A missing causal comes back with a Nothing or blank code rather than as an error.
            ' The causal code is appended to the error text so the log shows which one failed.
            If (TestataCausaleVendita.Codice Is Nothing OrElse TestataCausaleVendita.Codice.Trim = "") Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)

            Dim FPGW As New FunzioniPegasoWeb(Login)

            ' Only the first value of the returned collection is used, cast to ArrayList. An empty
            ' result makes Values(0) throw, which ends in the -1 return.
            Dim ParametriNumerazione As ArrayList = CType(FPGW.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "OFFVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CType(TestataCausaleVendita.TipoCausale, String), TestataCausaleVendita.Codice).Values(0), ArrayList)
            ' The counter update that follows also takes the first four characters of
            ' DataOfferta's text. A DataOfferta with fewer than four digits makes Substring throw.
            If ParametriNumerazione.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_OFFVEN")

            'Se il numero offerta era automatico aggiungo 1 al contatore automatico
            If Not Me.SettaContatoreNumeroOffertaVendita(DBdata, DBdataTran, NumeroOfferta, DataOfferta.ToString.Substring(0, 4), ParametriNumerazione) Then Throw New Exception("er_SettaContatoreNumeroOffertaVendita")

            ' The key is assigned only after every step has succeeded. Any earlier throw skips it
            ' and yields -1.
            CreaNuovaOffertaDaRigheInTransito = ChiaveOfferta

        Catch ex As Exception
            ' No rollback happens here, because the connection and transaction belong to the
            ' caller. The header and moved rows may already be written, so the caller must roll
            ' back when it gets -1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

#Region "Nuova versioni DaRigheInTranstitoARigheOfferta"

    ''' <summary>
    ''' sposta righe offerta e distinta da transito a reali (questa funzione è usata dai membri di configuratore)
    ''' </summary>
    ''' <returns>FALSE IN CASO DI ERRORE -- TRUE IN CASO DI SUCCESSO</returns>
    Public Function DaRigheInTranstitoARigheOfferta(ByVal ChiaveOfferta As Integer, ByVal ListaChiaviRigheOffertaInTransito As String,
                                                    ByVal ListaChiaviRigheDistintaInTransito As String,
                                                    ByVal ListaChiaviRighePromozioniInTransito As String,
                                                    ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal AggiornaTestataOfferta As Boolean) As Boolean

        ' This overload owns its connection and transaction, unlike the ByRef overloads.
        Dim myConn As New System.Data.Odbc.OdbcConnection()
        ' The transaction starts as Nothing so the Catch block can tell whether BeginTransaction
        ' was ever reached.
        Dim myTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            ' The connection targets the company database string carried by Login.
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTran = myConn.BeginTransaction

            ' Delegates all work to the key-based overload inside this method's own transaction.
            If Not DaRigheInTranstitoARigheOfferta(myConn, myTran, ChiaveOfferta, ListaChiaviRigheOffertaInTransito, ListaChiaviRigheDistintaInTransito, ListaChiaviRighePromozioniInTransito, InserisciDistintaBaseInTabellaDistinta, AggiornaTestataOfferta) Then Throw New Exception("er_DaRigheInTranstitoARigheOfferta")

            ' The commit happens only after the whole move succeeded, so a partial move is never
            ' committed.
            myTran.Commit()
            myConn.Close()

            Return True

        Catch ex As Exception
            ' If Open or BeginTransaction failed, myTran is still Nothing and there is nothing to
            ' roll back.
            If Not (myTran Is Nothing) Then myTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes the connection after an exception. After the explicit Close
            ' on success, the state is already Closed, so nothing happens.
            If Not (myConn.State = ConnectionState.Closed) Then myConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works on the caller's connection and transaction and never commits or rolls back. Loads the
    ''' header so the header-based overload receives the full record rather than just the key.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal ListaChiaviRigheOffertaInTransito As String, ByVal ListaChiaviRigheDistintaInTransito As String, ByVal ListaChiaviRighePromozioniInTransito As String, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal AggiornaTestataOfferta As Boolean) As Boolean

        Try

            ' The header is read inside the caller's transaction, so an offer created earlier in
            ' the same transaction is visible.
            Dim TestataOfferta As FunzioniOfferteVendita.TestataOffertaVendita = Me.RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta)
            ' A header key of zero or less means no offer was found for ChiaveOfferta.
            If TestataOfferta.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita")

            ' Both flags are forwarded unchanged.
            If Not Me.DaRigheInTranstitoARigheOfferta(DBdata, DBdataTran, TestataOfferta, ListaChiaviRigheOffertaInTransito, ListaChiaviRigheDistintaInTransito, ListaChiaviRighePromozioniInTransito, InserisciDistintaBaseInTabellaDistinta, AggiornaTestataOfferta) Then Throw New Exception("er_DaRigheInTranstitoARigheOfferta")

            Return True

        Catch ex As Exception
            ' The error is only logged and reported as False. Whether to roll back is left to the
            ' caller that owns DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

End Class
