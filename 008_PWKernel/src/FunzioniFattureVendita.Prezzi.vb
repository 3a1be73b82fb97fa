' Rewrites the prices of sales invoice rows in four ways: one product's price is set, a value is
' spread over the rows, prices and discounts are reloaded from the customer's price list, or
' percentage charges on rows in transit are recomputed. The invoice-level operations go through
' FvSuFattura, which loads the header inside a transaction, runs a row action with a separate read
' connection, and recomputes the header only if that action succeeds. Each row rewrite ends in
' FvRiscriviRiga, which takes a price and a ten-element discount array laid out as FvSconti builds
' it. The transit-charge and bill-of-materials functions instead work on the caller's connection
' and transaction.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    'Ripartizione di un valore sulle righe: per valore (quota di VATOT) o per quantita'; sommato al prezzo o in sostituzione.
    Public Enum enumModCalDistribuisciVal
        ''' <summary>
        ''' DaListino and PerValore share the value 0, so DistribuisciValoreSuRigheFatt treats
        ''' DaListino as a share of VATOT.
        ''' </summary>
        DaListino = 0
        PerValore = 0
        PerQuantita = 1
    End Enum
    ''' <summary>
    ''' Maggiorazione keeps the row's ten discounts and adds the per-unit share to its current
    ''' price; Sostituzione passes all discounts as zero and makes the share the whole price.
    ''' </summary>
    Public Enum enumModAppDistribuisciVal
        Maggiorazione = 0
        Sostituzione = 1
    End Enum

    Public Function RecuperaRigheTariffaDaKFattura(ByRef DBdata As OdbcConnection, ByVal KFattura As Integer) As ArrayList
        ' Forwards with no transaction.
        Return RecuperaRigheTariffaDaKFattura(DBdata, Nothing, KFattura)
    End Function

    Public Function RecuperaStatoFattElettronicaDaChiaveFattura(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer) As ArrayList
        ' Forwards with no transaction.
        Return RecuperaStatoFattElettronicaDaChiaveFattura(DBData, Nothing, ChiaveFattura)
    End Function

    ' Riscrive una riga con prezzo/sconti/promozione nuovi, ricalcolando i valori (ModificaRigaFatturaVendita); il prezzo in UM di vendita segue.
    Private Function FvRiscriviRiga(ByRef DBread As OdbcConnection, ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ByVal T As TestataFatturaVendita, ByVal R As RigaFattura,
                                    ByVal Prezzo As Decimal, ByVal S() As Decimal, ByVal Promozione As Integer) As Boolean
        ' The sales-unit price scales the unit price by quantity over sales quantity: Prezzo 2.00,
        ' Quantita 12, QuantitaVendita 1 gives PrzVen 24.000000. With a zero sales quantity the
        ' unit price is used as is, which avoids a division by zero.
        Dim PrzVen As Decimal = If(R.QuantitaVendita <> 0, Math.Round(Prezzo * R.Quantita / R.QuantitaVendita, 6), Prezzo)
        ' S(0) is ScontoNC and S(1)..S(9) are Sconto1..Sconto9, the layout from FvSconti. Every
        ' other row field is carried over from R, and the payment discount and exchange rate come
        ' from the header T.
        Return ModificaRigaFatturaVendita(DBread, DB, Tran, R.Chiave, R.Prodotto, R.Quantita, Prezzo, S(1), S(2), S(3), S(4), S(5), S(6), S(7), S(8), S(9), S(0), R.CodiceIva,
                                          R.Capozona, R.ProvvigioneCapozona, R.Agente, R.ProvvigioneAgente, R.Negozio, R.ProvvigioneNegozio, R.Riferimenti, R.DataRiferimenti, R.ContoProdotto,
                                          R.Omaggio, False, False, False, R.DescrizioneProdotto, Promozione, True, T.ScontoPagamento, T.tipoScontoPag, R.CentroDiCosto, R.VoceDiCosto,
                                          R.Valuta, T.Cambio, R.UMVendita, R.QuantitaVendita, PrzVen, R.Commessa, R.Magazzino)
    End Function

    Private Shared Function FvSconti(ByVal R As RigaFattura) As Decimal()
        ' Index 0 holds ScontoNC and indexes 1 to 9 hold Sconto1 to Sconto9. New Decimal(9) {}
        ' elsewhere gives ten zeros in this same layout.
        Return New Decimal() {R.ScontoNC, R.Sconto1, R.Sconto2, R.Sconto3, R.Sconto4, R.Sconto5, R.Sconto6, R.Sconto7, R.Sconto8, R.Sconto9}
    End Function

    ' Esegue Azione(DBread, DB, Tran, Testata) nella transazione, poi ricalcola la testata.
    Private Function FvSuFattura(ByVal ChiaveFattura As Integer, ByVal Azione As Func(Of OdbcConnection, OdbcConnection, OdbcTransaction, TestataFatturaVendita, Boolean)) As Boolean
        Dim Rd As OdbcConnection = Nothing
        Try
            ' Rd is a separate connection passed to the action as the read connection, while Cn
            ' and Tr carry the writes.
            Rd = FvConnessione()
            Return FvInTransazione(Function(Cn, Tr)
                                       ' The header is read inside the transaction. A non-positive
                                       ' key means it was not found, and the action is not run.
                                       Dim T As TestataFatturaVendita = RecuperaTestataFatturaVendita(Cn, Tr, ChiaveFattura)
                                       If T.Chiave <= 0 Then Return False
                                       ' AndAlso short-circuits, so the header is recomputed only
                                       ' after the action returned True.
                                       Return Azione(Rd, Cn, Tr, T) AndAlso AggiornaTestataFatturaVendita(Cn, Tr, ChiaveFattura, True)
                                   End Function)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Rd is Nothing if FvConnessione itself threw, hence the check before closing.
            If Rd IsNot Nothing Then Rd.Close()
        End Try
    End Function

    Public Function ModificaPrezziRigheFatturaVenditaDaProdotto(ByVal ChiaveFattura As Integer, ByVal Prodotto As String, ByVal Prezzo As Decimal) As Boolean
        Return FvSuFattura(ChiaveFattura, Function(Rd, Cn, Tr, T)
                                              For Each R As RigaFattura In RecuperaRigheFatturaVendita(Cn, Tr, ChiaveFattura, (Prodotto & "").Trim, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                                                  ' Gift rows are skipped. The trimmed product is
                                                  ' compared again, so only exact matches are
                                                  ' rewritten, whatever rows the lookup returned.
                                                  If R.Omaggio OrElse (R.Prodotto & "").Trim <> (Prodotto & "").Trim Then Continue For
                                                  ' Only the price changes; the row's discounts and
                                                  ' promotion are kept. The first failing row stops
                                                  ' the loop and returns False.
                                                  If Not FvRiscriviRiga(Rd, Cn, Tr, T, R, Prezzo, FvSconti(R), R.Promozione) Then Return False
                                              Next
                                              Return True
                                          End Function)
    End Function

    Public Function DistribuisciValoreSuRigheFatt(ByVal ChiaveFattura As Integer, ByVal Valore As Decimal, ByVal EscludiSoloValori As Boolean, ByVal ModCalcolo As enumModCalDistribuisciVal, ByVal ModApplica As enumModAppDistribuisciVal) As Boolean
        Return FvSuFattura(ChiaveFattura, Function(Rd, Cn, Tr, T)
                                              Dim Tipi As String = TipoRigaCicloAttivo.Prodotto & "," & TipoRigaCicloAttivo.Codicefree
                                              ' Value rows join the product and free-code rows
                                              ' only when EscludiSoloValori is False.
                                              If Not EscludiSoloValori Then Tipi &= "," & TipoRigaCicloAttivo.Valoref & "," & TipoRigaCicloAttivo.Valorer
                                              Dim Righe As New List(Of RigaFattura)
                                              For Each R As RigaFattura In RecuperaRigheFatturaVendita(Cn, Tr, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, Tipi)
                                                  ' Zero-quantity rows are left out because the share
                                                  ' is later divided by the quantity.
                                                  If Not R.Omaggio AndAlso R.Quantita <> 0 Then Righe.Add(R)
                                              Next
                                              ' Both totals are taken once, over the filtered rows
                                              ' only, before any row is rewritten.
                                              Dim TotVa As Decimal = Righe.Sum(Function(R) R.VaTot), TotQ As Decimal = Righe.Sum(Function(R) R.Quantita), Resto As Decimal = Valore
                                              For Each R As RigaFattura In Righe
                                                  ' Per quantity, a row's weight is Quantita/TotQ;
                                                  ' otherwise it is VaTot/TotVa. A zero total gives
                                                  ' every row weight 0, so Maggiorazione leaves prices
                                                  ' unchanged and Sostituzione sets them to 0.
                                                  Dim Base As Decimal = If(ModCalcolo = enumModCalDistribuisciVal.PerQuantita, If(TotQ = 0, 0, R.Quantita / TotQ), If(TotVa = 0, 0, R.VaTot / TotVa))
                                                  ' Min with the remainder keeps the sum of shares
                                                  ' from going above Valore. For example, Valore 100
                                                  ' over rows with VaTot 30 and 70 gives shares 30 and
                                                  ' 70.
                                                  Dim Quota As Decimal = Math.Min(Resto, Valore * Base)
                                                  Resto -= Quota
                                                  Dim S() As Decimal = If(ModApplica = enumModAppDistribuisciVal.Maggiorazione, FvSconti(R), New Decimal(9) {})
                                                  ' The share becomes a per-unit amount: a share of 30
                                                  ' on quantity 3 adds 10.000000 to the price, or with
                                                  ' Sostituzione makes the price 10.000000.
                                                  Dim Prezzo As Decimal = If(ModApplica = enumModAppDistribuisciVal.Maggiorazione, R.Prezzo, 0D) + Math.Round(Quota / R.Quantita, 6)
                                                  If Not FvRiscriviRiga(Rd, Cn, Tr, T, R, Prezzo, S, R.Promozione) Then Return False
                                              Next
                                              Return True
                                          End Function)
    End Function

    ' Prezzo e sconti dal listino del cliente (scaglione valido oggi); righe senza scaglione invariate.
    Private Function FvRicalcolaRigaDaListino(ByRef Rd As OdbcConnection, ByRef Cn As OdbcConnection, ByRef Tr As OdbcTransaction, ByVal T As TestataFatturaVendita, ByVal R As RigaFattura) As Boolean
        ' Rows with no product, gift rows and rows with a promotion return True unchanged, so the
        ' invoice loop continues past them.
        If (R.Prodotto & "").Trim = "" OrElse R.Omaggio OrElse R.Promozione > 0 Then Return True
        Dim Ana As FunzioniElementi.AnagraficaElementi = New FunzioniElementi(Login).PrelevaAnagraficaElementi(Cn, Tr, T.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
        ' A missing customer record returns False, which aborts the whole invoice action.
        If (Ana.Codice & "").Trim = "" Then Return False
        Dim FL As New FunzioniListini(Login)
        ' The customer's price list is used only when its financial attributes have a positive
        ' code; otherwise an empty list code is passed.
        Dim Listino As String = If(Ana.AttributiFinanziari.Codice > 0, Ana.AttributiFinanziari.ListinoVendita & "", "")
        ' The price bracket is looked up for today's date as a yyyyMMdd integer, using the row's
        ' quantity, currency, warehouse and unit.
        Dim Sc As FunzioniListini.Scaglione = FL.RecuperaScaglioneValiditaAl(Cn, Tr, R.Prodotto, Integer.Parse(Date.Now.ToString("yyyyMMdd")), R.Quantita, R.Valuta, Ana.Tipo, TipoOrdine.Vendita, Ana.Codice,
                                                                              Ana.ClienteFatturazione, Ana.CategoriaAppartenenza, Ana.Consorzio, Ana.Associazione, "", False, Listino, R.Magazzino, R.UnitaMisura, 0)
        ' With no bracket found, the row keeps its price and the loop goes on.
        If Sc.Chiave <= 0 Then Return True
        With FL.CalcolaListinoDettagliato(Sc)
            ' The detailed list price and discounts are passed in the FvSconti layout.
            Return FvRiscriviRiga(Rd, Cn, Tr, T, R, .Prezzo, New Decimal() {.ScontoNC, .Sconto1, .Sconto2, .Sconto3, .Sconto4, .Sconto5, .Sconto6, .Sconto7, .Sconto8, .Sconto9}, R.Promozione)
        End With
    End Function

    Public Function RicalcolaPrezziListinoFatturaVendita(ByVal ChiaveFattura As Integer, ByVal DistintaBaseMellalia As Boolean, ByVal AggFlagStampato As Boolean) As Boolean
        Return FvSuFattura(ChiaveFattura, Function(Rd, Cn, Tr, T)
                                              For Each R As RigaFattura In RecuperaRigheFatturaVendita(Cn, Tr, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                                                  ' The first row that returns False stops the loop,
                                                  ' and the header is then not recomputed.
                                                  If Not FvRicalcolaRigaDaListino(Rd, Cn, Tr, T, R) Then Return False
                                              Next
                                              Return True
                                          End Function)
    End Function

    Public Function RicalcolaPrezziListinoRigaFatturaVendita(ByVal ChiaveRiga As Integer, ByVal DistintaBaseMellalia As Boolean, ByVal AggTestata As Boolean, ByVal AggFlagStampato As Boolean) As Boolean
        ' The row is read first, outside any transaction, only to find its invoice key. A
        ' non-positive key returns False before anything is opened.
        Dim R As RigaFattura = RecuperaRigaFatturaVendita(ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
        If R.Chiave <= 0 Then Return False
        Return FvSuFattura(R.ChiaveFattura, Function(Rd, Cn, Tr, T) FvRicalcolaRigaDaListino(Rd, Cn, Tr, T, R))
    End Function

    ' Spese a percentuale (PROPORZIONAVALORESUFATT) delle righe in transito del cliente/causale, ricalcolate sul valore delle altre righe.
    Public Function RiproprozionaSpeseInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ClienteFatturazione As String, ByVal Causale As String) As Boolean
        Try
            Dim Righe As ArrayList = RecuperaRigheFattureVenditaInTransito(DBdata, DBdataTran, ClienteFatturazione, Causale, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            Dim Base As Decimal = 0
            For Each R As RigaFatturaInTransito In Righe
                ' The base is the sum of the discounted line values, each rounded to 2 decimals.
                ' It skips the percentage rows themselves, so charges are not computed on other
                ' charges, and it skips gift rows.
                If R.ProporzionaValoreSuFatt = 0 AndAlso Not R.Omaggio Then Base += Math.Round(FvPrezzoScontato(R.Prezzo, R.Sconto1, R.Sconto2, R.Sconto3, R.Sconto4, R.Sconto5, R.Sconto6, R.Sconto7, R.Sconto8, R.Sconto9) * R.Quantita, 2)
            Next
            For Each R As RigaFatturaInTransito In Righe
                If R.ProporzionaValoreSuFatt = 0 Then Continue For
                ' A zero quantity is treated as 1, so the whole charge goes on the price without
                ' dividing by zero.
                Dim Q As Decimal = If(R.Quantita = 0, 1D, R.Quantita)
                ' Base 500 with a 4 percent row gives 20.000000 on quantity 1 and 10.000000 on
                ' quantity 2.
                Dim Prezzo As Decimal = Math.Round(Base * R.ProporzionaValoreSuFatt / 100 / Q, 6)
                ' Discounts are zeroed so the new price alone gives the charge, and PREZZO and
                ' PRZVEN get the same value. The arguments follow the order of the ? placeholders,
                ' and the affected row count is not checked.
                FvCmd(DBdata, DBdataTran, "UPDATE dt_fatven_tran SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PREZZO=?,PRZVEN=?,SCONTO1=0,SCONTO2=0,SCONTO3=0,SCONTO4=0,SCONTO5=0,SCONTO6=0,SCONTO7=0,SCONTO8=0,SCONTO9=0 WHERE CHIAVE=?",
                      Login.Utente & "", Prezzo, Prezzo, R.Chiave).ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            ' Updates already made stay in the caller's transaction; no rollback happens here.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Riga di prodotto con la sua distinta base esplosa in dt_fatven_rows_dis; testata ricalcolata.
    Public Function InserisciDistintaEsplosa(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String,
                                             ByVal DataFattura As Integer, ByVal Causale As String, ByVal Magazzino As String, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal ClienteSpedizione As String,
                                             ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoProdotto As String, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                             ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal,
                                             ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceIva As String, ByVal Peso As Decimal,
                                             ByVal Colli As Decimal, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String,
                                             ByVal ProvvigioneNegozio As Decimal, ByVal Nota As String, ByVal Omaggio As Boolean, ByVal RiportaNotaSuFattura As Boolean, ByVal ComportamentoKit As Boolean, ByVal CalcolaReferenza As Boolean,
                                             ByVal Consorzio As String, ByVal Associazione As String, ByVal AreaManager As String, ByVal KKit As Integer, ByVal ScontoPag As Decimal,
                                             ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal MegaCons As String) As Boolean
        ' The result is True only when InserisciRigaFatturaVendita returns a positive value. The
        ' row type is fixed to Prodotto, and Prodotto is passed again later in the argument list.
        Return InserisciRigaFatturaVendita(dbDataRead, DBdata, DBdataTran, ChiaveFattura, NumeroFattura, DataFattura, 0, 0, 0, 0, Causale, Magazzino, Intestatario, ClienteFatturazione, ClienteSpedizione, Valuta,
                                           DataConsegnaRichiesta, TipoProdotto, TipoRigaCicloAttivo.Prodotto, Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                           ScontoNC, Riferimenti, DataRiferimenti, CodiceIva, Peso, Colli, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Nota, RiportaNotaSuFattura,
                                           0, Prodotto, 0, Omaggio, True, True, True, ComportamentoKit, True, CalcolaReferenza, "", Consorzio, Associazione, AreaManager, ScontoPag, tipoScontoPag,
                                           KKit:=KKit, MegaCons:=MegaCons) > 0
    End Function

End Class
