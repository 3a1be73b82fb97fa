' Adds the lines computed for one promotion detail to an existing sales order, then recalculates
' the order header, all inside the caller's transaction. The header is read first and supplies the
' key, customer, price list and dates. CalcolaRighePromozione builds the lines, and each one is
' written through InserisciRigaOrdineVendita. Any failure is logged and returns False without
' rolling back, so the caller must roll back.
Partial Public Class FunzioniOrdiniVendita

    'Aggiunge all'ordine le righe della promozione (descrizione, prodotto, omaggi) e aggiorna la testata; nella transazione del chiamante, letture su DBdataRead.
    Public Function InserisciPromozione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal ChiaveDettaglioPromozione As Integer,
                                        ByVal SalvaDistinta As Boolean, ByVal Quantita As Decimal, ByVal AbilitaApprovigionamento As Boolean, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer,
                                        ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino) As Boolean
        Try
            Dim T As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            If T.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)
            ' The price-list validity date depends on the chosen mode, the order date and the
            ' requested delivery date, which is passed as text.
            Dim DataValidita As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, TipoDataValiditaListino, T.DataOrdine, CStr(DataConsegnaRichiesta))
            Dim Righe As List(Of FunzioniCampagnePromozionali.RigaPromozione) = New FunzioniCampagnePromozionali(Login).CalcolaRighePromozione(DBdata, DBdataTran, T.IntestatarioOriginale, ChiaveDettaglioPromozione, Quantita, DataValidita, T.ChiaveListino)
            If Righe Is Nothing Then Throw New Exception("er_CalcolaRighePromozione_" & ChiaveDettaglioPromozione)
            For Each R As FunzioniCampagnePromozionali.RigaPromozione In Righe
                ' Only positions 1 to 9 of the discount array are passed. The tenth discount comes
                ' from ScontoNC.
                Dim S() As Decimal = R.Sconti
                ' The base and selling unit, quantity and price are both filled from the same R
                ' values. A result of zero or less aborts the loop.
                If InserisciRigaOrdineVendita(DBdata, DBdataTran, DBdataRead, T.Chiave, T.NumeroOrdine, T.DataOrdine, T.IntestatarioOriginale, T.ClienteFatturazione, DataConsegnaRichiesta, DataConsegnaConfermata, 0, 0,
                        T.Causale, T.Magazzino, T.Valuta, R.TipoProdotto, R.TipoRiga, R.Prodotto, R.UM, R.Quantita, R.Prezzo, S(1), S(2), S(3), S(4), S(5), S(6), S(7), S(8), S(9), R.ScontoNC, "", 0, R.Nota, R.RiportaNota,
                        R.CodiceIva, Login.Utente, R.Capozona, R.ProvvCapozona, R.Agente, R.ProvvAgente, R.Negozio, R.ProvvNegozio, R.Promozione, "", 0, "", R.Omaggio, SalvaDistinta, False, AbilitaApprovigionamento,
                        "", False, False, 0, 0, R.Descrizione, "", "", "", 0, "", R.UM, R.Quantita, R.Prezzo, False, 0, False, R.PrezzoNettoListino) <= 0 Then Throw New Exception("er_InserisciRigaOrdineVendita_" & R.Prodotto)
            Next
            ' The header is recalculated only after every line has been inserted, so its totals
            ' include them all.
            If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, T.Chiave, True) Then Throw New Exception("er_AggiornaTestataOrdineVendita_" & T.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
