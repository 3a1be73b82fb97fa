Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ' Riga in transito (dt_fatven_tran) di Intestatario; le note riportabili in fattura seguono. Chiave o -1.
    Private Function FvInsTransito(ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ByVal KRigaDDT As Integer, ByVal KDDT As Integer, ByVal KRigaOrd As Integer, ByVal KOrd As Integer,
                                   ByVal Causale As String, ByVal Magazzino As String, ByVal Intestatario As String, ByVal ClieFatt As String, ByVal Valuta As String, ByVal DataCons As Integer,
                                   ByVal TipoProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal S() As Decimal,
                                   ByVal Riferimenti As String, ByVal DataRif As Integer, ByVal CodiceIva As String, ByVal Peso As Decimal, ByVal Colli As Decimal,
                                   ByVal Capozona As String, ByVal PCap As Decimal, ByVal Agente As String, ByVal PAg As Decimal, ByVal Negozio As String, ByVal PNeg As Decimal,
                                   ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Omaggio As Boolean, ByVal Descrizione As String, ByVal KKit As Integer, ByVal Commessa As String,
                                   ByVal UMVen As String, ByVal QtaVen As Decimal, ByVal PrzVen As Decimal, ByVal PropValore As Decimal, ByVal Note As IEnumerable(Of KeyValuePair(Of String, Integer))) As Integer
        ' The row's accounts as the delivery note's invoice computes them (left empty where they cannot be worked out).
        Dim Conto As String = "", CdC As String = "", VdC As String = ""
        Call New FunzioniPegasoWeb(Login).CalcolaContiCont(DB, Tran, FunzioniAnagrafiche.TipoCausale.Vendita, TipoRiga, Conto, CdC, VdC, Prodotto, Magazzino, Causale, False, False, Intestatario)
        Dim K As Integer = InserisciRigaFatturaVenditaInTransito_Dati(DB, Tran, KRigaDDT, KDDT, Causale, Magazzino, Intestatario, ClieFatt, Intestatario, "", Valuta, DataCons, TipoProdotto, TipoRiga, Prodotto, UM,
                                                                     Quantita, Prezzo, S(1), S(2), S(3), S(4), S(5), S(6), S(7), S(8), S(9), S(0), Riferimenti, DataRif, KOrd, KRigaOrd, CodiceIva, Peso, Colli,
                                                                     Capozona, PCap, Agente, PAg, Negozio, PNeg, Promozione, DistintaBase, Coupon, Omaggio, Descrizione, CdC, VdC, Conto, KKit, Commessa,
                                                                     If(UMVen = "", UM, UMVen), If(QtaVen = 0, Quantita, QtaVen), If(PrzVen = 0, Prezzo, PrzVen), "", FunzioniProdotti.OriginePreferenziale.NonImpostato, PropValore)
        If K <= 0 Then Return -1
        If Note IsNot Nothing Then
            For Each N As KeyValuePair(Of String, Integer) In Note
                If Not InserisciNotaRigaInTransito(DB, Tran, K, N.Key, CType(N.Value, FunzioniCommenti.TipoNota), True) Then Return -1
            Next
        End If
        ' The product's packaging group, as the delivery note's transit row gets it.
        If Not RicalcolaGruppoImballiRigaFatturaInTransito(DB, Tran, K, False) Then Return -1
        Return K
    End Function

    Private Shared Function FvNoteRiportabili(ByVal Lista As ArrayList) As List(Of KeyValuePair(Of String, Integer))
        Dim L As New List(Of KeyValuePair(Of String, Integer))
        If Lista IsNot Nothing Then
            For Each N As FunzioniCommenti.Nota In Lista
                If N.CampiCodice IsNot Nothing AndAlso LCase(N.CampiCodice("RIPORTASUFATTURA") & "") = "true" Then L.Add(New KeyValuePair(Of String, Integer)(N.pa, CInt(Val(N.CampiCodice("TIPONOTA") & ""))))
            Next
        End If
        Return L
    End Function

    ' Riga di DDT vendita portata nell'area di transito della fattura. Chiave della riga in transito o -1.
    Public Function InserisciRigaFatturaVenditaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As Integer
        Try
            Dim R As FunzioniDDTVendita.RigaDDT = New FunzioniDDTVendita(Login).RecuperaRigaDDTVendita(DBdata, DBdataTran, ChiaveRigaDDT, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If R.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRigaDDT)
            Return FvInsTransito(DBdata, DBdataTran, R.Chiave, CInt(Val(R.ChiaveDDT & "")), R.ChiaveRigaOrdine, R.ChiaveOrdine, R.CausaleVendita, R.Magazzino, R.CodiceIntestatario, R.ClienteFatturazione, R.Valuta,
                                 R.DataConsegnaRichiesta, R.TipoProdotto, R.TipoRiga, R.Prodotto, R.UnitaMisura, R.Quantita, R.Prezzo, {R.ScontoNC, R.Sconto1, R.Sconto2, R.Sconto3, R.Sconto4, R.Sconto5, R.Sconto6, R.Sconto7, R.Sconto8, R.Sconto9},
                                 R.Riferimenti, R.DataRiferimenti, R.CodiceIva, R.Peso, R.Colli, R.Capozona, R.ProvvigioneCapozona, R.Agente, R.ProvvigioneAgente, R.Negozio, R.ProvvigioneNegozio,
                                 R.Promozione, R.DistintaBase, R.Coupon, R.Omaggio, R.DescrizioneProdotto, R.Kkit, R.Commessa, R.UMVendita, R.QuantitaVendita, R.PrezzoVendita, 0, FvNoteRiportabili(R.ListaNote))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ' Riga di ordine vendita portata nell'area di transito (letture su DBdataRead). Chiave o -1.
    Public Function InserisciRigaFatturaVenditaInTransitoDaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As Integer
        Try
            Dim R As FunzioniOrdiniVendita.RigaOrdine = New FunzioniOrdiniVendita(Login).RecuperaRigaOrdineVendita(DBdataRead, ChiaveRigaOrdine, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If R.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdine)
            Return FvInsTransito(DBdata, DBdataTran, 0, 0, R.Chiave, R.ChiaveOrdine, R.CausaleVendita, R.Magazzino, R.CodiceCliente, R.ClienteFatturazione, R.Valuta,
                                 R.DataConsegnaRichiesta, R.TipoProdotto, R.TipoRiga, R.Prodotto, R.UnitaMisura, R.Quantita, R.Prezzo, {R.ScontoNC, R.Sconto1, R.Sconto2, R.Sconto3, R.Sconto4, R.Sconto5, R.Sconto6, R.Sconto7, R.Sconto8, R.Sconto9},
                                 R.Riferimenti, R.DataRiferimenti, R.CodiceIva, 0, 0, R.Capozona, R.ProvvigioneCapozona, R.Agente, R.ProvvigioneAgente, R.Negozio, R.ProvvigioneNegozio,
                                 R.Promozione, R.DistintaBase, R.Coupon, R.Omaggio, R.DescrizioneProdotto, R.KKit, R.Commessa, R.UMVendita, R.QuantitaVendita, R.PrezzoVendita, R.ProporzionaValoreSuFatt, FvNoteRiportabili(R.ListaNote))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Private Function FvRighePromo(ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ByVal Cliente As String, ByVal ChiaveDettaglio As Integer, ByVal Quantita As Decimal) As List(Of FunzioniCampagnePromozionali.RigaPromozione)
        Dim L As List(Of FunzioniCampagnePromozionali.RigaPromozione) = New FunzioniCampagnePromozionali(Login).CalcolaRighePromozione(DB, Tran, Cliente, ChiaveDettaglio, Quantita, 0, 0)
        If L Is Nothing Then Throw New Exception("er_CalcolaRighePromozione_" & ChiaveDettaglio)
        Return L
    End Function

    Private Function FvInsPromoFattura(ByRef Rd As OdbcConnection, ByRef Cn As OdbcConnection, ByRef Tr As OdbcTransaction, ByVal T As TestataFatturaVendita, ByVal R As FunzioniCampagnePromozionali.RigaPromozione,
                                       ByVal Magazzino As String, ByVal DataCons As Integer, ByVal SalvaDistinta As Boolean) As Boolean
        Dim S() As Decimal = R.Sconti
        Return InserisciRigaFatturaVendita(Rd, Cn, Tr, T.Chiave, T.NumeroFattura, T.DataFattura, 0, 0, 0, 0, T.Causale, Magazzino, T.IntestatarioOriginale, T.ClienteFatturazione, T.IntestatarioOriginale,
                                           T.Valuta, DataCons, R.TipoProdotto, R.TipoRiga, R.Prodotto, R.UM, R.Quantita, R.Prezzo, S(1), S(2), S(3), S(4), S(5), S(6), S(7), S(8), S(9), R.ScontoNC, "", 0, R.CodiceIva, 0, 0,
                                           R.Capozona, R.ProvvCapozona, R.Agente, R.ProvvAgente, R.Negozio, R.ProvvNegozio, R.Nota, R.RiportaNota, R.Promozione, "", 0, R.Omaggio,
                                           InserisciDistintaBaseInTabellaDistinta:=SalvaDistinta, DescProdotto:=R.Descrizione, ScontoPag:=T.ScontoPagamento, tipoScontoPag:=T.tipoScontoPag,
                                           Cambio:=T.Cambio, UMVendita:=R.UM, QuantitaVendita:=R.Quantita, PrezzoVendita:=R.Prezzo) > 0
    End Function

    Private Function FvInsPromoTransito(ByRef Cn As OdbcConnection, ByRef Tr As OdbcTransaction, ByVal Intestatario As String, ByVal ClieFatt As String, ByVal Causale As String, ByVal Valuta As String,
                                        ByVal Magazzino As String, ByVal DataCons As Integer, ByVal R As FunzioniCampagnePromozionali.RigaPromozione) As Boolean
        Dim S() As Decimal = R.Sconti.Clone
        S(0) = R.ScontoNC
        Dim Note As New List(Of KeyValuePair(Of String, Integer))
        If (R.Nota & "").Trim <> "" Then Note.Add(New KeyValuePair(Of String, Integer)(R.Nota, FunzioniCommenti.TipoNota.Utente))
        Return FvInsTransito(Cn, Tr, 0, 0, 0, 0, Causale, Magazzino, Intestatario, ClieFatt, If(Valuta = "", Login.ValutaAzienda, Valuta), DataCons, R.TipoProdotto, R.TipoRiga, R.Prodotto, R.UM, R.Quantita, R.Prezzo, S,
                             "", 0, R.CodiceIva, 0, 0, R.Capozona, R.ProvvCapozona, R.Agente, R.ProvvAgente, R.Negozio, R.ProvvNegozio, R.Promozione, "", 0, R.Omaggio, R.Descrizione, 0, "",
                             R.UM, R.Quantita, R.Prezzo, 0, Note) > 0
    End Function

    ' Aggiunge alla fattura le righe della promozione (descrizione, prodotto, omaggi) e ricalcola la testata.
    Public Function InserisciPromozione(ByVal ChiaveFattura As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal SalvaDistinta As Boolean, ByVal Quantita As Decimal,
                                        ByVal DataConsegnaRichiesta As Integer, ByVal Magazzino As String) As Boolean
        Return FvSuFattura(ChiaveFattura, Function(Rd, Cn, Tr, T)
                                              For Each R As FunzioniCampagnePromozionali.RigaPromozione In FvRighePromo(Cn, Tr, T.IntestatarioOriginale, ChiaveDettaglioPromozione, Quantita)
                                                  If Not FvInsPromoFattura(Rd, Cn, Tr, T, R, Magazzino, DataConsegnaRichiesta, SalvaDistinta) Then Return False
                                              Next
                                              Return True
                                          End Function)
    End Function

    Public Function InserisciPromozioneInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal Causale As String,
                                                  ByVal Valuta As String, ByVal ChiaveDettaglioPromozione As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal Quantita As Decimal) As Boolean
        Try
            For Each R As FunzioniCampagnePromozionali.RigaPromozione In FvRighePromo(DBdata, DBdataTran, Intestatario, ChiaveDettaglioPromozione, Quantita)
                If Not FvInsPromoTransito(DBdata, DBdataTran, Intestatario, ClienteFatturazione, Causale, Valuta, "", DataConsegnaRichiesta, R) Then Throw New Exception("er_InserisciRigaInTransito_" & R.Prodotto)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Applica la promozione a una riga di fattura esistente (prezzo/sconti del prodotto promozionato) e aggiunge descrizione e omaggi.
    Public Function ApplicaPromozioneSuRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveRiga As Integer,
                                            ByVal ChiaveDettaglioPromozione As Integer, ByVal SalvaDistinta As Boolean) As Boolean
        Try
            Dim Riga As RigaFattura = RecuperaRigaFatturaVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_" & ChiaveRiga)
            Dim T As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, Riga.ChiaveFattura)
            Dim Applicata As Boolean = False
            For Each R As FunzioniCampagnePromozionali.RigaPromozione In FvRighePromo(DBdata, DBdataTran, T.IntestatarioOriginale, ChiaveDettaglioPromozione, Riga.Quantita)
                If Not Applicata AndAlso Not R.Omaggio AndAlso R.TipoRiga <> TipoRigaCicloAttivo.Promozione Then
                    Dim S() As Decimal = R.Sconti.Clone
                    S(0) = R.ScontoNC
                    If Not FvRiscriviRiga(DBdataRead, DBdata, DBdataTran, T, Riga, R.Prezzo, S, ChiaveDettaglioPromozione) Then Throw New Exception("er_ModificaRigaFatturaVendita_" & ChiaveRiga)
                    Applicata = True
                ElseIf Not FvInsPromoFattura(DBdataRead, DBdata, DBdataTran, T, R, Riga.Magazzino, Riga.DataConsegnaRichiesta, SalvaDistinta) Then
                    Throw New Exception("er_InserisciRigaFatturaVendita_" & R.Prodotto)
                End If
            Next
            Return AggiornaTestataFatturaVendita(DBdata, DBdataTran, T.Chiave, True)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ApplicaPromozioneSuRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Try
            Dim Riga As RigaFatturaInTransito = RecuperaRigaFatturaVendita_InTransito(DBdata, DBdataTran, ChiaveRiga, False)
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito_" & ChiaveRiga)
            Dim Applicata As Boolean = False
            For Each R As FunzioniCampagnePromozionali.RigaPromozione In FvRighePromo(DBdata, DBdataTran, Riga.CodiceIntestatario, ChiaveDettaglioPromozione, Riga.Quantita)
                If Not Applicata AndAlso Not R.Omaggio AndAlso R.TipoRiga <> TipoRigaCicloAttivo.Promozione Then
                    Dim S() As Decimal = R.Sconti
                    Dim PrzVen As Decimal = If(Riga.QuantitaVendita <> 0, Math.Round(R.Prezzo * Riga.Quantita / Riga.QuantitaVendita, 6), R.Prezzo)
                    If Not ModificaRigaFatturaVenditaInTransito(DBdata, DBdataTran, Riga.Chiave, Riga.Prodotto, Riga.Quantita, R.Prezzo, S(1), S(2), S(3), S(4), S(5), S(6), S(7), S(8), S(9), R.ScontoNC, Riga.CodiceIva,
                            R.Capozona, R.ProvvCapozona, R.Agente, R.ProvvAgente, R.Negozio, R.ProvvNegozio, Riga.Riferimenti, Riga.DataRiferimenti, Riga.Omaggio, Riga.DescrizioneProdotto, ChiaveDettaglioPromozione,
                            Riga.CentroDiCosto, Riga.VoceDiCosto, Riga.ContoStandard, Riga.UMVendita, Riga.QuantitaVendita, PrzVen, Riga.Commessa) Then Throw New Exception("er_ModificaRigaFatturaVenditaInTransito_" & ChiaveRiga)
                    Applicata = True
                ElseIf Not FvInsPromoTransito(DBdata, DBdataTran, Riga.CodiceIntestatario, Riga.ClienteFatturazione, Riga.CausaleVendita, Riga.Valuta, Riga.Magazzino, Riga.DataConsegnaRichiesta, R) Then
                    Throw New Exception("er_InserisciRigaInTransito_" & R.Prodotto)
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Toglie il legame con la promozione dalle righe della fattura (le righe restano).
    Public Function SlegaPromozione(ByVal ChiaveFattura As Integer, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Return FvInTransazione(Function(Cn, Tr) FvCmd(Cn, Tr, "UPDATE dt_fatven_rows SET PROMOZIONE=0,PWUTENTE=? WHERE CHIAVEFATTURA=? AND PROMOZIONE=?", Login.Utente & "", ChiaveFattura, ChiaveDettaglioPromozione).ExecuteNonQuery() > 0)
    End Function

    Public Function SlegaPromozioneInTransito(ByVal Intestatario As String, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Return FvInTransazione(Function(Cn, Tr) FvCmd(Cn, Tr, "UPDATE dt_fatven_tran SET PROMOZIONE=0,PWUTENTE=? WHERE DITTA=? AND INTESTATARIO=? AND PROMOZIONE=?", Login.Utente & "", Login.Azienda & "", Intestatario & "", ChiaveDettaglioPromozione).ExecuteNonQuery() > 0)
    End Function

    Public Function EliminaRigheFatturaDaPromozione(ByVal ChiaveFattura As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Return FvSuFattura(ChiaveFattura, Function(Rd, Cn, Tr, T)
                                              For Each R As DataRow In FvTabella(Cn, Tr, "SELECT CHIAVE FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND PROMOZIONE=?", ChiaveFattura, ChiaveDettaglioPromozione).Rows
                                                  If Not EliminaRigaFatturaVendita(Rd, Cn, Tr, CInt(R("CHIAVE")), False, True, True, True) Then Return False
                                              Next
                                              Return True
                                          End Function)
    End Function

    Public Function EliminaRigheFatturaInTransitoDaPromozione(ByVal Intestatario As String, ByVal Causale As String, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Return FvInTransazione(Function(Cn, Tr)
                                   For Each R As DataRow In FvTabella(Cn, Tr, "SELECT CHIAVE FROM dt_fatven_tran WHERE DITTA=? AND INTESTATARIO=? AND (?='' OR CAUSALE=?) AND PROMOZIONE=?",
                                                                       Login.Azienda & "", Intestatario & "", Causale & "", Causale & "", ChiaveDettaglioPromozione).Rows
                                       If Not EliminaRigaFatturaVenditaInTransito(Cn, Tr, CInt(R("CHIAVE"))) Then Return False
                                   Next
                                   Return True
                               End Function)
    End Function

End Class
