' Adds and deletes free detail rows on a sales invoice, driven by the values posted by the invoice
' page. InserisciRigaLibera reads the request and loads the invoice header, its causal, the
' holder, the billing and shipping parties and the consortium. It then works out the commissions
' and branches on the row type to build a single call to
' FunzioniFattureVendita.InserisciRigaFatturaVendita. Any failure is raised as an exception
' carrying an error code, logged, and turned into a redirect to the invoice sheet with a generic
' error outcome. On success the user either returns to the sheet or is first asked, through
' CreaWindowChiediSubitoPrelievi, whether to pick stock from lots; EliminaRigaLibera removes a row
' by its key.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports WebWindow
Imports System.Globalization
Imports System.Web

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    'Dichiarazione oggetti
    Private FunzioniProdotti As FunzioniProdotti
    Private FunzioniListini As FunzioniListini

    ''' <summary>
    ''' Number format used to parse every decimal taken from the request, after its commas have been
    ''' replaced by dots.
    ''' </summary>
    Private FormatoDecimali As NumberFormatInfo

#Region "Linea di dettaglio libera"

    ''' <summary>
    ''' Reads the row fields from the request, validates the invoice context, and inserts one row
    ''' whose shape depends on the posted row type. All lookups share one ODBC connection opened
    ''' here. The Finally block closes that connection on every path.
    ''' </summary>
    Private Sub InserisciRigaLibera()

        Dim ConnessioneAzienda As New OdbcConnection

        Try


            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()

            ' The row type defaults to Prodotto when the request carries none. A posted value is
            ' assigned straight into the enum, so a string that cannot convert throws and ends in
            ' the generic error redirect.
            Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
            If If(Request("tiporiga"), "").Trim <> "" Then TipoRiga = Request("tiporiga")

            Dim Quantita As Decimal = 0
            ' Replacing commas with dots makes "12,5" and "12.5" reach the parser in the same
            ' form. An empty or missing field leaves the value at 0, and the same pattern is used
            ' for the price and the nine discounts.
            If If(Request("quantita"), "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            Dim Prezzo As Decimal = 0
            If If(Request("prezzo"), "").Trim <> "" Then Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)

            Dim Sconto1 As Decimal = 0
            If If(Request("sconto1"), "").Trim <> "" Then Sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            Dim Sconto2 As Decimal = 0
            If If(Request("sconto2"), "").Trim <> "" Then Sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            Dim Sconto3 As Decimal = 0
            If If(Request("sconto3"), "").Trim <> "" Then Sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            Dim Sconto4 As Decimal = 0
            If If(Request("sconto4"), "").Trim <> "" Then Sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            Dim Sconto5 As Decimal = 0
            If If(Request("sconto5"), "").Trim <> "" Then Sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            Dim Sconto6 As Decimal = 0
            If If(Request("sconto6"), "").Trim <> "" Then Sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            Dim Sconto7 As Decimal = 0
            If If(Request("sconto7"), "").Trim <> "" Then Sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            Dim Sconto8 As Decimal = 0
            If If(Request("sconto8"), "").Trim <> "" Then Sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            Dim Sconto9 As Decimal = 0
            If If(Request("sconto9"), "").Trim <> "" Then Sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
            Dim ScontoNC As Decimal = 0
            If If(Request("scontonc"), "").Trim <> "" Then ScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)
            Dim RigaOmaggio As Boolean = False
            ' The gift flag is set only by the exact lowercase string "true"; "True" or "1" leave
            ' it False.
            If If(Request("checkomaggio"), "") = "true" Then RigaOmaggio = True

            ' Starts equal to the posted price. Only the product branch changes it, when a sales
            ' unit converts the price back to the base unit.
            Dim PrezzoLordo As Decimal = Prezzo

            'Recupero testata fattura
            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ConnessioneAzienda, Request("chiavefattura"))
            ' A header key of zero or less means the invoice was not found. The error code only
            ' reaches the log, because the catch always redirects with er_inserisciriga.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            'Recupero causale
            Dim ObjCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(ConnessioneAzienda, TestataFattura.Causale)
            If If(ObjCausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleVen")

            'Recupero intestatario

            Dim ObjIntestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(ConnessioneAzienda, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.PrimoAttivoSenzaScelta)
            ' The holder is always loaded, because the product branch uses it to pick the invoice
            ' description of a product.
            If ObjIntestatario.Codice = "" Then Throw New Exception("er_ObjIntestatario_" & TestataFattura.IntestatarioOriginale)

            'Recupero cliente fatturazione

            Dim ObjClienteFatturazione As FunzioniElementi.AnagraficaElementi = ObjIntestatario
            If TestataFattura.IntestatarioOriginale <> TestataFattura.ClienteFatturazione Then
                ObjClienteFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(ConnessioneAzienda, TestataFattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.PrimoAttivoSenzaScelta)
                If ObjClienteFatturazione.Codice = "" Then Throw New Exception("er_objClieFatt_" & TestataFattura.ClienteFatturazione)
            End If

            'recupero cliente spedizione

            Dim ClienteSpedizione As String = TestataFattura.IntestatarioOriginale

            ' The shipping client falls back to the holder. RifClieSped replaces it only when it
            ' holds exactly one comma-separated entry: "C01" gives C01, while "C01,C02" keeps the
            ' holder.
            If If(TestataFattura.RifClieSped, "").Trim <> "" Then

                If If(TestataFattura.RifClieSped, "").Trim.Split(",").Count = 1 Then

                    ClienteSpedizione = If(TestataFattura.RifClieSped, "").Trim.Split(",")(0)

                End If

            End If

            ' The shipping record reuses the billing record when the codes match, and is loaded
            ' only otherwise. Its area manager is what goes onto the row.
            Dim ObjClienteSpedizione As FunzioniElementi.AnagraficaElementi = ObjClienteFatturazione

            If ClienteSpedizione <> ObjClienteFatturazione.Codice Then
                ObjClienteSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(ConnessioneAzienda, If(ClienteSpedizione, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.PrimoAttivoSenzaScelta)
                If If(ObjClienteSpedizione.Codice, "").Trim = "" Then Throw New Exception("er_ObjClieSped_" & ClienteSpedizione)
            End If

            'Recupero megaconsorzio

            Dim MegaConsorzio As String = FunzioniElementi.RecuperaMegaConsorzio(ConnessioneAzienda, ObjClienteFatturazione)
            ' Only a Nothing result is rejected; an empty consortium code is accepted and passed
            ' to the row unchanged.
            If MegaConsorzio Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & ObjClienteFatturazione.Codice)

            'Provvigioni
            Dim CapoZona As String = ""
            Dim ProvCapoZona As Decimal = 0
            Dim Agente As String = ""
            Dim ProvAgente As Decimal = 0
            Dim Negozio As String = ""
            Dim ProvNegozio As Decimal = 0

            ' Commissions come from the request only when both VISUALIZZAPROVVIGIONI and
            ' GESTISCIPROVVIGIONI are true. Otherwise they are computed from the previous price
            ' list, the price and discounts, and the shipping client. A flag value that
            ' Boolean.Parse rejects throws and ends in the generic error.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZAPROVVIGIONI")) Then

                If ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then

                    ' Under manual commissions each role is read only when its own enabling
                    ' parameter is present and true. A role that is not enabled keeps an empty
                    ' code and a zero rate on the row.
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") Then

                        If Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) Then

                            If If(Request("capozona"), "").Trim <> "" Then CapoZona = Request("capozona")
                            If If(Request("provvigionecapozona"), "").Trim <> "" Then ProvCapoZona = Decimal.Parse(Request("provvigionecapozona").Replace(",", "."), FormatoDecimali)

                        End If

                    End If

                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") Then

                        If Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) Then

                            If If(Request("agente"), "").Trim <> "" Then Agente = Request("agente")
                            If If(Request("provvigioneagente"), "").Trim <> "" Then ProvAgente = Decimal.Parse(Request("provvigioneagente").Replace(",", "."), FormatoDecimali)

                        End If

                    End If

                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") Then

                        If Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then

                            If If(Request("negozio"), "").Trim <> "" Then Negozio = Request("negozio")
                            If If(Request("provvigionenegozio"), "").Trim <> "" Then ProvNegozio = Decimal.Parse(Request("provvigionenegozio").Replace(",", "."), FormatoDecimali)

                        End If

                    End If

                Else

                    ' CalcolaProvvigioni receives the six commission variables, which then go into
                    ' the row exactly as they stand after this call. A False return aborts the
                    ' insert.
                    If Not FunzioniListini.CalcolaProvvigioni(ConnessioneAzienda, Nothing, Request("chiavelistinoprec"), Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, If(ClienteSpedizione, "").Trim, CapoZona, ProvCapoZona, Agente, ProvAgente, Negozio, ProvNegozio) Then Throw New Exception("er_CalcolaProvvigioni")

                End If

            Else

                If Not FunzioniListini.CalcolaProvvigioni(ConnessioneAzienda, Nothing, Request("chiavelistinoprec"), Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, If(ClienteSpedizione, "").Trim, CapoZona, ProvCapoZona, Agente, ProvAgente, Negozio, ProvNegozio) Then Throw New Exception("er_CalcolaProvvigioni")

            End If

            'Variabili da inserire

            Dim RiportaNotaSuFattura As Boolean = False
            If If(Request("riportanotasufattura"), "").Trim <> "" Then RiportaNotaSuFattura = Boolean.Parse(If(Request("riportanotasufattura"), ""))

            Dim DataRiferimenti As Integer = 0
            ' Dates travel as integers. The value is parsed only when Utility.IsDate accepts the
            ' string, and stays 0 otherwise.
            If Utility.IsDate(If(Request("datariferimenti"), "")) Then DataRiferimenti = Integer.Parse(Request("datariferimenti"))
            Dim DataConsegna As Integer = 0
            If Utility.IsDate(If(Request("dataconsegna"), "")) Then DataConsegna = Integer.Parse(Request("dataconsegna"))

            Dim DistintaPref As Boolean = False
            ' The same DISTINTABASEELOS flag feeds both distintapref arguments of the insert.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") Then If Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then DistintaPref = True

            ' Consortium and association come from the billing client, while the area manager
            ' comes from the shipping client.
            Dim Consorzio As String = ObjClienteFatturazione.Consorzio
            Dim Associazione As String = ObjClienteFatturazione.Associazione
            Dim AreaManager As String = ObjClienteSpedizione.AreaManager

            'Inserimento riga
            Dim ChiaveRiga As Integer = 0

            Dim UnitaMisura$ = ""
            ' The posted unit is used as it stands by PezzoLibero and QuantitaLibera rows. The
            ' product branch overwrites it with the product's own unit.
            If If(Request("um"), "").Trim <> "" Then UnitaMisura = Request("um")

            ' Stays Nothing unless the product branch fills it, and is read after the insert only
            ' when the posted row type is "1" or empty.
            Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = Nothing

            Select Case TipoRiga

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto

                    Dim MadeInOri$ = ""
                    Dim OriPref As PWKernel.FunzioniProdotti.OriginePreferenziale = -1

                    ' The code comes from Request("prodotto") in every branch. Here it must
                    ' resolve to a product, or the insert stops.
                    Dim ObjProdotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(ConnessioneAzienda, (Request("prodotto")), True, True)
                    If If(ObjProdotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                    ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(ConnessioneAzienda, (Request("prodotto")))

                    Dim Descrizione As String = FunzioniProdotti.RecuperaDescrizioneProdotto(ConnessioneAzienda, ObjProdotto, ObjIntestatario, FunzioniProdotti.TipoDesc.Fattura)
                    ' "er_description" is the sentinel returned when no invoice description can be
                    ' built for this product and holder.
                    If Descrizione = "er_description" Then Throw New Exception("er_RecuperaDescrizioneProdotto_" & Request("prodotto") & "_" & TestataFattura.IntestatarioOriginale & "_Attivo_generica")

                    Dim UMPeso As String = ObjProdotto.UnitaMisuraPeso

                    Dim Cambio As Decimal = 1
                    ' A product without a weight unit is treated as KG. The conversion factor is
                    ' read from the CAMBIO column of an_unitmisurapeso and stays 1 when the row or
                    ' the value is missing.
                    If UMPeso = "" Then UMPeso = "KG"
                    Dim Obj As Object = Utility.GetCodeValue(ConnessioneAzienda, "an_unitmisurapeso", UMPeso, "CODICE", "CAMBIO")
                    If Not Obj Is Nothing AndAlso Not Obj Is DBNull.Value Then Cambio = Decimal.Parse(Obj)

                    ' Row weight is unit weight times quantity times the factor: a weight of 0.5,
                    ' a quantity of 10 and a factor of 1 give 5. The product weight is parsed
                    ' without FormatoDecimali.
                    Dim Peso As Decimal = Decimal.Parse(ObjProdotto.Peso) * Quantita * Cambio

                    UnitaMisura = ObjProdotto.UnitaMisura

                    Dim UMVendita As String = ""
                    Dim QltVendita As Decimal = 0

                    If If(Request("quantitavendita"), "").Trim <> "" Then QltVendita = Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali)
                    ' The sales unit applies only when the UTILIZZAUMVENDITA company parameter is
                    ' non-empty and true and the request carries a sales unit other than empty or
                    ' "0".
                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso If(Request("umvend"), "").Trim <> "" AndAlso If(Request("umvend"), "").Trim <> "0" Then

                        Dim RecUMProdotto As FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(ConnessioneAzienda, ObjProdotto.Codice, Request("umvend"))
                        If If(RecUMProdotto.UM, "").Trim = "" Then Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))

                        UMVendita = RecUMProdotto.UM

                        ' Without a positive posted sales quantity, it is derived from the unit's
                        ' conversion value: a quantity of 10 with Valore 12 gives 120.
                        If QltVendita <= 0 Then QltVendita = Quantita * RecUMProdotto.Valore

                        ' Turns the price per sales unit into a price per base unit. With a sales
                        ' quantity of 120, a price of 2 and a quantity of 10, the result is 24. A
                        ' quantity of 0 makes Decimal.Divide throw, which ends in the error
                        ' redirect.
                        PrezzoLordo = Decimal.Divide(Decimal.Multiply(QltVendita, Prezzo), Quantita)

                    End If

                    ' Without a sales unit the row's sales unit is the base unit. The sales
                    ' quantity then stays as posted, or 0, while PrezVend still gets the
                    ' unconverted posted price.
                    If If(UMVendita, "").Trim = "" Then UMVendita = UnitaMisura

                    ' Fills MadeInOri and OriPref, which start as "" and -1, before they are
                    ' passed to the insert.
                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(ConnessioneAzienda, ObjProdotto, MadeInOri, OriPref) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & ObjProdotto.Codice)
                    ' Only product rows carry a warehouse, a product type, a weight and the origin
                    ' data. The row description is the one resolved from the product for the
                    ' holder.
                    ChiaveRiga = FunzioniFattureVendita.InserisciRigaFatturaVendita(TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura, Nothing, Nothing, 0, 0, TestataFattura.Causale, If(Request("magazzino"), ""), TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, ClienteSpedizione, TestataFattura.Valuta, DataConsegna, ObjProdotto.TipoProdotto, TipoRiga, ObjProdotto.Codice, UnitaMisura, Quantita, PrezzoLordo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, If(Request("riferimenti"), ""), DataRiferimenti, Request("iva"), Peso, 1, CapoZona, ProvCapoZona, Agente, ProvAgente, Negozio, ProvNegozio, HttpUtility.UrlDecode(If(Request("nota"), "")), RiportaNotaSuFattura, Nothing, "", Nothing, RigaOmaggio, True, distintapref:=DistintaPref, distintapref2:=DistintaPref, stampaDetDist:=True, descBase:=Descrizione, CodiceMegaConsorzio:=Consorzio, CodiceAssociazione:=Associazione, CodiceAreaManager:=AreaManager, ScontoPag:=TestataFattura.ScontoPagamento, TipoSconto:=TestataFattura.tipoScontoPag, AggiornaScCliSeNec:=True, CodiceCentrodicosto:=If(Request("centrodicosto"), "").Trim, CodiceVocedicosto:=If(Request("vocedicosto"), "").Trim, CodiceContoStandard:=If(Request("contostandard"), "").Trim, Cambio:=TestataFattura.Cambio, Trasporto:=0, MegaConsorzio:=MegaConsorzio, UMRif:="", UMVend:=UMVendita, QtaVend:=QltVendita, PrezVend:=Prezzo, ScontoOmaggio:=False, MadeInOri:=MadeInOri, OriPref:=OriPref, CostoStandard:=0, ControlloVarpryExSC:=True)

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.QuantitaLibera

                    ' A quantity row needs a unit: the posted one, otherwise the UMNUMERICA
                    ' company parameter, otherwise the insert stops with er_UMNUMERICA.
                    If UnitaMisura = "" Then

                        If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "" Then
                            UnitaMisura = Login.ParametriAziendali("UMNUMERICA")
                        Else

                            Throw New Exception("er_UMNUMERICA")

                        End If

                    End If

                    ' No product code is stored; the posted text in "prodotto" becomes the row
                    ' description, and detail printing is turned off.
                    ChiaveRiga = FunzioniFattureVendita.InserisciRigaFatturaVendita(TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura, Nothing, Nothing, 0, 0, TestataFattura.Causale, "", TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, ClienteSpedizione, TestataFattura.Valuta, DataConsegna, "", TipoRiga, "", UnitaMisura, Quantita, PrezzoLordo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, If(Request("riferimenti"), ""), DataRiferimenti, Request("iva"), Nothing, 1, CapoZona, ProvCapoZona, Agente, ProvAgente, Negozio, ProvNegozio, HttpUtility.UrlDecode(If(Request("nota"), "")), RiportaNotaSuFattura, Nothing, "", Nothing, RigaOmaggio, True, distintapref:=DistintaPref, distintapref2:=DistintaPref, stampaDetDist:=False, descBase:=Request("prodotto"), CodiceMegaConsorzio:=Consorzio, CodiceAssociazione:=Associazione, CodiceAreaManager:=AreaManager, ScontoPag:=TestataFattura.ScontoPagamento, TipoSconto:=TestataFattura.tipoScontoPag, AggiornaScCliSeNec:=True, CodiceCentrodicosto:=If(Request("centrodicosto"), "").Trim, CodiceVocedicosto:=If(Request("vocedicosto"), "").Trim, CodiceContoStandard:=If(Request("contostandard"), "").Trim, Cambio:=TestataFattura.Cambio, Trasporto:=0, MegaConsorzio:=MegaConsorzio, UMRif:="", UMVend:=UnitaMisura, QtaVend:=Quantita, PrezVend:=PrezzoLordo, ScontoOmaggio:=False, MadeInOri:="", OriPref:=-1, CostoStandard:=0, ControlloVarpryExSC:=True)

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa

                    ' For an expense item the posted code must match an existing expense item,
                    ' whose description becomes the row text.
                    Dim RecVoce As FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(ConnessioneAzienda, Request("prodotto"))
                    If If(RecVoce.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & Request("prodotto"))
                    Dim DescBase As String = RecVoce.Descrizione
                    ' Expense rows are stored with the item code, no unit, and a fixed quantity of
                    ' 1, so the posted quantity is ignored.
                    ChiaveRiga = FunzioniFattureVendita.InserisciRigaFatturaVendita(TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura, Nothing, Nothing, 0, 0, TestataFattura.Causale, "", TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, ClienteSpedizione, TestataFattura.Valuta, DataConsegna, "", TipoRiga, Request("prodotto"), "", 1, PrezzoLordo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, If(Request("riferimenti"), ""), DataRiferimenti, Request("iva"), Nothing, 1, CapoZona, ProvCapoZona, Agente, ProvAgente, Negozio, ProvNegozio, HttpUtility.UrlDecode(If(Request("nota"), "")), RiportaNotaSuFattura, Nothing, "", Nothing, RigaOmaggio, True, distintapref:=DistintaPref, distintapref2:=DistintaPref, stampaDetDist:=True, descBase:=DescBase, CodiceMegaConsorzio:=Consorzio, CodiceAssociazione:=Associazione, CodiceAreaManager:=AreaManager, ScontoPag:=TestataFattura.ScontoPagamento, TipoSconto:=TestataFattura.tipoScontoPag, AggiornaScCliSeNec:=True, CodiceCentrodicosto:=If(Request("centrodicosto"), "").Trim, CodiceVocedicosto:=If(Request("vocedicosto"), "").Trim, CodiceContoStandard:=If(Request("contostandard"), "").Trim, Cambio:=TestataFattura.Cambio, Trasporto:=0, MegaConsorzio:=MegaConsorzio, UMRif:="", UMVend:="", QtaVend:=1, PrezVend:=PrezzoLordo, ScontoOmaggio:=False, MadeInOri:="", OriPref:=-1, CostoStandard:=0, ControlloVarpryExSC:=True)

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiRicavo

                    ' Revenue rows do no lookup. The posted text becomes the description, and the
                    ' code and unit stay empty with a quantity of 1.
                    ChiaveRiga = FunzioniFattureVendita.InserisciRigaFatturaVendita(TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura, Nothing, Nothing, 0, 0, TestataFattura.Causale, "", TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, ClienteSpedizione, TestataFattura.Valuta, DataConsegna, "", TipoRiga, "", "", 1, PrezzoLordo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, If(Request("riferimenti"), ""), DataRiferimenti, Request("iva"), Nothing, 1, CapoZona, ProvCapoZona, Agente, ProvAgente, Negozio, ProvNegozio, HttpUtility.UrlDecode(If(Request("nota"), "")), RiportaNotaSuFattura, Nothing, "", Nothing, RigaOmaggio, True, distintapref:=DistintaPref, distintapref2:=DistintaPref, stampaDetDist:=True, descBase:=Request("prodotto"), CodiceMegaConsorzio:=Consorzio, CodiceAssociazione:=Associazione, CodiceAreaManager:=AreaManager, ScontoPag:=TestataFattura.ScontoPagamento, TipoSconto:=TestataFattura.tipoScontoPag, AggiornaScCliSeNec:=True, CodiceCentrodicosto:=If(Request("centrodicosto"), "").Trim, CodiceVocedicosto:=If(Request("vocedicosto"), "").Trim, CodiceContoStandard:=If(Request("contostandard"), "").Trim, Cambio:=TestataFattura.Cambio, Trasporto:=0, MegaConsorzio:=MegaConsorzio, UMRif:="", UMVend:="", QtaVend:=1, PrezVend:=PrezzoLordo, ScontoOmaggio:=False, MadeInOri:="", OriPref:=-1, CostoStandard:=0, ControlloVarpryExSC:=True)

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.PezzoLibero

                    ' The unit comes straight from the request, with no fallback, so it may be
                    ' empty. The description window posts no VAT code: the row takes the one the
                    ' row windows look up for a row without a product.
                    Dim IvaRiga As String = If(Request("iva"), "")
                    ' The fallback lookup passes the billing client, empty product and item codes,
                    ' zero, and the gift flag. A Nothing code becomes an empty string through the
                    ' concatenation.
                    If IvaRiga.Trim = "" Then IvaRiga = FunzioniListini.RecuperaAssoggettamentoIva(ConnessioneAzienda, TestataFattura.ClienteFatturazione, "", "", 0, RigaOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita).Codice & ""
                    ChiaveRiga = FunzioniFattureVendita.InserisciRigaFatturaVendita(TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura, Nothing, Nothing, 0, 0, TestataFattura.Causale, "", TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, ClienteSpedizione, TestataFattura.Valuta, DataConsegna, "", TipoRiga, "", UnitaMisura, Quantita, PrezzoLordo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, If(Request("riferimenti"), ""), DataRiferimenti, IvaRiga, Nothing, 1, CapoZona, ProvCapoZona, Agente, ProvAgente, Negozio, ProvNegozio, HttpUtility.UrlDecode(If(Request("nota"), "")), RiportaNotaSuFattura, Nothing, "", Nothing, RigaOmaggio, True, distintapref:=DistintaPref, distintapref2:=DistintaPref, stampaDetDist:=False, descBase:=Request("prodotto"), CodiceMegaConsorzio:=Consorzio, CodiceAssociazione:=Associazione, CodiceAreaManager:=AreaManager, ScontoPag:=TestataFattura.ScontoPagamento, TipoSconto:=TestataFattura.tipoScontoPag, AggiornaScCliSeNec:=True, CodiceCentrodicosto:=If(Request("centrodicosto"), "").Trim, CodiceVocedicosto:=If(Request("vocedicosto"), "").Trim, CodiceContoStandard:=If(Request("contostandard"), "").Trim, Cambio:=TestataFattura.Cambio, Trasporto:=0, MegaConsorzio:=MegaConsorzio, UMRif:="", UMVend:=UnitaMisura, QtaVend:=Quantita, PrezVend:=PrezzoLordo, ScontoOmaggio:=False, MadeInOri:="", OriPref:=-1, CostoStandard:=0, ControlloVarpryExSC:=True)

            End Select

            ' Also catches a row type that matches no Case, since the key then stays 0.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaFatturaVendita")
            ' The connection is closed before the follow-up window or redirect, so neither holds
            ' it open.
            ConnessioneAzienda.Close()

            If If(Request("tiporiga"), "") = "1" OrElse If(Request("tiporiga"), "") = "" Then

                ' Lot picking is offered only when the causal moves stock and the product is
                ' traced. Because AndAlso stops early, the quality parameters are not read when
                ' the causal does not move stock.
                If Not ObjCausaleVen.NoMovMaga AndAlso ParametriControlloQualita.Tracciabilita Then CreaWindowChiediSubitoPrelievi(ChiaveRiga) Else VaiSchedaFattura("ok_inserisciriga")

            Else

                VaiSchedaFattura("ok_inserisciriga")

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_inserisciriga")

        Finally

            ' On error the connection may still be open, and it is closed here; on success it was
            ' already closed above.
            If ConnessioneAzienda.State <> ConnectionState.Closed Then ConnessioneAzienda.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Builds a yes/no window that adds itself to the control tree. Yes opens picking management in
    ''' quality control for the new row, with destination type F, inside container2. No reloads this
    ''' application's table, page 6, inside container1.
    ''' </summary>
    Private Sub CreaWindowChiediSubitoPrelievi(Chiave As Integer)

        Try

            Dim Finestra As QuestionWindow = New QuestionWindow(Login, "windowchiediprelievi")
            Finestra.Width = 300
            Finestra.Height = 100
            ' Title and message share the prelevadalotti key and fall back to the bare key when no
            ' translation exists. The message is appended to any text the window already holds.
            If Language.ContainsKey("prelevadalotti") Then Finestra.Title = Language("prelevadalotti") Else Finestra.Title = "prelevadalotti"
            If Language.ContainsKey("prelevadalotti") Then Finestra.Message += Language("prelevadalotti") Else Finestra.Message += "prelevadalotti"

            Dim url As String = "app=GestioneControlloQualita"
            url += "&page=3"
            url += "&azione=gestioneprelievo"
            url += "&tipodestinazione=F"
            url += "&chiavedestinazione=" & Chiave
            ' The query string is passed through GeneraUrl before being placed inside the
            ' AjaxExecute script.
            GeneraUrl(url, , , True)

            Finestra.ActionOnYes = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(url) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"

            ' The current app name is URL-encoded, so the No action returns to the same
            ' application that posted the request.
            url = "app=" & HttpUtility.UrlEncode(If(Request("app"), ""))
            url += "&page=6"
            url += "&azione=caricatabella"
            GeneraUrl(url, , , True)
            Finestra.ActionOnNo = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            Me.Controls.Add(Finestra)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Same window as CreaWindowChiediSubitoPrelievi, with the same title, message, No action and
    ''' containers. The only difference is that picking is opened with destination type FT.
    ''' </summary>
    Private Sub CreaWindowChiediSubitoPrelieviInTransito(Chiave As Integer)

        Try

            Dim Finestra As QuestionWindow = New QuestionWindow(Login, "windowchiediprelievi")
            Finestra.Width = 300
            Finestra.Height = 100
            If Language.ContainsKey("prelevadalotti") Then Finestra.Title = Language("prelevadalotti") Else Finestra.Title = "prelevadalotti"
            If Language.ContainsKey("prelevadalotti") Then Finestra.Message += Language("prelevadalotti") Else Finestra.Message += "prelevadalotti"

            Dim url As String = "app=GestioneControlloQualita"
            url += "&page=3"
            url += "&azione=gestioneprelievo"
            url += "&tipodestinazione=FT"
            url += "&chiavedestinazione=" & Chiave
            GeneraUrl(url, , , True)

            Finestra.ActionOnYes = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(url) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"

            url = "app=" & HttpUtility.UrlEncode(If(Request("app"), ""))
            url += "&page=6"
            url += "&azione=caricatabella"
            GeneraUrl(url, , , True)
            Finestra.ActionOnNo = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            Me.Controls.Add(Finestra)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the row whose key is posted as chiaveriga, passing True for all four options of
    ''' EliminaRigaFatturaVendita. A False return or any exception is logged and redirects with
    ''' er_eliminariga.
    ''' </summary>
    Private Sub EliminaRigaLibera()
        Try

            If Not FunzioniFattureVendita.EliminaRigaFatturaVendita(Request("chiaveriga"), True, True, True, True) Then Throw New Exception("er_EliminaRigaFatturaVendita")
            VaiSchedaFattura("ok_eliminariga")

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_eliminariga")

        End Try
    End Sub

#End Region

End Class
