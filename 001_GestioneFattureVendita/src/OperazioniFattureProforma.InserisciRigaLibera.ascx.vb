' Adds and removes rows on a proforma invoice from values posted to the page. A free row is built
' according to the posted row type, and an order line can also be turned into a row. Free-row
' insertion parses the posted numbers and flags and loads the invoice header and the holder's
' registry record. It then writes the row through
' FunzioniFattureProforma.InserisciRigaFatturaProforma inside a transaction held on a second
' connection. Every action logs any exception and then calls VaiSchedaFatturaProforma with an ok_
' or er_ message code, on success and on failure alike.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan
Imports PWKernel
Imports System.Web
Imports System.Globalization

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Two connections are opened on the same company database: DB1 serves the lookups, and DB2
    ''' carries the transaction that wraps the header read and the row insert. The insert call
    ''' receives both, so writes stay in the transaction while reads use DB1.
    ''' </summary>
    Private Sub InserisciRigaLiberaProforma()
        Dim DB1 As New OdbcConnection
        Dim DB2 As New OdbcConnection
        ' Starts as Nothing so the Catch rolls back only if BeginTransaction was actually reached.
        Dim Transazione As OdbcTransaction = Nothing

        Try
            DB1.ConnectionString = Login.DBAziendaString
            DB1.Open()
            DB2.ConnectionString = Login.DBAziendaString
            DB2.Open()
            Transazione = DB2.BeginTransaction

            ' With no posted type the row defaults to a product row. The posted string is
            ' converted implicitly to the enum, so a non-numeric value throws and lands in the
            ' Catch.
            Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
            If (Request("tiporiga") & "").Trim <> "" Then TipoRiga = Request("tiporiga")

            Dim Quantita As Decimal = 0
            ' The comma is replaced by a dot before parsing with FormatoDecimali, so either
            ' decimal mark reaches the parser in one form. A value that still fails to parse
            ' throws and rolls everything back.
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            Dim Prezzo As Decimal = 0
            If (Request("prezzo") & "").Trim <> "" Then Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)

            ' Stays equal to Prezzo unless the product branch switches to a sales unit of measure.
            Dim PrezzoModificato As Decimal = Prezzo

            ' The nine discounts and ScontoNC each default to 0 when absent or blank, and they are
            ' passed unchanged to whichever row type is inserted.
            Dim Sconto1 As Decimal = 0
            If (Request("sconto1") & "").Trim <> "" Then Sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)

            Dim Sconto2 As Decimal = 0
            If (Request("sconto2") & "").Trim <> "" Then Sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)

            Dim Sconto3 As Decimal = 0
            If (Request("sconto3") & "").Trim <> "" Then Sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)

            Dim Sconto4 As Decimal = 0
            If (Request("sconto4") & "").Trim <> "" Then Sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)

            Dim Sconto5 As Decimal = 0
            If (Request("sconto5") & "").Trim <> "" Then Sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)

            Dim Sconto6 As Decimal = 0
            If (Request("sconto6") & "").Trim <> "" Then Sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)

            Dim Sconto7 As Decimal = 0
            If (Request("sconto7") & "").Trim <> "" Then Sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)

            Dim Sconto8 As Decimal = 0
            If (Request("sconto8") & "").Trim <> "" Then Sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)

            Dim Sconto9 As Decimal = 0
            If (Request("sconto9") & "").Trim <> "" Then Sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)

            Dim ScontoNC As Decimal = 0
            If (Request("scontonc") & "").Trim <> "" Then ScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)

            Dim Omaggio As Boolean = False
            ' Only the exact lowercase string "true" marks the row as a gift. "True" or "1" leave
            ' it False.
            If (Request("checkomaggio") & "") = "true" Then Omaggio = True

            Dim DataConsegna As Integer = 0
            ' Dates travel as integers. A value rejected by Utility.IsDate leaves 0, while an
            ' accepted value must also parse as Integer or the method fails.
            If Utility.IsDate(Request("dataconsegna") & "") Then DataConsegna = Integer.Parse(Request("dataconsegna"))

            Dim DataRiferimenti As Integer = 0
            If Utility.IsDate(Request("datariferimenti") & "") Then DataRiferimenti = Integer.Parse(Request("datariferimenti"))

            ' Read through DB2 inside the transaction. A key of 0 or less is treated as "invoice
            ' not found" and aborts before anything is written.
            Dim TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DB2, Transazione, Request("chiavefattura"))
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma")

            Dim RiportaNotaSuFattura As Boolean = False
            ' Boolean.Parse accepts "true" or "false" in any letter case; any other non-blank text
            ' throws.
            If (Request("riportanotasufattura") & "").Trim <> "" Then RiportaNotaSuFattura = Boolean.Parse(Request("riportanotasufattura") & "")

            ' The posted unit is used by the transport branch. The product branch replaces it with
            ' the product's own unit.
            Dim UM As String = ""
            If (Request("um") & "").Trim <> "" Then UM = Request("um")

            ' Loads the header's original holder with its legal address. An empty Codice means the
            ' lookup failed, and the error text carries the holder code. Its Consorzio,
            ' Associazione and AreaManager are copied onto the row whatever its type.
            Dim AnagraficaIntestatarioOri As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DB1, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.indirizzolegale, False, False, False, False, False)
            If AnagraficaIntestatarioOri.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)

            Dim Consorzio As String = AnagraficaIntestatarioOri.Consorzio
            Dim Associazione As String = AnagraficaIntestatarioOri.Associazione
            Dim AreaManager As String = AnagraficaIntestatarioOri.AreaManager

            Dim MadeIn As String = ""
            ' Only the product branch fills MadeIn and the preferential origin. The other row
            ' types pass "" and -1 as they are.
            Dim OriginePrefenziale As PWKernel.FunzioniProdotti.OriginePreferenziale = -1

            Dim RigaInserita As Integer = 0

            ' Each branch passes the same header fields. They differ in product code, unit,
            ' quantity, price, weight and description. A type matched by no Case leaves
            ' RigaInserita at 0, which the check after the Select turns into an error.
            Select Case TipoRiga
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                    Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DB1, Request("prodotto"), True, True)
                    ' A blank product code means the posted product does not exist.
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                    Dim Descrizione As String = FunzioniProdotti.RecuperaDescrizioneProdotto(DB1, Prodotto, AnagraficaIntestatarioOri, PWKernel.FunzioniProdotti.TipoDesc.Attivo)
                    ' RecuperaDescrizioneProdotto signals failure by returning the text
                    ' "er_description" rather than throwing.
                    If Descrizione = "er_description" Then Throw New Exception("er_RecuperaDescrizioneProdotto_" & Request("prodotto") & "_" & TestataFattura.IntestatarioOriginale & "_Attivo_Generica")

                    UM = Prodotto.UnitaMisura

                    Dim UMPeso As String = Prodotto.UnitaMisuraPeso
                    Dim CambioPeso As Decimal = 1
                    ' A product without a weight unit is weighed in KG. The conversion factor is
                    ' read from the CAMBIO column of an_unitmisurapeso and stays 1 when that
                    ' lookup returns nothing.
                    If UMPeso = "" Then UMPeso = "KG"
                    Dim CambioPesoObj As Object = Utility.GetCodeValue(Login.DBAziendaString, "an_unitmisurapeso", UMPeso, "CODICE", "CAMBIO", True, Nothing, "")
                    If CambioPesoObj IsNot Nothing AndAlso CambioPesoObj IsNot DBNull.Value Then CambioPeso = Decimal.Parse(CStr(CambioPesoObj))

                    ' Total weight is unit weight × quantity × factor. For example, weight 0.5,
                    ' quantity 10 and factor 1 give 5.
                    Dim PesoTot As Decimal = Decimal.Parse(CStr(Prodotto.Peso)) * Quantita * CambioPeso

                    UM = Prodotto.UnitaMisura
                    Dim UMVend As String = UM
                    Dim QuantitaVend As Decimal = 0
                    If (Request("quantitavendita") & "").Trim <> "" Then QuantitaVend = Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali)

                    ' The sales unit applies only when four conditions hold: the UTILIZZAUMVENDITA
                    ' parameter exists, it is non-blank, it parses as True, and "umvend" is posted
                    ' with a value other than "0". A non-boolean parameter value makes
                    ' Boolean.Parse throw.
                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso (Request("umvend") & "").Trim <> "" AndAlso (Request("umvend") & "").Trim <> "0" Then
                        ' Fetches the product's alternative unit and its Valore, the number of
                        ' sales units per base unit. A blank UM means the product has no such
                        ' unit.
                        Dim UMProdotto As PWKernel.FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DB1, Prodotto.Codice, Request("umvend"), False, 0)
                        If (UMProdotto.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))

                        UMVend = UMProdotto.UM

                        ' When no sales quantity is posted it is derived from the base quantity.
                        ' The price is then rescaled to the base unit. For example, Quantita 10,
                        ' Valore 12 and Prezzo 2 give QuantitaVend 120 and PrezzoModificato 120 ×
                        ' 2 / 10 = 24. A Quantita of 0 makes the division throw and the row is not
                        ' inserted.
                        If QuantitaVend <= 0 Then QuantitaVend = Quantita * UMProdotto.Valore
                        PrezzoModificato = QuantitaVend * Prezzo / Quantita
                    End If

                    ' Fills MadeIn and OriginePrefenziale through its reference arguments and
                    ' returns False on failure.
                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(DB1, Prodotto, MadeIn, OriginePrefenziale) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & Prodotto.Codice)

                    ' The rescaled price goes into the main price slot. The posted price, UMVend
                    ' and QuantitaVend follow later in the argument list, so both unit views are
                    ' stored.
                    RigaInserita = FunzioniFattureProforma.InserisciRigaFatturaProforma(DB2, Transazione, DB1, TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura,
                                                                                        0, 0, TestataFattura.Causale, TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione,
                                                                                        TestataFattura.Valuta, TestataFattura.Cambio, DataConsegna, Prodotto.TipoProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, Prodotto.Codice, UM, Quantita, PrezzoModificato,
                                                                                        Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Request("riferimenti") & "", DataRiferimenti, Request("iva"), PesoTot,
                                                                                        1, HttpUtility.UrlDecode(Request("nota") & ""), RiportaNotaSuFattura, Omaggio, True, False, Descrizione, Consorzio, Associazione, AreaManager, True, UMVend, QuantitaVend, Prezzo, 0, 0, TestataFattura.ScontoPagamento, MadeIn, OriginePrefenziale)
                ' A package row has no product code. Its unit comes from the request or else from
                ' the UMNUMERICA company parameter, and a missing or blank parameter aborts. Sales
                ' unit and quantity are simply the base ones.
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Confezione
                    Dim UMConf As String = Request("um") & ""
                    If UMConf = "" Then
                        If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "" Then
                            UMConf = Login.ParametriAziendali("UMNUMERICA")
                        Else
                            Throw New Exception("er_UMNUMERICA")
                        End If
                    End If

                    RigaInserita = FunzioniFattureProforma.InserisciRigaFatturaProforma(DB2, Transazione, DB1, TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura,
                                                                                        0, 0, TestataFattura.Causale, TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione,
                                                                                        TestataFattura.Valuta, TestataFattura.Cambio, DataConsegna, "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.Confezione, "", UMConf, Quantita, Prezzo,
                                                                                        Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Request("riferimenti") & "", DataRiferimenti, Request("iva"), 0,
                                                                                        1, HttpUtility.UrlDecode(Request("nota") & ""), RiportaNotaSuFattura, Omaggio, True, False, Request("prodotto"), Consorzio, Associazione, AreaManager, True, UMConf, Quantita, Prezzo, 0, 0, TestataFattura.ScontoPagamento, MadeIn, OriginePrefenziale)
                ' An expense row is looked up by the posted "prodotto" code. It always has
                ' quantity 1 and no unit, and its description comes from the expense record.
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa
                    Dim VoceSpesa As PWKernel.FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DB1, Request("prodotto"))
                    If (VoceSpesa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & Request("prodotto"))

                    Dim Descrizione As String = VoceSpesa.Descrizione

                    RigaInserita = FunzioniFattureProforma.InserisciRigaFatturaProforma(DB2, Transazione, DB1, TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura,
                                                                                        0, 0, TestataFattura.Causale, TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione,
                                                                                        TestataFattura.Valuta, TestataFattura.Cambio, DataConsegna, "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa, Request("prodotto"), "", 1, Prezzo,
                                                                                        Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Request("riferimenti") & "", DataRiferimenti, Request("iva"), 0,
                                                                                        1, HttpUtility.UrlDecode(Request("nota") & ""), RiportaNotaSuFattura, Omaggio, True, False, Descrizione, Consorzio, Associazione, AreaManager, True, "", 1, Prezzo, 0, 0, TestataFattura.ScontoPagamento, MadeIn, OriginePrefenziale)
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento
                    ' The description window posts no VAT code: the row takes the one the row windows look up for a row without a product.
                    Dim IvaRiga As String = Request("iva") & ""
                    ' The lookup is done with empty product fields, the billing customer and the
                    ' gift flag, and a blank code results if it returns none. This branch, like
                    ' the expense one, fixes quantity at 1 and uses the posted "prodotto" text as
                    ' the row description.
                    If IvaRiga.Trim = "" Then IvaRiga = FunzioniListini.RecuperaAssoggettamentoIva(DB1, TestataFattura.ClienteFatturazione, "", "", 0, Omaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura).Codice & ""
                    RigaInserita = FunzioniFattureProforma.InserisciRigaFatturaProforma(DB2, Transazione, DB1, TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura,
                                                                                        0, 0, TestataFattura.Causale, TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, TestataFattura.Valuta, TestataFattura.Cambio, DataConsegna, "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, "", "", 1, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Request("riferimenti") & "", DataRiferimenti, IvaRiga, 0, 1, HttpUtility.UrlDecode(Request("nota") & ""), RiportaNotaSuFattura, Omaggio, True, False, Request("prodotto"), Consorzio, Associazione, AreaManager, True, "", 1, Prezzo, 0, 0, TestataFattura.ScontoPagamento, MadeIn, OriginePrefenziale)
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseTrasporto
                    ' A transport row keeps the posted unit and quantity, has no product code or
                    ' weight, and takes its description from the posted "prodotto" text.
                    RigaInserita = FunzioniFattureProforma.InserisciRigaFatturaProforma(DB2, Transazione, DB1, TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura,
                                                                                        0, 0, TestataFattura.Causale, TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, TestataFattura.Valuta, TestataFattura.Cambio, DataConsegna, "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseTrasporto, "", UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Request("riferimenti") & "", DataRiferimenti, Request("iva"), 0, 1, HttpUtility.UrlDecode(Request("nota") & ""), RiportaNotaSuFattura, Omaggio, True, False, Request("prodotto"), Consorzio, Associazione, AreaManager, True, UM, Quantita, Prezzo, 0, 0, TestataFattura.ScontoPagamento, MadeIn, OriginePrefenziale)
            End Select

            ' Catches both a failed insert and a row type matched by no Case.
            If RigaInserita <= 0 Then Throw New Exception("er_InserisciRigaFatturaProforma")

            ' Commit happens only after every lookup and the insert succeeded. Any earlier throw
            ' leaves the transaction open for the Catch to roll back.
            Transazione.Commit()

            DB2.Close()
            DB1.Close()

            VaiSchedaFatturaProforma("ok_inserisciriga", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Transazione is still Nothing when the failure happened while opening a connection,
            ' so there is nothing to roll back.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            VaiSchedaFatturaProforma("er_inserisciriga", "")
        Finally
            ' Closes whichever connection is still open on any path, including when the explicit
            ' closes were skipped by an exception.
            If DB2.State <> ConnectionState.Closed Then DB2.Close()
            If DB1.State <> ConnectionState.Closed Then DB1.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletion is delegated entirely to FunzioniFattureProforma with the posted row key. A False
    ''' result is turned into an exception so that it is logged and reported through the same path.
    ''' </summary>
    Private Sub EliminaRigaProforma()
        Try
            If Not FunzioniFattureProforma.EliminaRigaFatturaProforma(Request("chiaveriga"), True) Then Throw New Exception("er_EliminaRigaFatturaProforma")

            VaiSchedaFatturaProforma("ok_eliminariga", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            VaiSchedaFatturaProforma("er_eliminariga", "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the posted order line onto the posted proforma through FunzioniFattureProforma. A
    ''' returned key of 0 or less counts as failure, and the result is reported with the
    ''' inseriscirigaddt message codes.
    ''' </summary>
    Private Sub InserisciRigaFatturaDaOrdine()
        Try
            If FunzioniFattureProforma.InserisciRigaFatturaProformaDaOrdine(Request("chiavefattura"), Request("chiaverigaordine")) <= 0 Then Throw New Exception("er_InserisciRigaDDTVenditaDaOrdine")

            VaiSchedaFatturaProforma("ok_inseriscirigaddt", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            VaiSchedaFatturaProforma("er_inseriscirigaddt", "")
        End Try
    End Sub

End Class
