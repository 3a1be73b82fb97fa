' Works out how much a sales invoice's total, in the invoice currency, would change if new rows
' were added, so that spending blocks can be checked before the insert happens. There are three
' sources for the new rows: one free line read from the request, every row of a delivery note
' (DDT), or a comma-separated set of sales order rows. Each calculator reads invoice, DDT and
' order data through the caller's connection and transaction. It opens its own second connection
' for product, unit-of-measure and VAT lookups, and closes it in Finally. Each returns an empty
' string on success with the delta in ValoreDaAgg, or logs the exception and returns an error
' code.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.Globalization
Imports System.Data
Imports System.Web.UI
Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Runs the block checks for invoicing from a list inside a transaction of its own, and returns
    ''' the overload's result string.
    ''' </summary>
    Private Function ControllaBlocchi_FatturazioneDaElenco(ByRef HashControlli As Hashtable) As String
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Dim RitornoFunzione As String = ""

            ' The steps run in a fixed order: connect, begin the transaction, delegate, commit.
            ' The overload needs both the open connection and the live transaction.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            RitornoFunzione = ControllaBlocchi_FatturazioneDaElenco(DBData, DBDataTran, HashControlli)

            DBDataTran.Commit()

            DBData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            ' The transaction may still be Nothing if Open or BeginTransaction failed, so Rollback
            ' is only attempted when a transaction was actually started.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller receives this error code instead of an empty string, so an
            ' empty result is what signals that the check passed.
            Return "er_controllablocchi"
        Finally
            ' Close also runs here on the success path, but Commit can fail after the connection
            ' opened, so the connection is closed again whenever it is not already closed.
            If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' This overload works on a connection and transaction that the caller has already opened. It
    ''' returns an empty string when no block applies, or the error code if something throws.
    ''' </summary>
    Private Function ControllaBlocchi_FatturazioneDaElenco(ByRef DBData As OdbcConnection, DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable) As String
        Try


            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi"
        End Try
    End Function
    ''' <summary>
    ''' Computes the value delta for adding one free line built from request fields. The result is
    ''' written to ValoreDaAgg only at the very end, so on any error the caller's value is left
    ''' untouched.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_InserisciRiga(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        ' A second connection is used for product and unit-of-measure lookups. These lookups run
        ' outside the caller's transaction.
        Dim DBData_ As New OdbcConnection
        Try
            DBData_.ConnectionString = Login.DBAziendaString
            DBData_.Open()

            ' The calculation runs only when the list of block types to analyse contains the
            ' quoted token 'FATVEN'. Otherwise the method returns success without touching
            ' ValoreDaAgg.
            Dim ControlloInseriscirigalibera As Boolean = (TipiBlocDaAnaliz.Contains("'FATVEN'"))

            If (Not ControlloInseriscirigalibera) Then Return ""

            'inserisce riga
            Dim RigaFatt As PWKernel.FunzioniFattureVendita.RigaFattura

            Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
            ' The request value is converted straight to the enum. Text that cannot be converted
            ' throws, and the Catch turns that into the error code.
            If (Request("tiporiga") & "").Trim <> "" Then TipoRiga = Request("tiporiga")

            Dim Quantita As Decimal = 0.0
            ' Commas are replaced with dots before parsing with FormatoDecimali, so a value typed
            ' as "1,5" and one typed as "1.5" both reach the parser as "1.5". Blank fields keep
            ' the default of 0.
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            Dim Prezzo As Decimal = 0.0
            If (Request("prezzo") & "").Trim <> "" Then Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)

            Dim sconto1 As Decimal = 0.0
            If (Request("sconto1") & "").Trim <> "" Then sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            Dim sconto2 As Decimal = 0.0
            If (Request("sconto2") & "").Trim <> "" Then sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            Dim sconto3 As Decimal = 0.0
            If (Request("sconto3") & "").Trim <> "" Then sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            Dim sconto4 As Decimal = 0.0
            If (Request("sconto4") & "").Trim <> "" Then sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            Dim sconto5 As Decimal = 0.0
            If (Request("sconto5") & "").Trim <> "" Then sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            Dim sconto6 As Decimal = 0.0
            If (Request("sconto6") & "").Trim <> "" Then sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            Dim sconto7 As Decimal = 0.0
            If (Request("sconto7") & "").Trim <> "" Then sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            Dim sconto8 As Decimal = 0.0
            If (Request("sconto8") & "").Trim <> "" Then sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            Dim sconto9 As Decimal = 0.0
            If (Request("sconto9") & "").Trim <> "" Then sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)

            Dim ScontoNC As Decimal = 0.0
            If (Request("scontonc") & "").Trim <> "" Then ScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)

            Dim Omaggio As Boolean = False
            ' Only the exact lowercase string "true" marks the line as a free gift (omaggio); any
            ' other value, including "True", leaves it unset.
            If (Request("checkomaggio") & "") = "true" Then Omaggio = True

            Dim PrezzoUnitarioDaUsare As Decimal = Prezzo


            'testata fattura
            Dim DatiTestataFat As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, CInt(Request("chiavefattura")))
            ' A header key of zero or less means the invoice was not found, and the method stops
            ' with an exception.
            If (DatiTestataFat.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            Dim objCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, DatiTestataFat.Causale)
            If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

            'recupera dati anagrafici intestatario e cliente fatturazione originali
            Dim objIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran,
                                                                                                                          DatiTestataFat.IntestatarioOriginale,
                                                                                                                          0,
                                                                                                                          False, False, False, False, False)
            ' An empty Codice is how a missing master record is detected. The missing key is added
            ' to the error text so the log shows which one it was.
            If (objIntestatario.Codice = "") Then Throw New Exception("er_ObjIntestatario_" & DatiTestataFat.IntestatarioOriginale)

            Dim objClienteFatt As PWKernel.FunzioniElementi.AnagraficaElementi = objIntestatario
            ' The billing customer is only loaded separately when it differs from the original
            ' holder; otherwise the holder's record is reused.
            If (DatiTestataFat.IntestatarioOriginale <> DatiTestataFat.ClienteFatturazione) Then
                objClienteFatt = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran,
                                                                           DatiTestataFat.ClienteFatturazione,
                                                                           0,
                                                                           False, False, False, False, False)
                If (objClienteFatt.Codice = "") Then Throw New Exception("er_objClieFatt_" & DatiTestataFat.ClienteFatturazione)
            End If


            Dim Prodotto As String = ""
            ' A product code is taken from the request only for Prodotto and Elemento rows. Other
            ' row types carry an empty code.
            If (TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Elemento) Then Prodotto = Request("prodotto")

            Dim UnitaMisura As String = ""
            If (Request("um") & "").Trim <> "" Then UnitaMisura = Request("um")

            Dim QuantitaVendita As Decimal = Quantita

            If (TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto) Then
                Dim objProd As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData_, Prodotto, True, True)
                If (objProd.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                If (Request("quantitavendita") & "").Trim <> "" Then QuantitaVendita = Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali)

                ' The sales unit path requires four things: the company parameter
                ' UTILIZZAUMVENDITA exists, is non-blank and parses as True; and umvend is neither
                ' blank nor "0". A non-boolean parameter value makes Boolean.Parse throw, which
                ' ends up in the error code.
                If (Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso Not (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim = "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso Not (Request("umvend") & "").Trim = "") AndAlso ((Request("umvend") & "").Trim <> "0") Then 'per le fatture usare "umvend"
                    Dim UMProdotto As PWKernel.FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData_, objProd.Codice, Request("umvend"), False, 0)
                    If (UMProdotto.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))

                    ' When no sales quantity was supplied, it is derived from the unit factor. For
                    ' example, quantity 2 with a unit Valore of 6 gives a sales quantity of 12.
                    If (QuantitaVendita <= 0) Then
                        QuantitaVendita = Quantita * UMProdotto.Valore
                    End If

                    ' The price is rescaled so that sales quantity times the new price equals the
                    ' original total. For example, 12 × 5 / 2 gives a unit price of 30.
                    PrezzoUnitarioDaUsare = (QuantitaVendita * Prezzo) / Quantita
                End If

            End If

            Dim CambioFatt As Decimal = DatiTestataFat.Cambio
            Dim PrezzoUnitarioValuta As Decimal = PrezzoUnitarioDaUsare
            ' A foreign-currency invoice has its unit price converted with the invoice exchange
            ' rate. A company-currency invoice keeps the price unchanged.
            If (Login.ValutaAzienda <> DatiTestataFat.Valuta) Then PrezzoUnitarioValuta = PrezzoUnitarioDaUsare / CambioFatt

            'CALCOLA COLONNE DA_AGGIUNGERE
            Dim DaAgg_PrezzoScontato As Decimal = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(PrezzoUnitarioDaUsare, sconto1, sconto2, sconto3, sconto4, sconto5, sconto6, sconto7, sconto8, sconto9)
            ' A free-gift line contributes nothing: its net price is zero, so both of its totals
            ' are zero.
            If (Omaggio = True) Then DaAgg_PrezzoScontato = 0

            Dim PrezzoScontato_Valuta As Decimal = DaAgg_PrezzoScontato

            ' A zero exchange rate is replaced with 1, which leaves the currency price equal to
            ' the base price. Otherwise the price is divided and rounded to six decimals; for
            ' example, 10 / 1.1 gives 9.090909.
            If (CambioFatt = 0) Then CambioFatt = 1 Else PrezzoScontato_Valuta = Math.Round(DaAgg_PrezzoScontato / CambioFatt, 6, MidpointRounding.AwayFromZero) 'valore 

            ' Row totals are rounded to two decimals, half away from zero. For example, 9.090909 ×
            ' 3 = 27.272727, which becomes 27.27.
            Dim DaAgg_VaTot As Decimal = Math.Round(DaAgg_PrezzoScontato * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            Dim DaAgg_VaTotVa As Decimal = Math.Round(PrezzoScontato_Valuta * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            Dim vaScontoPagFatt As Decimal = 0
            ' Only the fields the payment discount calculation reads are filled in on this
            ' temporary row. It is never written to the database here.
            RigaFatt = New PWKernel.FunzioniFattureVendita.RigaFattura()

            RigaFatt.TipoRiga = TipoRiga
            RigaFatt.Prodotto = Prodotto
            RigaFatt.VaTot = DaAgg_VaTot
            RigaFatt.VaTotVa = DaAgg_VaTotVa
            RigaFatt.Omaggio = Omaggio
            RigaFatt.CodiceIva = Request("iva")

            Dim ListaRighe As New List(Of PWKernel.FunzioniFattureVendita.RigaFattura) From {RigaFatt}

            ' The payment discount for the invoice including the new row is read afterwards from
            ' vaScontoPagFatt. A False return is turned into an exception.
            If Not (CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBData_, vaScontoPagFatt, DatiTestataFat, ListaRighe, True, objCausaleVen, CambioFatt, DatiTestataFat.ScontoPagamento, DatiTestataFat.tipoScontoPag)) Then
                Throw New Exception("er_CalcolaScontoPagTotaleFattura")
            End If


            'recupera righe della fattura
            Dim ColonneFatt As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, DatiTestataFat.Chiave)

            Dim FatturatoPrecVa As Decimal = 0 'valore
            ' Sums the currency totals of the rows already on the invoice, leaving out free-gift
            ' rows.
            For Each item In ColonneFatt

                Dim ColFatt As PWKernel.FunzioniFattureVendita.RigaFattura = CType(item, PWKernel.FunzioniFattureVendita.RigaFattura)
                If Not (ColFatt.Omaggio) Then FatturatoPrecVa += ColFatt.VaTotVa
            Next

            Dim FatturatoRigaVa As Decimal = FatturatoPrecVa + DaAgg_VaTotVa

            ' The delta is the new total net of the new discount, minus the old total net of the
            ' stored discount converted to currency. For example, with rows worth 100, a new row
            ' worth 20, a new discount of 3.6, a stored discount of 2 and a rate of 1: (120 − 3.6)
            ' − (100 − 2) = 18.4.
            ValoreDaAgg = (FatturatoRigaVa - vaScontoPagFatt) - ((FatturatoPrecVa - (DatiTestataFat.vaScontoPag / CambioFatt)))

            ' For a credit note the delta is negated, because adding a row lowers the net amount
            ' owed.
            If (objCausaleVen.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito) Then ValoreDaAgg = -ValoreDaAgg

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi inseriscirigalibera"
        Finally
            If Not (DBData_.State = ConnectionState.Closed) Then DBData_.Close()
        End Try
    End Function
    ''' <summary>
    ''' Computes the value delta for copying every row of the DDT named in the request into the
    ''' invoice. ValoreDaAgg is set only after every lookup has succeeded.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_InserisciRigheDaDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        Dim DBData_ As New OdbcConnection
        Try
            DBData_.ConnectionString = Login.DBAziendaString
            DBData_.Open()

            ' The same 'FATVEN' gate as for free lines. Without it the method returns success
            ' immediately.
            Dim ControlloInserisciRigheDDT As Boolean = (TipiBlocDaAnaliz.Contains("'FATVEN'"))

            If (Not ControlloInserisciRigheDDT) Then Return ""

            'testata fattura
            Dim DatiTestataFat As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, CInt(Request("chiavefattura")))
            If (DatiTestataFat.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

            Dim objCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, DatiTestataFat.Causale)
            If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

            ' A zero invoice exchange rate is replaced by 1 here, so every later division by
            ' CambioFatt in this method is guarded.
            Dim CambioFatt As Decimal = If(DatiTestataFat.Cambio <> 0, DatiTestataFat.Cambio, 1D)

            Dim DatiTestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, DBDataTran, CInt(Request("chiaveddt")))
            ' The DDT header is loaded only to confirm it exists and to read its payment discount.
            ' Its rows are fetched separately below.
            If (DatiTestataDDT.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataDDTVendita " & Request("chiaveddt"))

            Dim FatturatoRigaVa As Decimal = 0

            Dim ListaRighe As New List(Of PWKernel.FunzioniFattureVendita.RigaFattura)

            Dim ColonneDDT As ArrayList = FunzioniDDTVendita.RecuperaRigheDDTVendita(DBData, DBDataTran, CInt(Request("chiaveddt")))
            For Each item In ColonneDDT
                Dim ColDDT As PWKernel.FunzioniDDTVendita.RigaDDT = CType(item, PWKernel.FunzioniDDTVendita.RigaDDT)

                Dim CodiceIva As String = ColDDT.CodiceIva
                ' When the invoice carries a VAT exemption, each row's VAT code is looked up again
                ' for the billing customer. Rows of types other than Prodotto and Elemento pass
                ' both codes empty.
                If (DatiTestataFat.EsenzioneIva > 0) Then
                    Dim FunzioniListini As New PWKernel.FunzioniListini(Login)
                    Dim Prodotto As String = ""
                    Dim Elemento As String = ""

                    Select Case ColDDT.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto : Prodotto = ColDDT.Prodotto
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Elemento : Elemento = ColDDT.Prodotto
                    End Select

                    Dim AssogIva As PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData_,
                                                                                                             DatiTestataFat.ClienteFatturazione,
                                                                                                             Prodotto, Elemento,
                                                                                                             DatiTestataFat.EsenzioneIva, ColDDT.Omaggio,
                                                                                                             PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita)
                    CodiceIva = (AssogIva.Codice & "").Trim
                End If


                ' The discounted unit price comes from the DDT row itself, so the discounts
                ' already stored on that row are applied.
                Dim VaPrezzoUnit As Decimal = FunzioniDDTVendita.CalcolaPrezzoScontatoRigaDDT(ColDDT)

                Dim ValutaPrezzoUnit As Decimal = VaPrezzoUnit
                ' The conversion uses the invoice's exchange rate rather than one from the DDT. It
                ' is rounded to six decimals, like the free-line path.
                ValutaPrezzoUnit = Math.Round(VaPrezzoUnit / CambioFatt, 6, MidpointRounding.AwayFromZero)
                Dim VaPrezzoTot As Decimal = Math.Round(VaPrezzoUnit * ColDDT.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                ' Each row is rounded to cents before being added up. For example, rows of 3.333
                ' and 3.333 add up to 3.33 + 3.33 = 6.66, not the 6.67 that rounding the sum would
                ' give.
                Dim ValutaPrezzoTot As Decimal = Math.Round(ValutaPrezzoUnit * ColDDT.QuantitaVendita, 2, MidpointRounding.AwayFromZero)

                'memorizza valore da aggiungere -> somma di ogni riga secondo regola arrotondamento
                FatturatoRigaVa += ValutaPrezzoTot
                'INSERISCI RIGA
                Dim RigaFatt As PWKernel.FunzioniFattureVendita.RigaFattura = Nothing
                ' Only the fields needed by the payment discount calculation are copied onto the
                ' temporary invoice row.
                RigaFatt.TipoRiga = ColDDT.TipoRiga
                RigaFatt.Prodotto = ColDDT.Prodotto
                RigaFatt.VaTot = VaPrezzoTot
                RigaFatt.VaTotVa = ValutaPrezzoTot
                RigaFatt.Omaggio = ColDDT.Omaggio
                RigaFatt.CodiceIva = CodiceIva

                ListaRighe.Add(RigaFatt)
            Next


            'calcola importo sconto pagamento
            Dim ColonneFat As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, DatiTestataFat.Chiave)
            Dim LeggeFatPrecVal As Decimal = 0
            ' Previous invoice rows that are free gifts are left out of the existing total,
            ' matching how the new rows are treated.
            For Each item In ColonneFat 'righe fattura precedenti
                Dim ColDDT As PWKernel.FunzioniFattureVendita.RigaFattura = CType(item, PWKernel.FunzioniFattureVendita.RigaFattura)
                If Not (ColDDT.Omaggio) Then LeggeFatPrecVal += ColDDT.VaTotVa
            Next

            ' The grand total in currency after the insert is the existing rows plus the new DDT
            ' rows, before any payment discount.
            Dim LeggeTotaleVa As Decimal = LeggeFatPrecVal + FatturatoRigaVa 'valore

            FatturatoRigaVa = FatturatoRigaVa - (FatturatoRigaVa * DatiTestataDDT.ScontoPagamento / 100) 'valore

            Dim ScontoPagFatt As Decimal = 0
            ' The discount is recomputed over the invoice using the invoice's own discount
            ' settings and the list of DDT rows built above.
            If Not (CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBData_, ScontoPagFatt, DatiTestataFat, ListaRighe, True, objCausaleVen, CambioFatt, DatiTestataFat.ScontoPagamento, DatiTestataFat.tipoScontoPag)) Then
                Throw New Exception("er_CalcolaScontoPagTotaleFattura")
            End If

            ' The same delta formula as for free lines, using the guarded CambioFatt. Here the
            ' result is not negated for credit notes.
            ValoreDaAgg = (LeggeTotaleVa - ScontoPagFatt) - (LeggeFatPrecVal - (DatiTestataFat.vaScontoPag / CambioFatt)) 'valore

            Return "" 'se arriva qui controllato positivo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi aggiungirighedachiaveddt"
        Finally
            If Not (DBData_.State = ConnectionState.Closed) Then DBData_.Close()
        End Try
    End Function
    ''' <summary>
    ''' Computes the value delta for adding the sales order rows whose keys are listed,
    ''' comma-separated, in the request.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_InserisciRigheOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        Dim DBData_ As New OdbcConnection
        Try
            DBData_.ConnectionString = Login.DBAziendaString
            DBData_.Open()

            ' Runs only when 'FATVEN' is among the block types and 'ORDVEN' is not.
            Dim ControlloInserisciRigheOrd As Boolean = (TipiBlocDaAnaliz.Contains("'FATVEN'") AndAlso Not TipiBlocDaAnaliz.Contains("'ORDVEN'"))

            If (Not ControlloInserisciRigheOrd) Then Return ""

            ' An empty list of order rows counts as success, and ValoreDaAgg is left as it was.
            If ((Request("chiavirigheordine") & "").Trim = "") Then Return ""

            'testata fattura
            Dim DatiTestataFat As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, CInt(Request("chiavefattura") & ""))
            If (DatiTestataFat.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataFatturaVendita " & Request("chiavefattura") & "")

            Dim objCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, DatiTestataFat.Causale)
            If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

            'calcola importo sconto pagamento
            Dim ColonneFat As New List(Of PWKernel.FunzioniFattureVendita.RigaFattura)

            Dim FaturatoRigaVa As Decimal = 0
            ' Blank entries, such as those produced by a trailing comma, are skipped. A key that
            ' is not numeric makes CInt throw, which is reported through the error code.
            For Each ChiaveRiga As String In (Request("chiavirigheordine")).Split(","c)
                If ((ChiaveRiga & "").Trim = "") Then Continue For

                Dim RigaDatiOrd As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, DBDataTran, CInt(ChiaveRiga))
                ' A row key that is not found stops the whole check, and the error names the
                ' offending key.
                If (RigaDatiOrd.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)

                Dim CodiceIva As String = RigaDatiOrd.CodiceIva
                If (DatiTestataFat.EsenzioneIva > 0) Then
                    Dim FunzioniListini As New PWKernel.FunzioniListini(Login)
                    Dim Prodotto As String = ""
                    Dim Elemento As String = ""

                    Select Case RigaDatiOrd.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto : Prodotto = RigaDatiOrd.Prodotto
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Elemento : Elemento = RigaDatiOrd.Prodotto
                    End Select

                    Dim AssogIva As PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData_,
                                                                                                             DatiTestataFat.ClienteFatturazione,
                                                                                                             Prodotto, Elemento,
                                                                                                             DatiTestataFat.EsenzioneIva, RigaDatiOrd.Omaggio,
                                                                                                             PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita)
                    CodiceIva = (AssogIva.Codice & "").Trim
                End If


                Dim VaPrezzoUnit As Decimal = FunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine(RigaDatiOrd)

                Dim ValutaPrezzoUnit As Decimal = VaPrezzoUnit
                ' Each order row is converted with its own exchange rate rather than the
                ' invoice's. A zero rate is set to 1, which keeps the currency price equal to the
                ' base price.
                If (RigaDatiOrd.cambio = 0) Then RigaDatiOrd.cambio = 1 Else ValutaPrezzoUnit = Math.Round(VaPrezzoUnit / RigaDatiOrd.cambio, 6, MidpointRounding.AwayFromZero)
                Dim VaPrezzoTot As Decimal = Math.Round(VaPrezzoUnit * RigaDatiOrd.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                Dim ValutaPrezzoTot As Decimal = Math.Round(ValutaPrezzoUnit * RigaDatiOrd.QuantitaVendita, 2, MidpointRounding.AwayFromZero)

                ' As in the DDT path, the accumulated total is a sum of values already rounded row
                ' by row.
                FaturatoRigaVa += ValutaPrezzoTot 'in base a regola arrot

                'INSERISCI RIGA
                Dim RigaFatt As PWKernel.FunzioniFattureVendita.RigaFattura = Nothing
                RigaFatt.TipoRiga = RigaDatiOrd.TipoRiga
                RigaFatt.Prodotto = RigaDatiOrd.Prodotto
                RigaFatt.VaTot = VaPrezzoTot
                RigaFatt.VaTotVa = ValutaPrezzoTot
                RigaFatt.Omaggio = RigaDatiOrd.Omaggio
                RigaFatt.CodiceIva = CodiceIva

                ColonneFat.Add(RigaFatt)
            Next

            Dim ValoreScontoPagTot As Decimal = 0
            ' The discount is computed over the new order rows with the invoice's discount
            ' percentage and type.
            If Not (CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBData_, ValoreScontoPagTot, DatiTestataFat, ColonneFat, True, objCausaleVen, DatiTestataFat.Cambio, DatiTestataFat.ScontoPagamento, DatiTestataFat.tipoScontoPag)) Then
                Throw New Exception("er_CalcolaScontoPagTotaleFattura")
            End If

            'recupera righe fattura precedenti
            Dim ColFatPrecLet As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, DatiTestataFat.Chiave)
            Dim FatturatoPrecVa As Decimal = 0 'valore
            For Each item In ColFatPrecLet
                Dim ColFatt As PWKernel.FunzioniFattureVendita.RigaFattura = CType(item, PWKernel.FunzioniFattureVendita.RigaFattura)
                If Not (ColFatt.Omaggio) Then FatturatoPrecVa += ColFatt.VaTotVa
            Next

            Dim FatturatoTotRigheVa As Decimal = FatturatoPrecVa + FaturatoRigaVa

            ' The stored discount is converted using the invoice exchange rate, with 1 used when
            ' that rate is zero. The result is not negated for credit notes.
            ValoreDaAgg = (FatturatoTotRigheVa - ValoreScontoPagTot) - ((FatturatoPrecVa - (DatiTestataFat.vaScontoPag / If(DatiTestataFat.Cambio <> 0, DatiTestataFat.Cambio, 1D))))

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi inseriscirigheordine"
        Finally
            If Not (DBData_.State = ConnectionState.Closed) Then DBData_.Close()
        End Try
    End Function

End Class
