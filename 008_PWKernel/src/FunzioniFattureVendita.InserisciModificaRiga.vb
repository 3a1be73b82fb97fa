' Writes sales-invoice rows: it inserts a row together with its dependent records, rewrites an
' existing row, and computes one row's payment discount. The insert and the rewrite both apply the
' cascaded discounts to the unit price with FvPrezzoScontato and round two line totals, one as
' given and one divided by the exchange rate. Each then stores the row and, when a payment
' discount is given, hands those totals to RicalcolaScontoPagamentoRigaFatturaVendita. Each may
' also recalculate the invoice header. Every write uses the caller's connection and transaction,
' and each failing step throws a coded exception that the method's own catch logs and turns into
' -1 or False. The screen overload opens its own read connection and runs the full insert through
' FvInTransazione.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ' Cascade of Sconto1..9 on the unit price (ScontoNC excluded).
    Private Shared Function FvPrezzoScontato(ByVal Prezzo As Decimal, ByVal ParamArray Sconti() As Decimal) As Decimal
        ' Each discount is applied to the price already reduced by the previous ones, so the
        ' discounts compound rather than add. For example, 100 with 10 and 5 gives 100 - 10 = 90,
        ' then 90 - 4.5 = 85.5, not 85. A negative discount raises the price and 100 brings it to
        ' zero.
        For Each S As Decimal In Sconti
            If S <> 0 Then Prezzo -= Prezzo * S / 100
        Next
        ' The result is left unrounded; callers round only the line totals built from it.
        Return Prezzo
    End Function

    ' Inserts an invoice row: values in document and company currency, customs tariff, payment discount,
    ' note, product notes, bill of materials, references; then, if asked, recalculates the header. Returns the row key or -1.
    Public Function InserisciRigaFatturaVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer,
                                                ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer,
                                                ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal ClienteSpedizione As String,
                                                ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo,
                                                ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                                ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal,
                                                ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal,
                                                ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceIva As String, ByVal Peso As Decimal, ByVal Colli As Decimal,
                                                ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal,
                                                ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, Optional ByVal Nota As String = "", Optional ByVal RiportaNotaSuFattura As Boolean = False,
                                                Optional ByVal Promozione As Integer = 0, Optional ByVal DistintaBase As String = "", Optional ByVal Coupon As Integer = 0, Optional ByVal Omaggio As Boolean = False,
                                                Optional ByVal AggiornaTestataFattura As Boolean = False, Optional ByVal aggFlagStampato As Boolean = False, Optional ByVal InserisciImballoProdotto As Boolean = False,
                                                Optional ByVal ComportamentoKitMellalia As Boolean = False, Optional ByVal InserisciDistintaBaseInTabellaDistinta As Boolean = False, Optional ByVal CalcolaReferenza As Boolean = False,
                                                Optional ByVal DescProdotto As String = "", Optional ByVal Consorzio As String = "", Optional ByVal Associazione As String = "", Optional ByVal AreaManager As String = "",
                                                Optional ByVal ScontoPag As Decimal = 0D, Optional ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag = Nothing, Optional ByVal AggiornaScCliSeNec As Boolean = True,
                                                Optional ByVal CentroDiCosto As String = "", Optional ByVal VoceDiCosto As String = "", Optional ByVal ContoStandard As String = "", Optional ByVal Cambio As Decimal = 0D, Optional ByVal KKit As Integer = 0,
                                                Optional ByVal MegaCons As String = "", Optional ByVal Commessa As String = "", Optional ByVal UMVendita As String = "", Optional ByVal QuantitaVendita As Decimal = 0D, Optional ByVal PrezzoVendita As Decimal = 0D,
                                                Optional ByVal EsenteConai As Boolean = False, Optional ByVal MadeIn As String = "", Optional ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale = Nothing,
                                                Optional ByVal ProporzionaValoreSuFatt As Decimal = 0D, Optional ByVal RiportaNoteProdotto As Boolean = False) As Integer
        Try
            ' Both totals and the stored company prices divide by Cambio, so a missing rate of 0
            ' is treated as 1 (same currency) instead of raising a Decimal division by zero.
            If Cambio = 0 Then Cambio = 1
            ' ScontoNC is not part of the cascade, so it never affects VaTot or VaTotVa, although
            ' it is still stored with the row.
            Dim PrezzoScontato As Decimal = FvPrezzoScontato(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
            ' Rounding is done once, on the line total, to 2 decimals with halves away from zero.
            ' For example, 85.5 × 3 = 256.50, and a total of 0.125 would become 0.13.
            Dim VaTot As Decimal = Math.Round(PrezzoScontato * Quantita, 2, MidpointRounding.AwayFromZero)
            ' The company-currency total divides the unit price by the rate before multiplying by
            ' quantity. For example, with Cambio 2, 85.5 / 2 = 42.75, and 42.75 × 3 = 128.25.
            Dim VaTotVa As Decimal = Math.Round(PrezzoScontato / Cambio * Quantita, 2, MidpointRounding.AwayFromZero)
            Dim Tariffa As String = ""
            ' Rows without a product code skip the customs-tariff lookup and store an empty
            ' tariff.
            If (Prodotto & "").Trim <> "" Then
                Tariffa = New FunzioniAnagrafiche(Login).CalcolaTariffaDoganale(dbDataRead, Prodotto, DataFattura, Intestatario)
                ' CalcolaTariffaDoganale reports failure through a sentinel string rather than an
                ' exception. Turning it into an exception here lets the catch log it and return -1
                ' before anything is written.
                If Tariffa = "Er_CalcolaTariffaDoganale" Then Throw New Exception("Er_CalcolaTariffaDoganale")
            End If
            ' Keys are passed as strings. The unit price and the sale price are also passed
            ' divided by Cambio and rounded to 6 decimals, which keeps more precision than the
            ' 2-decimal totals.
            Dim Chiave As Integer = InserisciRigaFatturaVendita_Dati(DBdata, DBdataTran, ChiaveFattura, NumeroFattura, DataFattura, CStr(ChiaveRigaOrdine), CStr(ChiaveOrdine), CStr(ChiaveRigaDDT), CStr(ChiaveDDT),
                CausaleVendita & "", Magazzino & "", Intestatario & "", ClienteFatturazione & "", ClienteSpedizione & "", Valuta & "", DataConsegnaRichiesta, TipoProdotto & "", TipoRiga, Prodotto & "", UnitaMisura & "",
                Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti & "", DataRiferimenti, CodiceIva & "", Peso, Colli,
                Capozona & "", ProvvigioneCapozona, Agente & "", ProvvigioneAgente, Negozio & "", ProvvigioneNegozio, Promozione, DistintaBase & "", Coupon, ContoStandard & "", Omaggio,
                Cambio, Math.Round(Prezzo / Cambio, 6), Tariffa & "", DescProdotto & "", Consorzio & "", Associazione & "", AreaManager & "", VaTot, VaTotVa, 0D, 0D, CentroDiCosto & "", VoceDiCosto & "",
                KKit, MegaCons & "", Commessa & "", UMVendita & "", QuantitaVendita, PrezzoVendita, EsenteConai, Math.Round(PrezzoVendita / Cambio, 6), MadeIn & "", OriPrefEu, ProporzionaValoreSuFatt, "")
            ' A key of zero or below is the insert's failure signal, and every later step needs
            ' the new key.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaFatturaVendita_Dati")
            ' The invoiced progress of the source delivery-note row and order row is updated only
            ' after the invoice row exists, on the same connection and transaction. A key of 0
            ' means there is no source row, so the call is skipped.
            If ChiaveRigaDDT > 0 AndAlso Not New FunzioniDDTVendita(Login).aggAvanzFattRigaDDTVen(DBdata, DBdataTran, ChiaveRigaDDT, False) Then Throw New Exception("er_aggAvanzFattRigaDDTVen_" & ChiaveRigaDDT)
            If ChiaveRigaOrdine > 0 AndAlso Not New FunzioniOrdiniVendita(Login).aggAvanzFattRigaOrdVen(DBdata, DBdataTran, ChiaveRigaOrdine, False) Then Throw New Exception("er_aggAvanzFattRigaOrdVen_" & ChiaveRigaOrdine)
            ' With no payment discount the recalculation is skipped and the row keeps whatever
            ' amounts the insert wrote.
            If ScontoPag <> 0 Then
                If Not RicalcolaScontoPagamentoRigaFatturaVendita(DBdata, DBdataTran, Chiave, TipoRiga, Prodotto, VaTot, VaTotVa, ScontoPag, tipoScontoPag, Omaggio) Then Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaVendita_" & Chiave)
            End If
            ' A blank note adds nothing. A non-blank one is stored as a user note, and
            ' RiportaNotaSuFattura decides whether it is printed.
            If (Nota & "").Trim <> "" AndAlso Not InserisciNotaRigaFattura(DBdata, DBdataTran, Chiave, ChiaveFattura, Nota, FunzioniCommenti.TipoNota.Utente, RiportaNotaSuFattura) Then Throw New Exception("er_InserisciNotaRigaFattura")
            ' Only runs when asked for and when a product code exists. Each of the product's notes
            ' is copied to the row as a printable note taken from the product.
            If RiportaNoteProdotto AndAlso (Prodotto & "").Trim <> "" Then
                For Each N As FunzioniCommenti.Nota In New FunzioniProdotti(Login).RecuperaNote(DBdata, DBdataTran, Prodotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' Notes whose document-type list lacks "FATTURAVENDITA" are not meant for
                    ' sales invoices and are skipped. An empty value skips too, because appending
                    ' "" makes IndexOf return -1. The match is case-sensitive.
                    If (N.CampiCodice("TIPIDOCUMENTO") & "").IndexOf("FATTURAVENDITA") < 0 Then Continue For
                    If Not InserisciNotaRigaFattura(DBdata, DBdataTran, Chiave, ChiaveFattura, N.pa, FunzioniCommenti.TipoNota.RiportataDaProdotto, True) Then Throw New Exception("er_InserisciNotaRigaFattura")
                Next
            End If
            ' The bill of materials is attached with the trimmed code and a fixed quantity of 1. A
            ' blank code is ignored even when insertion is requested.
            If InserisciDistintaBaseInTabellaDistinta AndAlso (DistintaBase & "").Trim <> "" AndAlso Not InserisciRigaFatturaVendita_Distinta(DBdata, DBdataTran, CStr(Chiave), DistintaBase.Trim, 1D) Then Throw New Exception("er_InserisciRigaFatturaVendita_Distinta")
            ' References are computed only on request and only for rows with a product. The
            ' delivery-note row key is passed along so they can be tied to the source row.
            If CalcolaReferenza AndAlso (Prodotto & "").Trim <> "" AndAlso Not CalcolaReferenzeRiga(DBdata, DBdataTran, Prodotto, ChiaveFattura, Chiave, Intestatario, DataFattura, ChiaveRigaDDT) Then Throw New Exception("er_CalcolaReferenzeRiga")
            ' The header is recalculated last, after every write to the row, including its payment
            ' discount. It gets the separate read connection as well as the transactional one.
            If AggiornaTestataFattura AndAlso Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, ChiaveFattura, aggFlagStampato, "inseriscirigafattura", True, True, True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & ChiaveFattura)
            Return Chiave
        Catch ex As Exception
            ' Whatever failed, the error is logged under the current user and the caller only sees
            ' -1. The coded exception message identifies the failing step, and often the key
            ' involved.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ' Rewrites the editable data of an invoice row with its values recomputed; optionally recalculates the header.
    Public Function ModificaRigaFatturaVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String,
                                               ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal,
                                               ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal,
                                               ByVal CodiceIva As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal,
                                               ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer,
                                               ByVal ContoStandard As String, ByVal Omaggio As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal ComportamentoKitMellalia As Boolean,
                                               ByVal AggiornaTestata As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal aggFlagStampato As Boolean,
                                               ByVal ScontoPag As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                               ByVal valuta As String, ByVal cambioValuta As Decimal, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal,
                                               ByVal Commessa As String, ByVal Magazzino As String) As Boolean
        Try
            ' An invalid license stops the change before anything is read or written.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            ' The stored row is read inside the same transaction because its row type and invoice
            ' key are not parameters. The payment discount needs the row type and the header
            ' update needs the invoice key.
            Dim Riga As RigaFattura = RecuperaRigaFatturaVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A returned key of zero or below means the row was not found.
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_" & ChiaveRiga)
            ' Same rule as on insert: a zero rate counts as 1, so the divisions below cannot fail.
            If cambioValuta = 0 Then cambioValuta = 1
            Dim PrezzoScontato As Decimal = FvPrezzoScontato(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
            Dim VaTot As Decimal = Math.Round(PrezzoScontato * Quantita, 2, MidpointRounding.AwayFromZero)
            ' The totals are recomputed from the new price, discounts and quantity exactly as on
            ' insert. For example, 85.5 × 3 / rate 2 gives 128.25.
            Dim VaTotVa As Decimal = Math.Round(PrezzoScontato / cambioValuta * Quantita, 2, MidpointRounding.AwayFromZero)
            ' The payment-discount amounts are reset to 0 in the same statement. If ScontoPag is 0
            ' the row is left without them; otherwise the recalculation below writes them again
            ' from the new totals.
            Dim Sql As String = "UPDATE dt_fatven_rows SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?,CODICEARTICOLO=?,DESCRIZIONEARTICOLO=?,QUANTITA=?,PREZZO=?,SCONTO1=?,SCONTO2=?,SCONTO3=?,SCONTO4=?,SCONTO5=?," &
                "SCONTO6=?,SCONTO7=?,SCONTO8=?,SCONTO9=?,SCONTONC=?,CODICEIVA=?,CAPOZONA=?,PROVVIGIONECAPOZONA=?,AGENTE=?,PROVVIGIONEAGENTE=?,NEGOZIO=?,PROVVIGIONENEGOZIO=?,RIFERIMENTICLIENTE=?," &
                "DATARIFERIMENTICLIENTE=?,CONTOPRODOTTO=?,OMAGGIO=?,PROMOZIONE=?,CENTRODICOSTO=?,VOCEDICOSTO=?,VALUTA=?,CAMBIO=?,PREZZOVALAZIENDA=?,VATOT=?,VATOTVA=?,VASCONTOPAG=0,VASCONTOPAGVA=0," &
                "UMVEN=?,QTAVEN=?,PRZVEN=?,PREZZOVENVA=?,COMMESSA=?,MAGAZZINO=? WHERE CHIAVE=?"
            ' ODBC binds "?" placeholders by position, so the values must stay in exactly the
            ' column order of the statement, ending with the row key for WHERE. Omaggio is stored
            ' as 1 or 0, and the update must touch exactly one row.
            If FvCmd(DBdata, DBdataTran, Sql, Login.Utente & "", Login.ApplicazioneDelTab & "", CodiceProdotto & "", DescProdotto & "", Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5,
                     Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva & "", Capozona & "", ProvvigioneCapozona, Agente & "", ProvvigioneAgente, Negozio & "", ProvvigioneNegozio, RiferimentiCliente & "",
                     DataRiferimentiCliente, ContoStandard & "", If(Omaggio, 1, 0), Promozione, CentroDiCosto & "", VoceDiCosto & "", valuta & "", cambioValuta, Math.Round(Prezzo / cambioValuta, 6), VaTot, VaTotVa,
                     UMVendita & "", QuantitaVendita, PrezzoVendita, Math.Round(PrezzoVendita / cambioValuta, 6), Commessa & "", Magazzino & "", ChiaveRiga).ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE_dt_fatven_rows_" & ChiaveRiga)
            ' The row type comes from the stored row, so a change of product code does not change
            ' how the discount is decided.
            If ScontoPag <> 0 AndAlso Not RicalcolaScontoPagamentoRigaFatturaVendita(DBdata, DBdataTran, ChiaveRiga, Riga.TipoRiga, CodiceProdotto, VaTot, VaTotVa, ScontoPag, tipoScontoPag, Omaggio) Then Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaVendita_" & ChiaveRiga)
            ' The header is found through the invoice key read from the stored row, and is
            ' recalculated only after the row and its discount are written.
            If AggiornaTestata AndAlso Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, Riga.ChiaveFattura, aggFlagStampato, "modificarigafattura", True, True, True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & Riga.ChiaveFattura)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Payment discount of one row: a percentage of its values for goods, transport and expense items that allow it; zero otherwise
    ' or when the discount is taken on the document total.
    Public Function RicalcolaScontoPagamentoRigaFatturaVendita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoRiga As TipoRigaCicloAttivo, ByVal Prodotto As String,
                                                             ByVal vaTot As Decimal, ByVal vaTotVa As Decimal, ByVal ScontoPag As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal Omaggio As Boolean) As Boolean
        Try
            Dim Applica As Boolean = False
            ' Free-of-charge rows, a zero rate, or a discount applied on the document total all
            ' leave Applica False, so the row gets zero amounts.
            If Not Omaggio AndAlso ScontoPag <> 0 AndAlso tipoScontoPag <> FunzioniModalitaPagamento.tipoScontoPag.totale Then
                Select Case TipoRiga
                    ' Product, warehouse-product, normal and transport-arrival rows always take
                    ' the discount. Any row type not listed keeps Applica False.
                    Case TipoRigaCicloAttivo.ProdottoMagazzino, TipoRigaCicloAttivo.ArrivoTrasporto, TipoRigaCicloAttivo.Normale, TipoRigaCicloAttivo.Prodotto
                        Applica = True
                    Case TipoRigaCicloAttivo.VoceDiSpesa
                        ' For an expense item the code passed as product is looked up as the
                        ' expense code, and that item's own flag decides whether the discount
                        ' applies.
                        Dim Vds As FunzioniAnagrafiche.VoceDiSpesa = New FunzioniAnagrafiche(Login).RecuperaVoceDiSpesa(DBData, DBDataTran, Prodotto)
                        ' An empty code back from the lookup means the expense item was not found.
                        ' The method then fails instead of silently writing zero.
                        If (Vds.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & Prodotto)
                        Applica = Vds.appScontoPag
                End Select
            End If
            ' Each amount is a percentage of its own total, rounded to 2 decimals with halves away
            ' from zero. For example, 256.50 × 2 / 100 = 5.13, while 128.25 × 2 / 100 = 2.565
            ' becomes 2.57. Because both are rounded separately, the second need not equal the
            ' first divided by the rate.
            Dim Sc As Decimal = If(Applica, Math.Round(vaTot * ScontoPag / 100, 2, MidpointRounding.AwayFromZero), 0D)
            Dim ScVa As Decimal = If(Applica, Math.Round(vaTotVa * ScontoPag / 100, 2, MidpointRounding.AwayFromZero), 0D)
            ' The amounts are written even when they are zero, which clears any earlier discount
            ' on the row. Exactly one row must be updated, otherwise the method returns False.
            If FvCmd(DBData, DBDataTran, "UPDATE dt_fatven_rows SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,VASCONTOPAG=?,VASCONTOPAGVA=? WHERE CHIAVE=?", Login.Utente & "", Sc, ScVa, ChiaveRiga).ExecuteNonQuery <> 1 Then Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaVendita_" & ChiaveRiga)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class

Partial Public Class FunzioniFattureVendita

    ' Row entered from the invoice screen: own connections and transaction, then the full insert.
    Public Function InserisciRigaFatturaVendita(ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer,
                                                ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Intestatario As String,
                                                ByVal ClienteFatturazione As String, ByVal ClienteSpedizione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoProdotto As String,
                                                ByVal TipoRiga As TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                                ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
                                                ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                                ByVal CodiceIva As String, ByVal Peso As Decimal, ByVal Colli As Decimal, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String,
                                                ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean,
                                                ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Omaggio As Boolean, ByVal AggiornaTestataFattura As Boolean,
                                                Optional ByVal distintapref As Boolean = False, Optional ByVal distintapref2 As Boolean = False, Optional ByVal stampaDetDist As Boolean = False, Optional ByVal descBase As String = "",
                                                Optional ByVal CodiceMegaConsorzio As String = "", Optional ByVal CodiceAssociazione As String = "", Optional ByVal CodiceAreaManager As String = "", Optional ByVal ScontoPag As Decimal = 0D,
                                                Optional ByVal TipoSconto As FunzioniModalitaPagamento.tipoScontoPag = Nothing, Optional ByVal AggiornaScCliSeNec As Boolean = True, Optional ByVal CodiceCentrodicosto As String = "",
                                                Optional ByVal CodiceVocedicosto As String = "", Optional ByVal CodiceContoStandard As String = "", Optional ByVal Cambio As Decimal = 1D, Optional ByVal Trasporto As Integer = 0,
                                                Optional ByVal MegaConsorzio As String = "", Optional ByVal UMRif As String = "", Optional ByVal UMVend As String = "", Optional ByVal QtaVend As Decimal = 0D, Optional ByVal PrezVend As Decimal = 0D,
                                                Optional ByVal ScontoOmaggio As Boolean = False, Optional ByVal MadeInOri As String = "", Optional ByVal OriPref As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato,
                                                Optional ByVal CostoStandard As Decimal = 0D, Optional ByVal ControlloVarpryExSC As Boolean = True) As Integer
        ' A separate read connection is passed to the full insert and closed in Finally, whether
        ' the insert succeeds or throws.
        Dim Lettura As OdbcConnection = Nothing
        ' Starts at -1 so any path that never reaches a successful insert reports failure.
        Dim Chiave As Integer = -1
        Try
            Lettura = FvConnessione()
            ' The lambda receives the connection and transaction from FvInTransazione and sets
            ' Chiave through the closure. Its result, a key above 0, is the success it reports
            ' back, and a False result from FvInTransazione makes this overload return -1.
            If Not FvInTransazione(Function(Cn, Tr)
                                       ' Arguments are positional. The value True lands on
                                       ' aggFlagStampato, distintapref on ComportamentoKitMellalia
                                       ' and distintapref2 on
                                       ' InserisciDistintaBaseInTabellaDistinta. References are
                                       ' calculated only for Prodotto rows, and product notes are
                                       ' always carried over.
                                       Chiave = InserisciRigaFatturaVendita(Lettura, Cn, Tr, ChiaveFattura, NumeroFattura, DataFattura, ChiaveRigaDDT, ChiaveDDT, ChiaveRigaOrdine, ChiaveOrdine, CausaleVendita, Magazzino,
                                           Intestatario, ClienteFatturazione, ClienteSpedizione, Valuta, DataConsegnaRichiesta, TipoProdotto, TipoRiga, Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3,
                                           Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, CodiceIva, Peso, Colli, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente,
                                           Negozio, ProvvigioneNegozio, Nota, RiportaNotaSuFattura, Promozione, DistintaBase, Coupon, Omaggio, AggiornaTestataFattura, True, False, distintapref, distintapref2,
                                           TipoRiga = TipoRigaCicloAttivo.Prodotto, descBase, CodiceMegaConsorzio, CodiceAssociazione, CodiceAreaManager, ScontoPag, TipoSconto, AggiornaScCliSeNec, CodiceCentrodicosto,
                                           CodiceVocedicosto, CodiceContoStandard, Cambio, 0, MegaConsorzio, "", If(UMVend = "", UnitaMisura, UMVend), If(QtaVend = 0, Quantita, QtaVend), If(PrezVend = 0, Prezzo, PrezVend),
                                           False, MadeInOri, OriPref, 0D, True)
                                       ' A key above 0 is the only success signal the insert
                                       ' gives, since it returns -1 on any failure.
                                       Return Chiave > 0
                                   End Function) Then Return -1
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Lettura stays Nothing if FvConnessione threw, so the check avoids a second exception
            ' inside Finally.
            If Lettura IsNot Nothing Then Lettura.Close()
        End Try
    End Function

End Class
