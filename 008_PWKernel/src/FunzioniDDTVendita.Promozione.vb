' Inserts a promotion's rows into an existing sales DDT inside the caller's transaction, then
' updates its header. The header is read first. FunzioniCampagnePromozionali then computes the
' promotion rows for the header's original holder and the requested quantity, and each row is
' inserted with the header's data. Any failure is logged and returned as False, so the caller must
' roll back any rows that were already inserted.
Partial Public Class FunzioniDDTVendita

    'Aggiunge al DDT le righe della promozione (descrizione, prodotto, omaggi) e aggiorna la testata; nella transazione del chiamante, letture su dbDataRead.
    Public Function InserisciPromozione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ChiaveDDT As Integer, ByVal ChiaveDettaglioPromozione As Integer,
                                        ByVal SalvaDistinta As Boolean, ByVal Quantita As Decimal, ByVal AbilitaApprovigionamento As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal DataConsegnaRichiesta As Integer,
                                        ByVal aggFlagStampato As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Boolean
        Try
            Dim T As TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            ' A key of zero or less means the header was not found, so no promotion row is
            ' computed.
            If T.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
            Dim Righe As List(Of FunzioniCampagnePromozionali.RigaPromozione) = New FunzioniCampagnePromozionali(Login).CalcolaRighePromozione(DBdata, DBdataTran, T.IntestatarioOriginale, ChiaveDettaglioPromozione, Quantita, 0, 0)
            ' Only Nothing is an error. An empty list inserts no rows, but the header is still
            ' updated.
            If Righe Is Nothing Then Throw New Exception("er_CalcolaRighePromozione_" & ChiaveDettaglioPromozione)
            For Each R As FunzioniCampagnePromozionali.RigaPromozione In Righe
                ' Only indexes 1 to 9 are passed, as the nine discounts; index 0 is never read.
                Dim S() As Decimal = R.Sconti
                ' A result of 0 or less aborts the loop. The sales-UM slots repeat the row's unit,
                ' quantity and price.
                If InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran, T.Chiave, T.NumeroDDT, T.DataDDT, 0, 0, T.Causale, T.Magazzino, T.IntestatarioOriginale, T.ClienteFatturazione, T.Valuta, DataConsegnaRichiesta,
                        R.TipoProdotto, R.TipoRiga, R.Prodotto, R.UM, R.Quantita, R.Prezzo, S(1), S(2), S(3), S(4), S(5), S(6), S(7), S(8), S(9), R.ScontoNC, "", 0, R.CodiceIva, 0, 0, R.Capozona, R.ProvvCapozona,
                        R.Agente, R.ProvvAgente, R.Negozio, R.ProvvNegozio, R.Nota, R.RiportaNota, R.Promozione, "", 0, R.Omaggio, False, False, False, SalvaDistinta, False, New ArrayList, RicalcolaAutoPesiColli,
                        R.Descrizione, "", "", "", aggFlagStampato, PrelieviAutomaticiLotti, 0, "", "", R.UM, R.Quantita, R.Prezzo, False) <= 0 Then Throw New Exception("er_InserisciRigaDDTVendita_" & R.Prodotto)
            Next
            ' Runs once, after every row is inserted, with the same RicalcolaAutoPesiColli and
            ' aggFlagStampato values given to each row insert.
            If Not AggiornaTestataDDTVendita(DBdata, DBdataTran, T.Chiave, RicalcolaAutoPesiColli, aggFlagStampato) Then Throw New Exception("er_AggiornaTestataDDTVendita_" & T.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
