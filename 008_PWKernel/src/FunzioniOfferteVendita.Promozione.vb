' Adds a promotion to a sales offer and runs entirely inside the caller's connection and
' transaction. It reads the offer header, asks FunzioniCampagnePromozionali to compute the
' promotion's rows for the header's original holder and price list, inserts each row, then calls
' AggiornaTestataOffertaVendita on the header. Any failure throws, is logged and returns False;
' nothing is rolled back here, so the caller decides whether to roll back the transaction.
Partial Public Class FunzioniOfferteVendita

    'Aggiunge all'offerta le righe della promozione (descrizione, prodotto, omaggi) e aggiorna la testata; nella transazione del chiamante.
    Public Function InserisciPromozione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal SalvaDistinta As Boolean, ByVal Quantita As Decimal, ByVal DataConsegnaRichiesta As Integer) As Boolean
        Try
            Dim T As TestataOffertaVendita = RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta)
            ' A key of zero or less means the header was not found, and the message carries the
            ' offer key into the log.
            If T.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita_" & ChiaveOfferta)
            Dim Righe As List(Of FunzioniCampagnePromozionali.RigaPromozione) = New FunzioniCampagnePromozionali(Login).CalcolaRighePromozione(DBdata, DBdataTran, T.IntestatarioOriginale, ChiaveDettaglioPromozione, Quantita, 0, T.ChiaveListino)
            If Righe Is Nothing Then Throw New Exception("er_CalcolaRighePromozione_" & ChiaveDettaglioPromozione)
            For Each R As FunzioniCampagnePromozionali.RigaPromozione In Righe
                ' Sconti is read at indexes 1 to 9, so the array needs at least ten elements, and
                ' index 0 is not passed on.
                Dim S() As Decimal = R.Sconti
                ' UM, quantity and price are passed twice, once as the row values and again in the
                ' later slots. A result of zero or less counts as a failed insert and stops the
                ' loop, with earlier rows already written in the caller's transaction.
                If InserisciRigaOffertaVendita(DBdata, DBdataTran, T.Chiave, T.NumeroOfferta, CStr(T.RevisioneOfferta), T.DataOfferta, T.IntestatarioOriginale, T.ClienteFatturazione, DataConsegnaRichiesta, T.Causale, T.Magazzino,
                        T.Valuta, R.TipoProdotto, R.TipoRiga, R.Prodotto, R.UM, R.Quantita, R.Prezzo, S(1), S(2), S(3), S(4), S(5), S(6), S(7), S(8), S(9), R.ScontoNC, "", 0, R.Nota, R.RiportaNota, R.CodiceIva,
                        R.Capozona, R.ProvvCapozona, R.Agente, R.ProvvAgente, R.Negozio, R.ProvvNegozio, R.Promozione, "", R.Omaggio, SalvaDistinta, False, R.Descrizione, T.Consorzio, T.Associazione, "",
                        0, 0, 0, "", 0, 0, R.UM, R.Quantita, R.Prezzo, False, "", 0, 0, False, R.PrezzoNettoListino) <= 0 Then Throw New Exception("er_InserisciRigaOffertaVendita_" & R.Prodotto)
            Next
            If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, T.Chiave) Then Throw New Exception("er_AggiornaTestataOffertaVendita_" & T.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
