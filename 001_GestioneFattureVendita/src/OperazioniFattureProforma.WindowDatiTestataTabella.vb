' Builds the editable header panel of a proforma sales invoice as nested server-side tables and
' adds it to a WebWindow. The method first resolves each default (holder, billing customer,
' carrier, payment mode, banks, currency, rate) by layering posted form values over the saved
' invoice, the source document picked by azione, and customer or carrier master data. It then
' fills four sections: main data, shipping, banks, other. Change handlers and the confirm button
' post the same parameter string back with a flag that decides which defaults are recomputed.
' Every client element ID is prefixed with Me.ClientID.
#Region "Imports"
Imports System.Xml.Serialization
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports PWKernel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports System.Web.HttpUtility
Imports WebWindow
Imports PopUpRicerca
Imports SelezionaData
Imports System.Mail
Imports Siberix.ReportWriter
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
#End Region

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ' Non-breaking space between a label and what follows it in the header cells.
    Private Const ourNONbrSpace As String = "&nbsp;"

#Region "FattureProformaVendita"
    ''' <summary>
    ''' Builds the header panel for creating, copying or editing a proforma invoice and adds it to
    ''' Window as the last step. Every value is resolved server side on each call, and the Ajax
    ''' handlers post the whole form back to this method, so it runs once per refresh. Any exception
    ''' is logged and swallowed, so a failed lookup or parse leaves Window without the panel.
    ''' </summary>
    Private Sub GeneraWindowDatiTestataProforma_Tabella( _
                                            ByRef DBData As OdbcConnection, _
                                            ByRef Window As WebWindow.WebWindow, _
                                            ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, _
                                            ByVal ObjAllestimento As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita, _
                                            ByVal ObjOrdineVendita As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita, _
                                            ByVal ObjOffertaVendita As PWKernel.FunzioniOfferteVendita.TestataOffertaVendita, _
                                            ByVal ObjDDTTrasporto As PWKernel.FunzioniDDTTrasporto.TestataDDTTrasporto, _
                                            ByVal NumeroFattura As String, _
                                            ByVal DataFattura As Integer, _
                                            ByVal CodiceIntestatario As String, _
                                            ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, _
                                            ByVal listConfNumDoc As ArrayList _
                                            )

        ' The lookups are declared here, outside the Try, and start as Nothing. Each is created
        ' only when its row is built. RicercaIntestatario, RicercaAspetto1 and RicercaAspetto2
        ' stay Nothing in the layouts that do not build them.
        Dim RicercaIntestatario As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaCausale As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaValuta As PopupRicerca.PopupRicerca = Nothing
        ' ButtonCambio is used for two different buttons. It first holds the rate recompute button
        ' in the currency row and is later reassigned to the confirm button at the bottom of the
        ' panel.
        Dim ButtonCambio As HtmlInputButton = Nothing
        Dim RicercaModalitaPagamento As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaModalitaConsegna As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaModalitaSpedizione As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaVettore As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaVettore2 As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaContattoRifFatturazione As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaContattoRifSpedizione As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaIndirizzoAlternativo As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaClienteIndAlternativo As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaBancaAppoggio As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaOrigineMerce As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaBancaCliente As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaAspetto1 As PopupRicerca.PopupRicerca = Nothing
        Dim RicercaAspetto2 As PopupRicerca.PopupRicerca = Nothing

        ' Each Throw New Exception below carries a short code such as er_codiceVettore_ followed
        ' by the offending value. The Catch at the end only logs it, so that code string is the
        ' only trace of which lookup failed.
        Try

            ' ObjCliente starts as a new blank record, not Nothing. When no holder is given, later
            ' code reads its members, such as Codice, Valuta, AttributiFinanziari and Indirizzi,
            ' without a separate Nothing test on ObjCliente itself.
            Dim ObjCliente As New FunzioniElementi.AnagraficaElementi
            Dim ClienteFatturazione As String = ""
            ' In Visual Basic a Nothing string compares equal to "", so a Nothing
            ' CodiceIntestatario also skips the lookup and leaves ClienteFatturazione empty.
            If CodiceIntestatario <> "" Then
                ObjCliente = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.TuttiGliIndirizzi, False, True, True)
                ' An empty CodiceIntestatario leaves ObjCliente blank. All later defaults test
                ' ObjCliente.Codice before using it.
                If (ObjCliente.Codice Is Nothing Or ObjCliente.Codice = "") Then Throw New Exception("er_PrelevaAnagraficaElementi")
                ' ClienteFatturazione is the holder's billing customer code. It stays "" when
                ' there is no holder or the holder has no billing customer.
                ClienteFatturazione = ObjCliente.ClienteFatturazione
            End If

            ' When there is no separate billing customer, or it equals the holder,
            ' ObjClienteFatturazione refers to the same object as ObjCliente.
            Dim ObjClienteFatturazione = ObjCliente
            ' Worked example: with no holder, both codes are "" and this branch is taken. Holder
            ' C1 with billing customer C1 takes it too. Holder C1 with billing customer C9 reaches
            ' the ElseIf and loads C9 as a separate record.
            If ClienteFatturazione = CodiceIntestatario Then
                ObjClienteFatturazione = ObjCliente
            ElseIf ClienteFatturazione <> "" Then
                ' The billing customer is loaded with 0 as the mode argument, not the enumeration
                ' value used for the holder. A blank Codice in the result throws with the billing
                ' code appended, e.g. er_PrelevaAnagraficaElementi_C9.
                ObjClienteFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, ClienteFatturazione, 0, False, True, True)
                If ObjClienteFatturazione.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ClienteFatturazione)
            End If

            ' ObjVettore stays a blank record when no carrier is resolved. The delivery, shipping
            ' and goods-appearance defaults further down read its AttributiFinanziari through
            ' If(..., ""), so empty carrier values simply fall through to the next choice.
            Dim ObjVettore As New FunzioniElementi.AnagraficaElementi
            Dim CodiceVettore As String = ""
            ' Carrier precedence: the posted value wins, then the source document for the action,
            ' then the customer default. Because a posted carrier wins, changing the customer does
            ' not reset a carrier already in the form.
            If If(Request("vettore"), "").Trim = "" Then
                ' Only the object that matches the action is read. Modify and copy use the saved
                ' TestataFattura, and each create-from action uses its own source header. Unlike
                ' the payment and currency chains below, this chain includes the
                ' transport-document action.
                If Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                    CodiceVettore = TestataFattura.Vettore
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                    CodiceVettore = ObjAllestimento.Vettore
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" Then
                    CodiceVettore = ObjOrdineVendita.Vettore
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" Then
                    CodiceVettore = ObjOffertaVendita.Vettore
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaddttrasporto" Then
                    CodiceVettore = ObjDDTTrasporto.Vettore
                Else
                    ' This branch covers plain creafatturaproforma and any other action, so those
                    ' take the customer's default carrier.
                    If If(ObjCliente.Codice, "").Trim() <> "" AndAlso If(ObjCliente.AttributiFinanziari.Vettore, "").Trim <> "" Then CodiceVettore = ObjCliente.AttributiFinanziari.Vettore
                End If
            Else
                ' The posted carrier code is used as sent, without trimming. The registry lookup
                ' below then checks that it exists.
                CodiceVettore = Request("vettore")
            End If

            ' Worked example: a posted carrier V1 that the registry does not return throws
            ' er_codiceVettore_V1. The Catch logs it, and the panel is not added to Window.
            If If(CodiceVettore, "").Trim <> "" Then
                ObjVettore = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CodiceVettore, 3, False, True, False)
                If If(ObjVettore.Codice, "").Trim() = "" Then Throw New Exception("er_codiceVettore_" & CodiceVettore)
            End If

            Dim CodicePagamento As String = ""
            Dim BancaAppoggio As String = ""
            Dim BancaCliente As String = ""
            'Modalità pagamento
            If If(Request("cambioelemento"), "").Trim = "true" Then
                ' Posted by the holder lookup. The posted payment mode is ignored, and only the
                ' new customer's default is taken. If that customer has none, CodicePagamento
                ' stays empty and the payment lookup is shown blank.
                If If(ObjCliente.Codice, "").Trim() <> "" AndAlso If(ObjCliente.AttributiFinanziari.ModalitaPagamento, "").Trim() <> "" Then CodicePagamento = ObjCliente.AttributiFinanziari.ModalitaPagamento
            Else
                ' Without a customer change the order is: posted value, then saved or copied
                ' invoice, then source document, then customer default. The transport-document
                ' action has no branch here, so it falls through to the customer's payment mode.
                If If(Request("modalitapagamento"), "").Trim <> "" Then
                    CodicePagamento = Request("modalitapagamento")
                ElseIf Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                    CodicePagamento = TestataFattura.ModalitaPagamento
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                    CodicePagamento = ObjAllestimento.ModalitaPagamento
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" Then
                    CodicePagamento = ObjOrdineVendita.ModalitaPagamento
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" Then
                    CodicePagamento = ObjOffertaVendita.ModalitaPagamento
                Else
                    If If(ObjCliente.Codice, "").Trim() <> "" AndAlso If(ObjCliente.AttributiFinanziari.ModalitaPagamento, "").Trim() <> "" Then CodicePagamento = ObjCliente.AttributiFinanziari.ModalitaPagamento
                End If
            End If
            ' ModalitaPag stays a blank record when no payment code was resolved. The bank
            ' defaults below then test ModalitaPag.Codice and skip the payment-mode source.
            Dim ModalitaPag As New FunzioniModalitaPagamento.ModalitaPagamento
            If If(CodicePagamento, "").Trim <> "" Then
                ModalitaPag = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBData, If(CodicePagamento, "").Trim)
                ' A payment code that RecuperaModalitaPagamento cannot resolve throws with the
                ' trimmed code appended, and the whole panel is dropped.
                If If(ModalitaPag.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" + If(CodicePagamento, "").Trim)
            End If

            ' On a customer change the bank for payment comes from the payment mode first, then
            ' from the billing customer. Otherwise the order is: posted value, saved invoice,
            ' payment mode, billing customer.
            If If(Request("cambioelemento"), "").Trim = "true" Then
                'banca sul modalitapagamento
                If If(ModalitaPag.Codice, "").Trim <> "" AndAlso If(ModalitaPag.BancaAppoggio, "").Trim <> "" Then
                    ' The bank taken from the payment mode is trimmed, while the value taken from
                    ' the customer below is used as stored.
                    BancaAppoggio = If(ModalitaPag.BancaAppoggio, "").Trim
                    'altrimenti banca sul cliente
                ElseIf ObjClienteFatturazione.AttributiFinanziari.Codice > 0 AndAlso ObjClienteFatturazione.AttributiFinanziari.BancaAppPag <> "" Then
                    ' The billing customer's bank is used only when its AttributiFinanziari.Codice
                    ' is positive. A Codice of 0 or less is treated as having no financial
                    ' attributes.
                    BancaAppoggio = ObjClienteFatturazione.AttributiFinanziari.BancaAppPag
                End If
                'Banca piazza cliente
                If ObjClienteFatturazione.AttributiFinanziari.Codice > 0 AndAlso ObjClienteFatturazione.AttributiFinanziari.Banca <> "" Then BancaCliente = ObjClienteFatturazione.AttributiFinanziari.Banca
            Else
                'Banca appoggio
                If If(Request("bancaappoggio"), "").Trim <> "" Then
                    ' A posted bank code is kept as sent, untrimmed, and wins over every default,
                    ' even when the payment mode posted alongside it has changed.
                    BancaAppoggio = Request("bancaappoggio")
                ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.BancaAppoggio, "").Trim <> "" Then
                    ' TestataFattura.Chiave > 0 gates every read of the saved invoice's banks.
                    ' When Chiave is 0 or less, the invoice is skipped and the payment mode, then
                    ' the billing customer, supply the default.
                    BancaAppoggio = TestataFattura.BancaAppoggio
                    'altrimenti banca sul modalitapagamento
                ElseIf If(ModalitaPag.Codice, "").Trim <> "" AndAlso If(ModalitaPag.BancaAppoggio, "").Trim <> "" Then
                    BancaAppoggio = If(ModalitaPag.BancaAppoggio, "").Trim
                    'altrimenti banca sul cliente
                ElseIf ObjClienteFatturazione.AttributiFinanziari.Codice > 0 AndAlso ObjClienteFatturazione.AttributiFinanziari.BancaAppPag <> "" Then
                    BancaAppoggio = ObjClienteFatturazione.AttributiFinanziari.BancaAppPag
                End If
                'Banca piazza cliente
                If If(Request("bancacliente"), "").Trim <> "" Then
                    ' The customer-bank chain has no payment-mode step. Its order is: posted
                    ' value, saved invoice, billing customer.
                    BancaCliente = Request("bancacliente")
                ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.BancaCliente, "").Trim <> "" Then
                    BancaCliente = TestataFattura.BancaCliente
                ElseIf ObjClienteFatturazione.AttributiFinanziari.Codice > 0 AndAlso ObjClienteFatturazione.AttributiFinanziari.Banca <> "" Then
                    BancaCliente = ObjClienteFatturazione.AttributiFinanziari.Banca
                End If
            End If

            'Valuta
            Dim CodiceValuta As String = ""
            ' Rate means units of the invoice currency per 1 unit of the company currency, as the
            ' label "1 <company currency> =" shows. 1 is the default when there is no currency.
            Dim TassoCambio As Decimal = 1
            ' A posted currency wins even on a customer change, because this chain does not test
            ' cambioelemento. Switching to a customer with another currency keeps the currency
            ' already in the form.
            If If(Request("valuta"), "").Trim <> "" Then
                CodiceValuta = Request("valuta")
            ElseIf If(Request("azione"), "").Trim = "copiafatturaproforma" OrElse Request("azione") = "modificatestataproforma" Then
                ' Copy and modify read the saved currency. The transport-document action has no
                ' branch, so it reaches the customer's currency at the last ElseIf.
                CodiceValuta = TestataFattura.Valuta
            ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                CodiceValuta = ObjAllestimento.Valuta
            ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" Then
                CodiceValuta = ObjOrdineVendita.Valuta
            ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" Then
                CodiceValuta = ObjOffertaVendita.Valuta
            ElseIf If(ObjCliente.Valuta, "").Trim() <> "" Then
                CodiceValuta = ObjCliente.Valuta
            End If

            ' A date, currency or customer change always recomputes the rate from DataFattura and
            ' drops any typed value. Otherwise a posted rate wins, and only an empty one is
            ' recomputed. The rate stays 1 when no currency is set or the currency equals the
            ' company currency.
            If If(Request("cambiodata"), "").Trim = "true" OrElse If(Request("cambiovaluta"), "").Trim = "true" OrElse If(Request("cambioelemento"), "").Trim = "true" Then
                ' With no currency, TassoCambio keeps its initial value of 1. Worked example:
                ' company currency EUR and invoice currency EUR give 1 without querying. EUR
                ' against another code asks Utility.CambioValuta.
                If CodiceValuta <> "" Then
                    If CodiceValuta = Login.ValutaAzienda Then
                        TassoCambio = 1
                    Else
                        ' Called with the company currency, the invoice currency, the integer
                        ' DataFattura and 1. TassoCambio is passed as the last argument, and its
                        ' value after the call is what the rate box shows.
                        Utility.CambioValuta(DBData, Login.ValutaAzienda, CodiceValuta, DataFattura, 1, TassoCambio)
                    End If
                End If
            Else
                ' Only a non-blank posted rate is parsed. A rate box the user emptied falls to the
                ' Else and is recomputed for DataFattura, exactly like a change event.
                If If(Request("cambio"), "").Trim <> "" Then
                    ' CDec parses with the current culture. Text that does not parse throws, and
                    ' the panel is then not rendered.
                    TassoCambio = CDec(If(Request("cambio"), "").Trim)
                Else
                    ' Same computation as the change branch above, so an empty rate box and a
                    ' change flag give the same rate for the same date and currency.
                    If CodiceValuta <> "" Then
                        If CodiceValuta = Login.ValutaAzienda Then
                            TassoCambio = 1
                        Else
                            Utility.CambioValuta(DBData, Login.ValutaAzienda, CodiceValuta, DataFattura, 1, TassoCambio)
                        End If
                    End If
                End If
            End If


            'Chiamata nuova funzione
            GeneraWindowDatiTestataProforma_Tabella_Intestazione(Window)

            ' The outer table has one PadCell row per section, in this order: main data, shipping,
            ' banks, other.
            Dim TabellaContenitoreRef As New Table
            ' The outer table is attached to Window only at the very end. Each section below adds
            ' one row to it through RigaContRef and CellaContRef, which are reassigned per
            ' section.
            TabellaContenitoreRef.CssClass = "PadTable"
            TabellaContenitoreRef.Width = Unit.Percentage(100)
            Dim RigaContRef As New TableRow
            Dim CellaContRef As New TableCell
            CellaContRef.CssClass = "PadCell"

            ' TabellaTestata is the inner table of the current section. The variable is replaced
            ' by a new Table at the start of each later section, after the previous one has been
            ' placed in its PadCell.
            Dim TabellaTestata As New Table
            TabellaTestata.ID = "TabellaTestata"
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.Width = Unit.Percentage(100)
            TabellaTestata.CellPadding = 1
            TabellaTestata.CellSpacing = 0
            Dim RigaTestata As TableRow
            Dim CellaTestata As TableCell
            ' CollNumDoc starts empty and is passed to generaHTMLConfCodice together with the
            ' number cell, the number configuration and NumeroFattura. What the call leaves in
            ' CollNumDoc becomes the numerofattura fragment below.
            Dim CollNumDoc As String
            Dim CellaTestataNumeroFattura As New TableCell
            CollNumDoc = ""
            ' The number cell is filled here but added to its row only later, in the number and
            ' date row. A False return throws er_generaHTMLConfCodice before any row is built.
            If Not FunzioniPegasoWeb.generaHTMLConfCodice(CellaTestataNumeroFattura, listConfNumDoc, NumeroFattura, "", Me.ClientID, CollNumDoc, "") Then Throw New Exception("er_generaHTMLConfCodice")
            ' ParamContainer is the body of a single-quoted JavaScript string that AjaxExecute
            ' receives. Server values are URL-encoded and then JavaScript-escaped. Client values
            ' are spliced in as "' + expr + '", so they are read from the form when the handler
            ' fires, not when the page is built. Every new parameter must follow the same quoting,
            ' or the generated script breaks.
            Dim ParamContainer As String
            ' app, page and azione repeat the values of the current request, so every repost keeps
            ' the same action and therefore follows the same default chains as this render.
            ParamContainer = "app=" & JavaScriptStringEncode(UrlEncode(Request("app")))
            ParamContainer = ParamContainer & "&page=" & JavaScriptStringEncode(UrlEncode(Request("page")))
            ParamContainer = ParamContainer & "&azione=" & JavaScriptStringEncode(UrlEncode(Request("azione")))
            ' CollNumDoc is appended exactly as generaHTMLConfCodice returned it.
            ParamContainer = ParamContainer & "&numerofattura=" & CollNumDoc
            ' The old* parameters carry the number, date and causale this render started from, so
            ' the next request can compare them with the values typed since.
            ParamContainer = ParamContainer & "&oldnumerofattura=" & JavaScriptStringEncode(UrlEncode(NumeroFattura))
            ' DataFattura is an Integer, so it is concatenated without URL or JavaScript encoding.
            ParamContainer = ParamContainer & "&olddatafattura=" & DataFattura
            ParamContainer = ParamContainer & "&oldcausale=" & JavaScriptStringEncode(UrlEncode(ObjCausale.Codice))
            ' Builds the date as yyyymmdd in the browser, so a month typed as "3" is sent as "03".
            ParamContainer = ParamContainer & "&datafattura=' + PadLeftNumber($('" & Me.ClientID & "_SelDataFattura_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFattura_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFattura_Giorno').value, 2) +'"
            ' Each lookup is read through the element ClientID_<lookup ID>_Hidden. The IDs passed
            ' to the PopupRicerca constructors below must match these names, or the script reads
            ' an element that does not exist.
            ParamContainer = ParamContainer & "&causale='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCausale_Hidden').value)+'"
            ParamContainer = ParamContainer & "&valuta='+ encodeURIComponent($('" & Me.ClientID & "_RicercaValuta_Hidden').value)+'"
            ' The rate is posted as the raw text of TextCambio. The server parses it with CDec
            ' only when no change flag is set.
            ParamContainer = ParamContainer & "&cambio='+ encodeURIComponent($('" & Me.ClientID & "_TextCambio').value)+'"
            ParamContainer = ParamContainer & "&modalitapagamento='+ encodeURIComponent($('" & Me.ClientID & "_RicercaModalitaPagamento_Hidden').value)+'"
            ParamContainer = ParamContainer & "&scontopagamento='+ encodeURIComponent($('" & Me.ClientID & "_TextScontoPagamento').value)+'"
            ParamContainer = ParamContainer & "&modalitaspedizione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaModalitaSpedizione_Hidden').value)+'"
            ParamContainer = ParamContainer & "&modalitaconsegna='+ encodeURIComponent($('" & Me.ClientID & "_RicercaModalitaConsegna_Hidden').value)+'"
            ' Because the carrier is always posted, later renders take the form's carrier over any
            ' source-document or customer default, as the carrier chain above requires.
            ParamContainer = ParamContainer & "&vettore='+ encodeURIComponent($('" & Me.ClientID & "_RicercaVettore_Hidden').value)+'"
            ParamContainer = ParamContainer & "&vettore2='+ encodeURIComponent($('" & Me.ClientID & "_RicercaVettore2_Hidden').value)+'"
            ParamContainer = ParamContainer & "&contattoriffatturazione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaContattoRifFatturazione_Hidden').value)+'"
            ParamContainer = ParamContainer & "&contattorifspedizione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaContattoRifSpedizione_Hidden').value)+'"
            ' tempiconsegna is always sent, even when empty. Request("tempiconsegna") is therefore
            ' non-Nothing on every repost, which the IsNot Nothing test on the delivery-time box
            ' relies on.
            ParamContainer = ParamContainer & "&tempiconsegna='+ encodeURIComponent($('" & Me.ClientID & "_TextTempiConsegna').value)+'"
            ' Boolean.Parse accepts only true or false, in any letter case. Any other value
            ' throws, and the panel is then not rendered.
            If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb("ASPETTOESTERIOREBENITABELLATO")) Then
                ' In lookup mode both appearance values come from the RicercaAspetto1 and
                ' RicercaAspetto2 hidden fields, which exist only when the same parameter test
                ' builds them in the bank section.
                ParamContainer = ParamContainer & "&aspettoesterioredeibeni1='+ encodeURIComponent($('" & Me.ClientID & "_RicercaAspetto1_Hidden').value)+'"
                ParamContainer = ParamContainer & "&aspettoesterioredeibeni2='+ encodeURIComponent($('" & Me.ClientID & "_RicercaAspetto2_Hidden').value)+'"
            Else
                ' In free-text mode the first appearance value is the text of
                ' TextAspettoEsterioreBeni1, URL-encoded in the browser.
                ParamContainer = ParamContainer & "&aspettoesterioredeibeni1='+ encodeURIComponent($('" & Me.ClientID & "_TextAspettoEsterioreBeni1').value)+'"
                ' In free-text mode there is no second appearance field, so it is always sent
                ' empty.
                ParamContainer = ParamContainer & "&aspettoesterioredeibeni2="
            End If
            ' indirizzoalternativo and clienteindalternativo drive the choice between the two
            ' shipping-address layouts on the next render.
            ParamContainer = ParamContainer & "&indirizzoalternativo='+ encodeURIComponent($('" & Me.ClientID & "_RicercaIndirizzoAlternativo_Hidden').value)+'"
            ParamContainer = ParamContainer & "&clienteindalternativo='+ encodeURIComponent($('" & Me.ClientID & "_RicercaClienteIndAlternativo_Hidden').value)+'"

            ' The esenzioneiva fragment reads DropEsenzioneIva, so its condition must match the
            ' one that renders the drop-down below. Otherwise the client script reads a control
            ' that is not on the page.
            Dim EsenzioniDisponibili As New ArrayList
            ' Available exemptions are computed only for modify and copy. They use the saved
            ' invoice's billing customer, date, total in company currency and causale, not the
            ' values currently typed in the form.
            If Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                EsenzioniDisponibili = FunzioniElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBData, TestataFattura.ClienteFatturazione, TestataFattura.DataFattura, TestataFattura.TotaleValAzienda, TestataFattura.Causale, FunzioniAnagrafiche.TipoCausale.CausaleVendita)

                ' The fragment is added when there is at least one available exemption or the
                ' saved invoice already has one (EsenzioneIVA > 0). Worked example: 0 available
                ' and saved 0 gives an empty parameter.
                If (EsenzioniDisponibili IsNot Nothing AndAlso Not EsenzioniDisponibili Is DBNull.Value AndAlso EsenzioniDisponibili.Count > 0) OrElse TestataFattura.EsenzioneIVA > 0 Then
                    ' Sends the value of the selected drop-down item, which is either an exemption
                    ' code or -1.
                    ParamContainer = ParamContainer & "&esenzioneiva=' + $('" & Me.ClientID & "_DropEsenzioneIva').value +'"
                Else
                    ' Empty when no drop-down is rendered, so a repost carries esenzioneiva with
                    ' no value.
                    ParamContainer = ParamContainer & "&esenzioneiva="
                End If
            Else
                ' Every action other than modify and copy sends esenzioneiva empty, matching the
                ' absence of the exemption row for them.
                ParamContainer = ParamContainer & "&esenzioneiva="
            End If

            ' Packages, pallets and weights are sent only on modify, because the text boxes they
            ' read are created only for that action further down.
            If Request("azione") = "modificatestataproforma" Then
                ' These five fragments read TextColli, TextPallet, TextPesoNetto, TextPesoLordo
                ' and TextPesoPallet, the IDs given to the boxes in the packaging row.
                ParamContainer = ParamContainer & "&colli='+ encodeURIComponent($('" & Me.ClientID & "_TextColli').value)+'"
                ParamContainer = ParamContainer & "&pallet='+ encodeURIComponent($('" & Me.ClientID & "_TextPallet').value)+'"
                ParamContainer = ParamContainer & "&pesonetto='+ encodeURIComponent($('" & Me.ClientID & "_TextPesoNetto').value)+'"
                ParamContainer = ParamContainer & "&pesolordo='+ encodeURIComponent($('" & Me.ClientID & "_TextPesoLordo').value)+'"
                ParamContainer = ParamContainer & "&pesopallet='+ encodeURIComponent($('" & Me.ClientID & "_TextPesoPallet').value)+'"
            End If

            ' For create and copy actions the holder is editable and read from its lookup. On
            ' modify it is fixed to the server-side code. This action list must match the one that
            ' builds the holder row.
            If Request("azione") = "creafatturaproforma" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaddttrasporto" Then
                ' Create and copy actions read the holder from the RicercaIntestatario lookup, so
                ' choosing a different holder is posted with every repost.
                ParamContainer = ParamContainer & "&intestatario='+ encodeURIComponent($('" & Me.ClientID & "_RicercaIntestatario_Hidden').value)+'"
            Else
                ' On modify, and any action not listed above, the holder is the server-side code,
                ' URL-encoded and JavaScript-escaped like the other server values.
                ParamContainer = ParamContainer & "&intestatario=" & JavaScriptStringEncode(UrlEncode(CodiceIntestatario))
            End If
            ' The bank fragments read the two bank lookups in the bank section, whichever chain
            ' supplied their initial values.
            ParamContainer = ParamContainer & "&bancaappoggio='+ encodeURIComponent($('" & Me.ClientID & "_RicercaBancaAppoggio_Hidden').value)+'"
            ParamContainer = ParamContainer & "&bancacliente='+ encodeURIComponent($('" & Me.ClientID & "_RicercaBancaCliente_Hidden').value)+'"
            ParamContainer = ParamContainer & "&originemerce='+ encodeURIComponent($('" & Me.ClientID & "_RicercaOrigineMerce_Hidden').value)+'"
            ' datadecorrenza is built as yyyymmdd from the three SelDataDec parts, in the same way
            ' as datafattura.
            ParamContainer = ParamContainer & "&datadecorrenza=' + PadLeftNumber($('" & Me.ClientID & "_SelDataDec_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataDec_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataDec_Giorno').value, 2) +'"
            GeneraUrl(ParamContainer, True, False, True)
            ' container2 from the request is JavaScript-escaped because it is placed inside single
            ' quotes as the second argument of every AjaxExecute call below.
            Dim ContainerRisposta As String = JavaScriptStringEncode(Request("container2"))

            Dim RigaCollegamentoDDT As TableRow = Nothing
            Dim CellaCollegamentoDDT As TableCell = Nothing
            Dim LabelCollegamentoDDT As Label = Nothing
            Dim TextBoxDDTAzione As TextBox = Nothing
            ' Same action list as the intestatario parameter above. This keeps the
            ' RicercaIntestatario hidden field present whenever the script reads it.
            If Request("azione") = "creafatturaproforma" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaddttrasporto" Then
                'intestatario
                RigaTestata = New TableRow
                ' The header uses a four-column grid of label and value cells sized 15%, 35%, 15%,
                ' 35%. A value spanning three columns fills the rest of its row.
                CellaTestata = New TableCell
                CellaTestata.Width = Unit.Percentage(15)
                CellaTestata.CssClass = "BlueCell"

                ' Every label falls back to its own key when Language has no translation. A
                ' missing entry therefore shows, for example, cliente instead of raising an error.
                If Language.ContainsKey("cliente") Then
                    CellaTestata.Text = Language("cliente")
                Else
                    CellaTestata.Text = "cliente"
                End If
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3
                ' The ID RicercaIntestatario must match the _Hidden element read by the
                ' intestatario fragment. The lookup searches vl_enti_indi.
                RicercaIntestatario = New PopupRicerca.PopupRicerca(Login, "RicercaIntestatario", "vl_enti_indi", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                RicercaIntestatario.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                RicercaIntestatario.WidthWindow = 900
                RicercaIntestatario.Width = Unit.Percentage(90)
                ' The lookup shows the RAGIONE column as the description of the chosen code.
                RicercaIntestatario.DescriptionField = "RAGIONE"
                ' Changing the holder reposts with cambioelemento=true. That resets payment,
                ' banks, delivery and shipping modes, goods appearance and the rate to the new
                ' customer's defaults.
                RicercaIntestatario.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "&cambioelemento=true','" & ContainerRisposta & "','POST','windowtestata');"
                RicercaIntestatario.HighLight = True
                ' A posted holder wins. Otherwise the server code is used, and an empty server
                ' code leaves the lookup without a value.
                If If(Request("intestatario"), "").Trim <> "" Then
                    RicercaIntestatario.Value = If(Request("intestatario"), "").Trim
                Else
                    If If(CodiceIntestatario, "").Trim = "" Then
                    Else
                        RicercaIntestatario.Value = CodiceIntestatario
                    End If
                End If

                ' The holder can only be an entity of type CLIENTE, AGENTE or POTENCLIE. The
                ' filter text is combined with the supplier condition below.
                RicercaIntestatario.Filter = "  (TIPO='CLIENTE' OR TIPO='AGENTE' OR TIPO='POTENCLIE') "
                ' When the source transport document belongs to a supplier, the holder is limited
                ' to customers whose CODFORNCORR is that supplier. A single match is filled in
                ' automatically.
                If If(Request("azione"), "").Trim = "creafatturaproformadaddttrasporto" AndAlso ObjDDTTrasporto.TipoElemento = "FORNITORE" Then

                    ' Utility.ValidateString is applied to the supplier code before it is placed
                    ' inside quotes in the subquery on an_enti_pfin.
                    RicercaIntestatario.Filter += "  AND CODICE IN (SELECT ELEMENTO FROM an_enti_pfin WHERE CODFORNCORR = '" & Utility.ValidateString(ObjDDTTrasporto.CodiceElemento) & "')"
                    ' AutocompleteIfSingleEntry lets the lookup fill the holder when the supplier
                    ' filter leaves exactly one customer.
                    RicercaIntestatario.AutocompleteIfSingleEntry = True
                End If

                CellaTestata.Controls.Add(RicercaIntestatario)
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)
            Else
                'intestatario
                RigaTestata = New TableRow
                ' On modify the holder is shown as plain text, without a lookup.
                ' RicercaIntestatario stays Nothing, and the intestatario parameter carries the
                ' server-side code.
                CellaTestata = New TableCell
                CellaTestata.Width = Unit.Percentage(15)
                CellaTestata.CssClass = "BlueCell"

                If Language.ContainsKey("intestatario") Then
                    CellaTestata.Text = Language("intestatario")
                Else
                    CellaTestata.Text = "intestatario"
                End If
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3

                ' Shows code and company name joined by " - ". With a blank customer record both
                ' parts are empty and only the separator appears.
                CellaTestata.Text = ObjCliente.Codice & " - " & ObjCliente.RagioneSociale

                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)

            End If

            'Numero e data documento
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(15)
            CellaTestata.CssClass = "BlueCell"

            If Language.ContainsKey("numerofattura") Then
                CellaTestata.Text = Language("numerofattura")
            Else
                CellaTestata.Text = "numerofattura"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            ' The cell filled by generaHTMLConfCodice at the start is placed here at 35% width,
            ' next to its label.
            CellaTestataNumeroFattura.Width = Unit.Percentage(35)
            RigaTestata.Cells.Add(CellaTestataNumeroFattura)

            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(15)
            CellaTestata.CssClass = "BlueCell"

            If Language.ContainsKey("datafattura") Then
                CellaTestata.Text = Language("datafattura")
            Else
                CellaTestata.Text = "datafattura"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(35)
            ' The ID SelDataFattura must match the _SelDataFattura_Anno, _Mese and _Giorno
            ' elements that the datafattura fragment reads.
            Dim SelDataFattura As New SelezionaData.SelezionaData(Login, "SelDataFattura", Me.ClientID & "_Container5")
            SelDataFattura.Width = Unit.Percentage(30)
            SelDataFattura.HighLight = True
            ' The selector is preset only when Utility.IsDate accepts DataFattura. Otherwise it is
            ' left empty, and the posted datafattura is built from its blank parts.
            If Utility.IsDate(DataFattura) Then SelDataFattura.Parse(DataFattura)
            ' A year change reposts with cambiodata=true, so the rate is recomputed for the new
            ' date.
            SelDataFattura.OnChangeYear = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "&cambiodata=true','" & ContainerRisposta & "','POST','windowtestata');"
            CellaTestata.Controls.Add(SelDataFattura)

            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            'Causale
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("causale") Then
                CellaTestata.Text = Language("causale")
            Else
                CellaTestata.Text = "causale"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            ' The causale lookup searches an_causaliven, and its ID matches the _Hidden element
            ' read by the causale fragment.
            RicercaCausale = New PopupRicerca.PopupRicerca(Login, "RicercaCausale", "an_causaliven", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            ' The lookup offers causali of every type except P, T and O.
            RicercaCausale.Filter = "TIPOCAUSALE NOT IN('P','T','O')"
            RicercaCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaCausale.Width = Unit.Percentage(90)
            RicercaCausale.HighLight = True
            ' A causale passed in as ObjCausale takes precedence over the source document, so the
            ' action branches apply only when none is passed.
            If If(Request("causale"), "").Trim <> "" Then
                ' The transport-document action has no branch in this chain, so without a posted
                ' or passed causale the lookup starts empty for that action.
                RicercaCausale.Value = Request("causale")
            ElseIf If(ObjCausale.Codice, "").Trim() <> "" Then
                RicercaCausale.Value = ObjCausale.Codice
            ElseIf Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                RicercaCausale.Value = TestataFattura.Causale
            ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                RicercaCausale.Value = ObjAllestimento.Causale
            ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" Then
                RicercaCausale.Value = ObjOrdineVendita.Causale
            ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" Then
                RicercaCausale.Value = ObjOffertaVendita.Causale
            End If
            ' A causale change reposts without a change flag, so all values already in the form
            ' are kept.
            RicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "','" & ContainerRisposta & "','POST','windowtestata');"
            CellaTestata.Controls.Add(RicercaCausale)
            RigaTestata.Cells.Add(CellaTestata)

            'valuta
            Dim ValoreCambio As String = ""
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("valuta") Then
                CellaTestata.Text = Language("valuta")
            Else
                CellaTestata.Text = "valuta"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.ColumnSpan = 3
            RicercaValuta = New PopupRicerca.PopupRicerca(Login, "RicercaValuta", "an_nazioni", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaValuta.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaValuta.Width = Unit.Percentage(40)
            RicercaValuta.CssClass = "left"
            RicercaValuta.HighLight = True
            RicercaValuta.FiltraDitta = False
            ' The currency lookup searches an_nazioni but uses CODICEVALUTA as its code, so the
            ' value posted as valuta is a currency code, not a nation code.
            RicercaValuta.CodeField = "CODICEVALUTA"
            RicercaValuta.DescriptionField = "NOMEVALUTA"
            RicercaValuta.Value = CodiceValuta
            ' cambiovaluta=true makes the next render ignore the posted rate and compute a new one
            ' for the chosen currency and DataFattura.
            RicercaValuta.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "&cambiovaluta=true','" & ContainerRisposta & "','POST','windowtestata');"
            CellaTestata.Controls.Add(RicercaValuta)

            Dim LabelCambioValuta As New Label
            If Language.ContainsKey("cambioproforma") Then
                ' Text starts empty on a new Label, so += builds the caption from the translated
                ' word followed by " 1 <company currency> =".
                LabelCambioValuta.Text += "  " & Language("cambioproforma")
            Else
                LabelCambioValuta.Text += "  cambioproforma"
            End If
            ' The label reads "1 <company currency> =", followed by the rate box.
            LabelCambioValuta.Text += " 1 " & Login.ValutaAzienda & " = "
            CellaTestata.Controls.Add(LabelCambioValuta)
            Dim TextBoxCambio As New TextBox
            TextBoxCambio.ID = "TextCambio"
            TextBoxCambio.CssClass = "InputWhiteRight"
            TextBoxCambio.Width = Unit.Percentage(20)
            ' CheckTextBoxValue(this,'decimal') checks the rate while typing. The server still
            ' parses the posted text with CDec.
            TextBoxCambio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' The rate is shown rounded to 6 decimals, e.g. 1.23456789 is shown as 1.234568, and
            ' formatted with the current culture.
            TextBoxCambio.Text = Round(TassoCambio, 6)
            CellaTestata.Controls.Add(TextBoxCambio)
            ' This rate button has no ID, so no parameter fragment reads it. It acts only through
            ' its onclick handler.
            ButtonCambio = New HtmlInputButton
            ButtonCambio.Attributes.Add("class", "ButtonDollar")
            ButtonCambio.Attributes.Add("style", "float:right;")
            If Language.ContainsKey("calcolacambio") Then
                ButtonCambio.Attributes.Add("title", Language("calcolacambio"))
            Else
                ButtonCambio.Attributes.Add("title", "calcolacambio")
            End If
            ' The rate button reposts with cambiodata=true, so it discards the typed rate and
            ' recomputes it, as the rule above states.
            Dim OnClick As String = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "&cambiodata=true','" & ContainerRisposta & "','POST','windowtestata');"
            ButtonCambio.Attributes.Add("onclick", OnClick)
            CellaTestata.Controls.Add(ButtonCambio)

            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            'Modalità pagamento
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("modalitapagamento") Then
                CellaTestata.Text = Language("modalitapagamento")
            Else
                CellaTestata.Text = "modalitapagamento"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            RicercaModalitaPagamento = New PopupRicerca.PopupRicerca(Login, "RicercaModalitaPagamento", "an_modpag", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaModalitaPagamento.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaModalitaPagamento.Width = Unit.Percentage(90)
            RicercaModalitaPagamento.HighLight = True
            RicercaModalitaPagamento.CodeField = "CODICE"
            RicercaModalitaPagamento.DescriptionField = "DESCRIZIONE"
            ' The payment mode lookup has no change handler. A new mode affects the bank default
            ' only on the next repost that does not carry a bank value.
            RicercaModalitaPagamento.Value = CodicePagamento
            CellaTestata.Controls.Add(RicercaModalitaPagamento)
            RigaTestata.Cells.Add(CellaTestata)

            'scontopagamento
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("scontopagamento") Then
                CellaTestata.Text = Language("scontopagamento")
            Else
                CellaTestata.Text = "scontopagamento"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            ' The ID TextScontoPagamento matches the scontopagamento fragment. Typing is checked
            ' as decimal, like the rate.
            Dim TextScontoPagamento As New TextBox
            TextScontoPagamento.Width = Unit.Pixel(60)
            TextScontoPagamento.ID = "TextScontoPagamento"
            TextScontoPagamento.CssClass = "InputWhiteRight"
            TextScontoPagamento.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' A posted discount is kept untrimmed. Without one, only modify and copy show the
            ' saved discount, e.g. 2.456 shown as 2.46. Every create action starts with an empty
            ' box.
            If If(Request("scontopagamento"), "").Trim <> "" Then
                TextScontoPagamento.Text = Request("scontopagamento")
            Else
                If Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                    ' The payment discount is shown rounded to 2 decimals.
                    TextScontoPagamento.Text = Round(TestataFattura.ScontoPagamento, 2)
                End If
            End If
            CellaTestata.Controls.Add(TextScontoPagamento)
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            'Data scadenza pagamento/ data decorrenza pagamento
            RigaTestata = New TableRow
            Dim LabelDataScadenza As Label = Nothing
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(15)
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("datadecpag") Then
                CellaTestata.Text = Language("datadecpag")
            Else
                CellaTestata.Text = "datadecpag"
            End If
            If Language.ContainsKey("datadecorrenzapagamento") Then
                CellaTestata.ToolTip = Language("datadecorrenzapagamento")
            Else
                CellaTestata.ToolTip = "datadecorrenzapagamento"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(35)
            ' SelDataDec has no change handler. Its value is posted as datadecorrenza with every
            ' repost and only read back here.
            Dim SelDataDec As New SelezionaData.SelezionaData(Login, "SelDataDec", Me.ClientID & "_Container5")
            SelDataDec.Width = Unit.Percentage(30)
            ' A posted payment start date wins over the saved one, which is read from
            ' TestataFattura.DataDecorrenzaPag only when nothing was posted.
            If If(Request("datadecorrenza"), "").Trim <> "" Then
                SelDataDec.Parse(If(Request("datadecorrenza"), "").Trim)
            Else
                ' A date of 0 means none is set, so the selector stays empty.
                If TestataFattura.DataDecorrenzaPag <> 0 Then
                    SelDataDec.Parse(TestataFattura.DataDecorrenzaPag)
                End If
            End If
            CellaTestata.Controls.Add(SelDataDec)

            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            ' An empty cell spanning two columns completes the four-column grid for this row.
            CellaTestata.ColumnSpan = 2
            CellaTestata.Text = ""
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            'Modalità consegna
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("modalitaconsegna") Then
                CellaTestata.Text = Language("modalitaconsegna")
            Else
                ' Unlike the other labels, a missing modalitaconsegna translation leaves the label
                ' empty instead of showing the key.
                CellaTestata.Text = ""
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            RicercaModalitaConsegna = New PopupRicerca.PopupRicerca(Login, "RicercaModalitaConsegna", "an_modcons", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaModalitaConsegna.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaModalitaConsegna.Width = Unit.Percentage(90)
            RicercaModalitaConsegna.HighLight = False
            RicercaModalitaConsegna.CodeField = "CODICE"
            RicercaModalitaConsegna.DescriptionField = "DESCRIZIONE"
            ' On a customer or carrier change, the delivery mode comes from the customer, then the
            ' carrier, and the posted value is ignored.
            If If(Request("cambioelemento"), "").Trim = "true" OrElse If(Request("cambiovettore"), "").Trim = "true" Then
                ' Worked example: after a carrier change, a customer without a delivery mode and a
                ' carrier with delivery mode M give M. A customer with its own mode keeps it,
                ' whatever the carrier has.
                If If(ObjCliente.Codice, "").Trim() <> "" AndAlso If(ObjCliente.AttributiFinanziari.ModalitaConsegna, "").Trim() <> "" Then
                    RicercaModalitaConsegna.Value = If(ObjCliente.AttributiFinanziari.ModalitaConsegna, "").Trim
                ElseIf If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                    RicercaModalitaConsegna.Value = If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim
                End If
            Else
                ' Without a change flag, the delivery mode follows the usual order: posted value,
                ' saved or copied invoice, source document (here including transport documents),
                ' customer, carrier.
                If If(Request("modalitaconsegna"), "").Trim <> "" Then
                    RicercaModalitaConsegna.Value = Request("modalitaconsegna")
                ElseIf Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                    RicercaModalitaConsegna.Value = TestataFattura.ModalitaConsegna
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                    RicercaModalitaConsegna.Value = ObjAllestimento.ModalitaConsegna
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" Then
                    RicercaModalitaConsegna.Value = ObjOrdineVendita.ModalitaConsegna
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" Then
                    RicercaModalitaConsegna.Value = ObjOffertaVendita.ModalitaConsegna
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaddttrasporto" Then
                    RicercaModalitaConsegna.Value = ObjDDTTrasporto.ModalitaConsegna
                ElseIf If(ObjCliente.Codice, "").Trim() <> "" AndAlso If(ObjCliente.AttributiFinanziari.ModalitaConsegna, "").Trim() <> "" Then
                    RicercaModalitaConsegna.Value = If(ObjCliente.AttributiFinanziari.ModalitaConsegna, "").Trim
                ElseIf If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                    RicercaModalitaConsegna.Value = If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim
                End If
            End If
            CellaTestata.Controls.Add(RicercaModalitaConsegna)
            RigaTestata.Cells.Add(CellaTestata)

            'Modalità spedizione
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("modalitaspedizione") Then
                CellaTestata.Text = Language("modalitaspedizione")
            Else
                CellaTestata.Text = "modalitaspedizione"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            ' The shipping lookup searches an_modsped with CODICE as code and DESCRIZIONE as
            ' description, like the delivery lookup over an_modcons.
            RicercaModalitaSpedizione = New PopupRicerca.PopupRicerca(Login, "RicercaModalitaSpedizione", "an_modsped", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaModalitaSpedizione.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaModalitaSpedizione.Width = Unit.Percentage(90)
            RicercaModalitaSpedizione.HighLight = False
            RicercaModalitaSpedizione.CodeField = "CODICE"
            RicercaModalitaSpedizione.DescriptionField = "DESCRIZIONE"
            ' Same rule as delivery: a customer or carrier change resets the shipping mode from
            ' the customer, then the carrier.
            If If(Request("cambioelemento"), "").Trim = "true" OrElse If(Request("cambiovettore"), "").Trim = "true" Then
                If If(ObjCliente.Codice, "").Trim() <> "" AndAlso If(ObjCliente.AttributiFinanziari.ModalitaSpedizione, "").Trim() <> "" Then
                    RicercaModalitaSpedizione.Value = ObjCliente.AttributiFinanziari.ModalitaSpedizione
                ElseIf If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                    RicercaModalitaSpedizione.Value = If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim
                End If
            Else
                If If(Request("modalitaspedizione"), "").Trim <> "" Then
                    RicercaModalitaSpedizione.Value = Request("modalitaspedizione")
                ElseIf Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                    RicercaModalitaSpedizione.Value = TestataFattura.ModalitaSpedizione
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                    RicercaModalitaSpedizione.Value = ObjAllestimento.ModalitaSpedizione
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" Then
                    RicercaModalitaSpedizione.Value = ObjOrdineVendita.ModalitaSpedizione
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" Then
                    RicercaModalitaSpedizione.Value = ObjOffertaVendita.ModalitaSpedizione
                ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaddttrasporto" Then
                    RicercaModalitaSpedizione.Value = ObjDDTTrasporto.ModalitaSpedizione
                ElseIf If(ObjCliente.Codice, "").Trim() <> "" AndAlso If(ObjCliente.AttributiFinanziari.ModalitaSpedizione, "").Trim() <> "" Then
                    RicercaModalitaSpedizione.Value = ObjCliente.AttributiFinanziari.ModalitaSpedizione
                ElseIf If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                    RicercaModalitaSpedizione.Value = If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim
                End If
            End If
            CellaTestata.Controls.Add(RicercaModalitaSpedizione)
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            'vettore
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("vettore") Then
                CellaTestata.Text = Language("vettore")
            Else
                CellaTestata.Text = "vettore"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            ' The carrier lookup searches an_enti restricted to TIPO='VETTORE'. Its ID matches the
            ' _Hidden element read by the vettore fragment.
            RicercaVettore = New PopupRicerca.PopupRicerca(Login, "RicercaVettore", "an_enti", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaVettore.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaVettore.Width = Unit.Percentage(90)
            RicercaVettore.HighLight = False
            RicercaVettore.CodeField = "CODICE"
            RicercaVettore.DescriptionField = "RAGIONE"
            RicercaVettore.Filter = "TIPO='VETTORE'"
            ' CodiceVettore comes from the precedence chain resolved before any row was built, and
            ' was already checked against the registry.
            RicercaVettore.Value = CodiceVettore
            ' A carrier change posts cambiovettore=true, which resets the delivery mode, shipping
            ' mode and goods appearance.
            RicercaVettore.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "&cambiovettore=true','" & ContainerRisposta & "','POST','windowtestata');"
            CellaTestata.Controls.Add(RicercaVettore)
            RigaTestata.Cells.Add(CellaTestata)

            'vettore2
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("vettore") Then
                ' The non-breaking space keeps "2" on the same line as the label.
                CellaTestata.Text = Language("vettore") + ourNONbrSpace + "2"
            Else
                CellaTestata.Text = "vettore 2"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            RicercaVettore2 = New PopupRicerca.PopupRicerca(Login, "RicercaVettore2", "an_enti", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaVettore2.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaVettore2.Width = Unit.Percentage(90)
            RicercaVettore2.HighLight = False
            RicercaVettore2.CodeField = "CODICE"
            RicercaVettore2.DescriptionField = "RAGIONE"
            RicercaVettore2.Filter = "TIPO='VETTORE'"
            ' The second carrier has no default outside modify and copy.
            If If(Request("vettore2"), "").Trim <> "" Then
                RicercaVettore2.Value = Request("vettore2")
            Else
                If Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                    RicercaVettore2.Value = TestataFattura.Vettore2
                End If
            End If
            CellaTestata.Controls.Add(RicercaVettore2)
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)
            ' The finished main-data table becomes the first row of the outer table. The next
            ' section starts with new row, cell and table objects.
            CellaContRef.Controls.Add(TabellaTestata)
            RigaContRef.Cells.Add(CellaContRef)
            TabellaContenitoreRef.Rows.Add(RigaContRef)

            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------
            ' TABELLA DEL CONTENITORE SPED
            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------
            RigaContRef = New TableRow
            ' Second section: billing customer, contacts, and the holder or alternate-customer
            ' shipping address.
            CellaContRef = New TableCell
            CellaContRef.CssClass = "PadCell"

            TabellaTestata = New Table
            TabellaTestata.ID = "TabellaTestata"
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.Width = Unit.Percentage(100)
            TabellaTestata.CellPadding = 1
            TabellaTestata.CellSpacing = 0
            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------

            'Indirizzo Cliente
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(15)
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("clientefatturazione") Then
                CellaTestata.Text = Language("clientefatturazione")
            Else
                CellaTestata.Text = "clientefatturazione"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(35)
            ' Shows the billing customer when one is set, otherwise the holder.
            If If(ObjCliente.ClienteFatturazione, "").Trim <> "" Then
                ' The billing customer's name is read through Utility.GetCodeValue from an_enti by
                ' CODICE. The holder's name comes from the record already loaded.
                CellaTestata.Text = ObjCliente.ClienteFatturazione & " - " & Utility.GetCodeValue(DBData, "an_enti", ObjCliente.ClienteFatturazione, "CODICE", "RAGIONE") & ""
            ElseIf If(ObjCliente.Codice, "").Trim() <> "" Then
                CellaTestata.Text = ObjCliente.Codice & " - " & ObjCliente.RagioneSociale
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(15)
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("contattoriferimento") Then
                CellaTestata.Text = Language("contattoriferimento")
            Else
                CellaTestata.Text = "contattoriferimento"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(35)
            RicercaContattoRifFatturazione = New PopupRicerca.PopupRicerca(Login, "RicercaContattoRifFatturazione", "an_enti_cont", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaContattoRifFatturazione.CodeField = "CODICE"
            RicercaContattoRifFatturazione.DescriptionField = "DESCRIZIONE"
            RicercaContattoRifFatturazione.VisualizzaValue = PopupRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            RicercaContattoRifFatturazione.Width = Unit.Percentage(90)
            ' Contacts are filtered on the billing customer when one is set, otherwise on the
            ' holder.
            If If(ObjCliente.ClienteFatturazione, "").Trim() <> "" Then
                ' The contact lookup searches an_enti_cont filtered on ELEMENTO, the same entity
                ' whose name is shown in the cell to the left.
                RicercaContattoRifFatturazione.Filter = "ELEMENTO='" & ObjCliente.ClienteFatturazione & "'"
            Else
                RicercaContattoRifFatturazione.Filter = "ELEMENTO='" & ObjCliente.Codice & "'"
            End If
            If If(Request("contattoriffatturazione"), "").Trim <> "" Then
                RicercaContattoRifFatturazione.Value = Request("contattoriffatturazione")
            Else
                ' A stored contact of 0 means none, so the field is left empty.
                If TestataFattura.ContattoRifFatturazione > 0 Then
                    ' A posted contact wins. Otherwise the saved integer contact code is shown
                    ' only when it is positive.
                    RicercaContattoRifFatturazione.Value = TestataFattura.ContattoRifFatturazione
                End If
            End If
            CellaTestata.Controls.Add(RicercaContattoRifFatturazione)
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            'vuoto
            RigaTestata = New TableRow
            ' A spacer row spanning all four columns separates billing data from shipping data.
            CellaTestata = New TableCell
            CellaTestata.ColumnSpan = 4
            CellaTestata.Text = "&nbsp;"
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            'spedizione
            Dim CodiceClienteInd As String = ""
            Dim AziendaAlternativa As Boolean = False
            ' Only on the first load of a saved invoice, when neither field has been posted yet:
            ' if the saved shipping address belongs to an entity other than the original holder,
            ' that entity becomes the alternate customer. A missing address record throws.
            If If(Request("clienteindalternativo"), "").Trim = "" AndAlso If(Request("indirizzoalternativo"), "").Trim = "" AndAlso TestataFattura.Chiave > 0 AndAlso If(TestataFattura.IndirizzoAlternativo, "").Trim <> "" Then
                'cerco se l'indirizzo dell'ordine è collegato ad una anagrafica solo se non ho già caricato la pagina
                Dim ObjIndirizzoAlternativo As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoAlternativo)
                ' Not applies to the whole comparison, so any address Codice of 0 or below throws
                ' er_IndirizzoAlternativo.
                If Not ObjIndirizzoAlternativo.Codice > 0 Then Throw New Exception("er_IndirizzoAlternativo")
                ' Worked example: the saved address belongs to entity E2 while
                ' IntestatarioOriginale is C1. CodiceClienteInd becomes E2, and the second address
                ' layout is built. An address of C1 leaves it empty.
                If ObjIndirizzoAlternativo.Elemento <> TestataFattura.IntestatarioOriginale Then CodiceClienteInd = ObjIndirizzoAlternativo.Elemento
            End If
            ' A posted alternate customer always overrides the one derived from the saved address.
            If If(Request("clienteindalternativo"), "").Trim <> "" Then CodiceClienteInd = Request("clienteindalternativo")
            ' ObjAnagraficaAlternativa stays blank without an alternate customer. It is loaded
            ' only to supply its first address as the default in the second layout.
            Dim ObjAnagraficaAlternativa As New FunzioniElementi.AnagraficaElementi
            If If(CodiceClienteInd, "").Trim() <> "" Then
                ' A code that does not resolve throws with the code appended, so a stale posted
                ' alternate customer drops the whole panel.
                ObjAnagraficaAlternativa = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CodiceClienteInd, 3, False, False, False)
                If If(ObjAnagraficaAlternativa.Codice, "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceClienteInd)
            End If

            ' The shipping row gets a label and an explanatory text cell. It is added to the table
            ' before the contact cells below are appended.
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("spedizione") Then
                CellaTestata.Text = Language("spedizione")
            Else
                CellaTestata.Text = "spedizione"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            If Language.ContainsKey("spiegazionespedizione") Then
                CellaTestata.Text = Language("spiegazionespedizione")
            Else
                CellaTestata.Text = "spiegazionespedizione"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            ' The row object already in the table keeps receiving cells, because the table holds a
            ' reference to the same TableRow, so the contact label and lookup appear on this row.
            TabellaTestata.Rows.Add(RigaTestata)

            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("contattoriferimento") Then
                CellaTestata.Text = Language("contattoriferimento")
            Else
                CellaTestata.Text = "contattoriferimento"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            RicercaContattoRifSpedizione = New PopupRicerca.PopupRicerca(Login, "RicercaContattoRifSpedizione", "an_enti_cont", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaContattoRifSpedizione.CodeField = "CODICE"
            RicercaContattoRifSpedizione.DescriptionField = "DESCRIZIONE"
            RicercaContattoRifSpedizione.VisualizzaValue = PopupRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            RicercaContattoRifSpedizione.Width = Unit.Percentage(90)
            ' Shipping contacts follow the shipping entity: the alternate customer when one is
            ' set, otherwise the holder.
            If If(CodiceClienteInd, "").Trim() <> "" Then
                ' Single quotes in the alternate customer code are doubled before the code is
                ' placed inside quotes in the filter.
                RicercaContattoRifSpedizione.Filter = "ELEMENTO='" & Replace(CodiceClienteInd, "'", "''") & "'"
            Else
                RicercaContattoRifSpedizione.Filter = "ELEMENTO='" & ObjCliente.Codice & "'"
            End If
            If If(Request("contattorifspedizione"), "").Trim <> "" Then
                RicercaContattoRifSpedizione.Value = Request("contattorifspedizione")
            Else
                If TestataFattura.ContattoRiFSpedizione > 0 Then
                    RicercaContattoRifSpedizione.Value = TestataFattura.ContattoRiFSpedizione
                End If
            End If
            CellaTestata.Controls.Add(RicercaContattoRifSpedizione)
            RigaTestata.Cells.Add(CellaTestata)

            ' There are two layouts. Without an alternate customer, the address row lists the
            ' holder's addresses and comes before the "altro cliente" row. With one, it lists that
            ' customer's addresses and comes after it. Both layouts use the ID
            ' RicercaIndirizzoAlternativo, so the script reads the same hidden field either way.
            If If(CodiceClienteInd, "").Trim() = "" Then
                ' IndAlternativo is the integer address code. A posted value wins, then the saved
                ' invoice's IndirizzoAlternativo string parsed as an integer, and 0 means none.
                Dim IndAlternativo As Integer = 0
                If If(Request("indirizzoalternativo"), "").Trim <> "" Then
                    ' Integer.Parse throws on non-numeric input, and the panel is then not
                    ' rendered.
                    IndAlternativo = Integer.Parse(Request("indirizzoalternativo"))
                Else
                    If TestataFattura.Chiave > 0 AndAlso If(TestataFattura.IndirizzoAlternativo, "").Trim <> "" Then IndAlternativo = Integer.Parse(TestataFattura.IndirizzoAlternativo)
                End If
                If IndAlternativo > 0 Then
                    ' The address is loaded only to check its owner. An unknown code throws, and
                    ' an address owned by someone else is reset to 0 just below.
                    Dim ObjIndAlternativoOi As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, IndAlternativo)
                    If Not ObjIndAlternativoOi.Codice > 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & IndAlternativo)
                    ' An address that does not belong to the holder is dropped, and the picker
                    ' falls back to the holder's first address.
                    If If(ObjIndAlternativoOi.Elemento, "").Trim() <> If(ObjCliente.Codice, "").Trim() Then IndAlternativo = 0
                End If

                RigaTestata = New TableRow
                CellaTestata = New TableCell
                Dim LabelIndirizzo As New Label
                CellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("indirizzo") Then
                    LabelIndirizzo.Text = Language("indirizzo")
                Else
                    LabelIndirizzo.Text = "indirizzo"
                End If
                LabelIndirizzo.Text += ourNONbrSpace
                CellaTestata.Controls.Add(LabelIndirizzo)
                If If(ObjCliente.Codice, "").Trim() <> "" Then
                    Dim ConfigurazioneIndirizzoInt As New StringCollection
                    Dim NumInd As Integer
                    ConfigurazioneIndirizzoInt.Add("(STATO IS NULL OR STATO='')")
                    ' Counts only active addresses, meaning STATO is empty or NULL. More than one
                    ' active address shows a warning icon with a tooltip.
                    NumInd = Utility.GetCodeValue(DBData, "an_enti_indi", ObjCliente.Codice, "ELEMENTO", "COUNT(INDIRIZZO)", True, ConfigurazioneIndirizzoInt)
                    ' NumInd comes from COUNT(INDIRIZZO) on active addresses of the holder. Worked
                    ' example: two active addresses give 2, which shows the warning. One or none
                    ' show nothing.
                    If NumInd > 1 Then
                        If Language.ContainsKey("at_indirizzi") Then
                            CellaTestata.ToolTip = Language("at_indirizzi")
                        Else
                            CellaTestata.ToolTip = "Attenzione: è presente più di un indirizzo"
                        End If
                        Dim ImgError As New HtmlInputButton
                        ImgError.Attributes.Add("class", "ButtonError")
                        CellaTestata.Controls.Add(ImgError)
                    End If
                End If
                RigaTestata.Cells.Add(CellaTestata)

                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3
                ' This lookup ID is also used in the alternate layout. Only one of the two layouts
                ' is built per render, so one element matches the indirizzoalternativo fragment.
                RicercaIndirizzoAlternativo = New PopupRicerca.PopupRicerca(Login, "RicercaIndirizzoAlternativo", "an_enti_indi", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                RicercaIndirizzoAlternativo.Width = Unit.Percentage(95)
                RicercaIndirizzoAlternativo.CodeField = "CODICE"
                ' The description shows the address name followed by street, number and locality
                ' in parentheses, e.g. Sede (Via Roma 1 Milano).
                RicercaIndirizzoAlternativo.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
                RicercaIndirizzoAlternativo.VisualizzaValue = PopupRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                ' Only the holder's addresses can be picked in this layout.
                RicercaIndirizzoAlternativo.Filter = "ELEMENTO='" & ObjCliente.Codice & "'"
                If IndAlternativo > 0 Then
                    RicercaIndirizzoAlternativo.Value = IndAlternativo
                Else
                    ' Defaults to the first address in ObjCliente.Indirizzi, in the order the
                    ' lookup returned them.
                    If If(ObjCliente.Codice, "").Trim() <> "" AndAlso ObjCliente.Indirizzi.Count > 0 Then RicercaIndirizzoAlternativo.Value = ObjCliente.Indirizzi(0).Codice
                End If
                CellaTestata.Controls.Add(RicercaIndirizzoAlternativo)
                RigaTestata.Cells.Add(CellaTestata)

                TabellaTestata.Rows.Add(RigaTestata)
            End If

            ' The alternate-customer row is always built. In the holder layout it comes after the
            ' address row, in the alternate layout before it.
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("altrocliente") Then
                CellaTestata.Text = Language("altrocliente")
            Else
                CellaTestata.Text = "altrocliente"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.ColumnSpan = 3
            ' The alternate-customer lookup searches an_enti with no type filter, unlike the
            ' holder and carrier lookups.
            RicercaClienteIndAlternativo = New PopupRicerca.PopupRicerca(Login, "RicercaClienteIndAlternativo", "an_enti", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaClienteIndAlternativo.Width = Unit.Percentage(95)
            RicercaClienteIndAlternativo.CodeField = "CODICE"
            RicercaClienteIndAlternativo.DescriptionField = "RAGIONE"
            ' The lookup is preset only when an alternate customer was posted or derived from the
            ' saved shipping address.
            If If(CodiceClienteInd, "").Trim() <> "" Then RicercaClienteIndAlternativo.Value = CodiceClienteInd
            ' Changing the alternate customer reposts with the current values, so the address
            ' picker is rebuilt for the new customer.
            RicercaClienteIndAlternativo.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "','" & ContainerRisposta & "','POST','windowtestata');"
            CellaTestata.Controls.Add(RicercaClienteIndAlternativo)
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            ' Alternate layout: the same parsing and ownership check as the holder layout, but
            ' against CodiceClienteInd.
            If If(CodiceClienteInd, "").Trim() <> "" Then
                Dim IndAlternativo As Integer = 0
                If If(Request("indirizzoalternativo"), "").Trim <> "" Then
                    IndAlternativo = Integer.Parse(Request("indirizzoalternativo"))
                Else
                    If TestataFattura.Chiave > 0 AndAlso If(TestataFattura.IndirizzoAlternativo, "").Trim <> "" Then IndAlternativo = Integer.Parse(TestataFattura.IndirizzoAlternativo)
                End If
                If IndAlternativo > 0 Then
                    Dim ObjIndAlternativoOi As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, IndAlternativo)
                    If Not ObjIndAlternativoOi.Codice > 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & IndAlternativo)
                    ' An address that does not belong to the alternate customer is dropped, and
                    ' that customer's first address is used instead.
                    If If(ObjIndAlternativoOi.Elemento, "").Trim <> If(CodiceClienteInd, "").Trim() Then IndAlternativo = 0
                End If

                Dim ConfigurazioneIndirizzoInt As New StringCollection
                ConfigurazioneIndirizzoInt.Add("(STATO IS NULL OR STATO='')")
                ' The active-address count for the alternate customer drives the same warning icon
                ' as in the holder layout.
                Dim NumInd As Integer = Utility.GetCodeValue(DBData, "an_enti_indi", CodiceClienteInd, "ELEMENTO", "COUNT(INDIRIZZO)", True, ConfigurazioneIndirizzoInt)
                RigaTestata = New TableRow
                CellaTestata = New TableCell
                Dim LabelIndirizzo As New Label
                CellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("indirizzo") Then
                    LabelIndirizzo.Text = Language("indirizzo")
                Else
                    LabelIndirizzo.Text = "indirizzo"
                End If
                LabelIndirizzo.Text += ourNONbrSpace
                CellaTestata.Controls.Add(LabelIndirizzo)
                If NumInd > 1 Then
                    If Language.ContainsKey("at_indirizzi") Then
                        CellaTestata.ToolTip = Language("at_indirizzi")
                    Else
                        CellaTestata.ToolTip = "Attenzione: è presente più di un indirizzo"
                    End If
                    Dim ImgError As New HtmlInputButton
                    ImgError.Attributes.Add("class", "ButtonError")
                    CellaTestata.Controls.Add(ImgError)
                End If
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3
                RicercaIndirizzoAlternativo = New PopupRicerca.PopupRicerca(Login, "RicercaIndirizzoAlternativo", "an_enti_indi", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                RicercaIndirizzoAlternativo.Width = Unit.Percentage(95)
                RicercaIndirizzoAlternativo.CodeField = "CODICE"
                RicercaIndirizzoAlternativo.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
                RicercaIndirizzoAlternativo.VisualizzaValue = PopupRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                ' Only the alternate customer's addresses can be picked, with its code
                ' quote-doubled inside the filter.
                RicercaIndirizzoAlternativo.Filter = "ELEMENTO='" & Replace(CodiceClienteInd, "'", "''") & "'"
                If IndAlternativo > 0 Then
                    RicercaIndirizzoAlternativo.Value = IndAlternativo
                Else
                    ' Without a valid posted or saved address, the default is the first address in
                    ' the alternate customer's list, if it has any.
                    If ObjAnagraficaAlternativa.Indirizzi.Count > 0 Then RicercaIndirizzoAlternativo.Value = ObjAnagraficaAlternativa.Indirizzi(0).Codice
                End If
                CellaTestata.Controls.Add(RicercaIndirizzoAlternativo)
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)
            End If
            ' The finished shipping table becomes the second row of the outer table.
            CellaContRef.Controls.Add(TabellaTestata)
            RigaContRef.Cells.Add(CellaContRef)
            TabellaContenitoreRef.Rows.Add(RigaContRef)

            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------
            ' TABELLA DEL CONTENITORE BANCA
            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------
            RigaContRef = New TableRow
            ' Third section: company bank, goods origin, customer bank, goods appearance, delivery
            ' times, and packaging and weights on modify.
            CellaContRef = New TableCell
            CellaContRef.CssClass = "PadCell"

            TabellaTestata = New Table
            TabellaTestata.ID = "TabellaTestata"
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.Width = Unit.Percentage(100)
            TabellaTestata.CellPadding = 1
            TabellaTestata.CellSpacing = 0
            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------

            'banca appoggio
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            CellaTestata.Width = Unit.Percentage(15)
            If Language.ContainsKey("bancaappoggio") Then
                CellaTestata.Text = Language("bancaappoggio")
            Else
                CellaTestata.Text = "bancaappoggio"
            End If
            RigaTestata.Cells.Add(CellaTestata)

            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(35)
            ' The company bank is read through Login.DBString instead of the company database.
            ' Because FiltraDitta is off, the explicit CODICEAZIENDA filter is what limits it to
            ' the current company.
            RicercaBancaAppoggio = New PopupRicerca.PopupRicerca(Login, "RicercaBancaAppoggio", "an_aziende_bank", Me.ClientID + "_Container4", Login.DBString, Application, Me.ClientID & "_Container5")
            ' The company bank lookup searches an_aziende_bank with CODICEBANCA as code, filtered
            ' on CODICEAZIENDA equal to Login.Azienda.
            RicercaBancaAppoggio.FiltraDitta = False
            RicercaBancaAppoggio.Filter = "CODICEAZIENDA='" & Login.Azienda & "'"
            RicercaBancaAppoggio.CodeField = "CODICEBANCA"
            RicercaBancaAppoggio.DescriptionField = "DESCRIZIONE"
            RicercaBancaAppoggio.Width = Unit.Percentage(90)
            ' BancaAppoggio comes from the posted value, saved invoice, payment mode or billing
            ' customer, as resolved before any row was built.
            RicercaBancaAppoggio.Value = BancaAppoggio
            CellaTestata.Controls.Add(RicercaBancaAppoggio)
            RigaTestata.Cells.Add(CellaTestata)

            'origine merce
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(15)
            CellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("originemerce") Then
                CellaTestata.Text = Language("originemerce")
            Else
                CellaTestata.Text = "originemerce"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(35)
            RicercaOrigineMerce = New PopupRicerca.PopupRicerca(Login, "RicercaOrigineMerce", "an_nazioni", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            ' Origin uses the ISO3166 column of an_nazioni as its code, so originemerce is posted
            ' as that code.
            RicercaOrigineMerce.CodeField = "ISO3166"
            RicercaOrigineMerce.DescriptionField = "DESCRIZIONE"
            RicercaOrigineMerce.FiltraDitta = False
            ' Only nations that have an ISO 3166 code can be picked as origin.
            RicercaOrigineMerce.Filter = "ISO3166<>''"
            RicercaOrigineMerce.Width = Unit.Percentage(90)
            ' Origin has no customer or source-document default. It comes only from the posted
            ' value or a saved invoice with Chiave > 0.
            If If(Request("originemerce"), "").Trim <> "" Then
                RicercaOrigineMerce.Value = Request("originemerce")
            ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.OrigineMerce, "").Trim <> "" Then
                RicercaOrigineMerce.Value = TestataFattura.OrigineMerce
            End If
            CellaTestata.Controls.Add(RicercaOrigineMerce)
            RigaTestata.Cells.Add(CellaTestata)

            TabellaTestata.Rows.Add(RigaTestata)
            ' A new row is started for the customer bank, which sits alone with a two-column
            ' filler.
            RigaTestata = New TableRow

            'banca cliente
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            CellaTestata.Width = Unit.Percentage(15)
            If Language.ContainsKey("bancacliente") Then
                CellaTestata.Text = Language("bancacliente")
            Else
                CellaTestata.Text = "bancacliente"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.Width = Unit.Percentage(35)
            RicercaBancaCliente = New PopupRicerca.PopupRicerca(Login, "RicercaBancaCliente", "an_banche", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            ' The customer bank lookup does not autocomplete while typing.
            RicercaBancaCliente.AutoComplete = False
            RicercaBancaCliente.Width = Unit.Percentage(90)
            RicercaBancaCliente.VisualizzaValue = PopupRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            ' BancaCliente comes from the posted value, saved invoice or billing customer, as
            ' resolved earlier.
            RicercaBancaCliente.Value = BancaCliente
            CellaTestata.Controls.Add(RicercaBancaCliente)
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            CellaTestata.ColumnSpan = 2
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            ' Must use the same parameter test as the aspetto fragments in ParamContainer, so the
            ' fields the script reads exist.
            If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb("ASPETTOESTERIOREBENITABELLATO")) Then
                'aspetto esteriore dei beni
                RigaTestata = New TableRow
                CellaTestata = New TableCell
                CellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("aspettoesterioredeibeni") Then
                    CellaTestata.Text = Language("aspettoesterioredeibeni")
                Else
                    CellaTestata.Text = "aspettoesterioredeibeni"
                End If
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3
                RicercaAspetto1 = New PopupRicerca.PopupRicerca(Login, "RicercaAspetto1", "an_aspbeni", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                RicercaAspetto1.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                RicercaAspetto1.Width = Unit.Percentage(95)
                RicercaAspetto1.CodeField = "CODICE"
                RicercaAspetto1.DescriptionField = "DESCRIZIONE"
                ' A customer or carrier change resets the first appearance from the customer, then
                ' the carrier, and ignores the posted value.
                If If(Request("cambioelemento"), "").Trim = "true" OrElse If(Request("cambiovettore"), "").Trim = "true" Then
                    If If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        RicercaAspetto1.Value = If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        RicercaAspetto1.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                    End If
                Else
                    ' In lookup mode an empty posted value falls back to the saved invoice,
                    ' customer and carrier. A lookup the user cleared is therefore refilled on the
                    ' next repost.
                    If If(Request("aspettoesterioredeibeni1"), "").Trim <> "" Then
                        RicercaAspetto1.Value = Request("aspettoesterioredeibeni1")
                    ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.AspettoEsterioreDeiBeni1, "").Trim <> "" Then
                        RicercaAspetto1.Value = TestataFattura.AspettoEsterioreDeiBeni1
                    ElseIf If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        RicercaAspetto1.Value = If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        RicercaAspetto1.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                    End If
                End If
                CellaTestata.Controls.Add(RicercaAspetto1)
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)

                ' The second appearance row has an empty label cell, so its lookup sits directly
                ' under the first one.
                RigaTestata = New TableRow
                CellaTestata = New TableCell
                CellaTestata.Text = ""
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3
                RicercaAspetto2 = New PopupRicerca.PopupRicerca(Login, "RicercaAspetto2", "an_aspbeni", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                RicercaAspetto2.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                RicercaAspetto2.Width = Unit.Percentage(95)
                RicercaAspetto2.CodeField = "CODICE"
                RicercaAspetto2.DescriptionField = "DESCRIZIONE"
                ' The second appearance follows the same reset and fallback rules as the first,
                ' using AspettoBeni2 and AspettoEsterioreDeiBeni2.
                If If(Request("cambioelemento"), "").Trim = "true" OrElse If(Request("cambiovettore"), "").Trim = "true" Then
                    If If(ObjCliente.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                        RicercaAspetto2.Value = If(ObjCliente.AttributiFinanziari.AspettoBeni2, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                        RicercaAspetto2.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim
                    End If
                Else
                    If If(Request("aspettoesterioredeibeni2"), "").Trim <> "" Then
                        RicercaAspetto2.Value = Request("aspettoesterioredeibeni2")
                    ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.AspettoEsterioreDeiBeni2, "").Trim <> "" Then
                        RicercaAspetto2.Value = TestataFattura.AspettoEsterioreDeiBeni2
                    ElseIf If(ObjCliente.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                        RicercaAspetto2.Value = If(ObjCliente.AttributiFinanziari.AspettoBeni2, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                        RicercaAspetto2.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim
                    End If
                End If
                CellaTestata.Controls.Add(RicercaAspetto2)
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)
            Else
                RigaTestata = New TableRow
                CellaTestata = New TableCell
                CellaTestata.Width = Unit.Percentage(15)
                CellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("aspettoesterioredeibeni") Then
                    CellaTestata.Text = Language("aspettoesterioredeibeni")
                Else
                    CellaTestata.Text = "aspettoesterioredeibeni"
                End If
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3
                ' The free-text box has the ID TextAspettoEsterioreBeni1 read by the first
                ' appearance fragment. Input is limited to 255 characters.
                Dim TextAspettoEsterioreBeni1 As New TextBox
                TextAspettoEsterioreBeni1.ID = "TextAspettoEsterioreBeni1"
                TextAspettoEsterioreBeni1.CssClass = "InputWhite"
                TextAspettoEsterioreBeni1.Width = Unit.Percentage(95)
                TextAspettoEsterioreBeni1.MaxLength = 255
                ' As in lookup mode, a customer or carrier change refills the text from the
                ' customer, then the carrier.
                If If(Request("cambioelemento"), "").Trim = "true" OrElse If(Request("cambiovettore"), "").Trim = "true" Then
                    If If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        TextAspettoEsterioreBeni1.Text = If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        TextAspettoEsterioreBeni1.Text = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                    End If
                Else
                    ' This tests IsNot Nothing instead of non-empty, so a field the user cleared
                    ' and posted stays empty instead of refilling from defaults.
                    If Request("aspettoesterioredeibeni1") IsNot Nothing Then
                        TextAspettoEsterioreBeni1.Text = Request("aspettoesterioredeibeni1")
                    ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.AspettoEsterioreDeiBeni1, "").Trim <> "" Then
                        TextAspettoEsterioreBeni1.Text = TestataFattura.AspettoEsterioreDeiBeni1
                    ElseIf If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        TextAspettoEsterioreBeni1.Text = If(ObjCliente.AttributiFinanziari.AspettoBeni1, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                        TextAspettoEsterioreBeni1.Text = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                    End If
                End If
                CellaTestata.Controls.Add(TextAspettoEsterioreBeni1)
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)
            End If

            'tempi consegna
            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.CssClass = "BlueCell"
            CellaTestata.Width = Unit.Percentage(15)
            If Language.ContainsKey("tempiconsegna") Then
                CellaTestata.Text = Language("tempiconsegna")
            Else
                CellaTestata.Text = "tempiconsegna"
            End If
            RigaTestata.Cells.Add(CellaTestata)
            CellaTestata = New TableCell
            ' The ID TextTempiConsegna matches the tempiconsegna fragment. Delivery times have no
            ' customer or carrier default.
            Dim TextTempiConsegna As New TextBox
            TextTempiConsegna.ID = "TextTempiConsegna"
            TextTempiConsegna.Width = Unit.Percentage(90)
            TextTempiConsegna.CssClass = "InputWhite"
            ' As above, a posted empty value is kept and does not fall back to the saved invoice.
            If Request("tempiconsegna") IsNot Nothing Then
                TextTempiConsegna.Text = Request("tempiconsegna")
            Else
                ' Only a saved invoice with Chiave > 0 and non-blank TempiConsegna fills the box
                ' when nothing was posted.
                If TestataFattura.Chiave > 0 AndAlso If(TestataFattura.TempiConsegna, "").Trim <> "" Then
                    TextTempiConsegna.Text = TestataFattura.TempiConsegna
                End If
            End If
            CellaTestata.Controls.Add(TextTempiConsegna)
            RigaTestata.Cells.Add(CellaTestata)
            ' An empty two-column cell completes the delivery-times row.
            CellaTestata = New TableCell
            CellaTestata.ColumnSpan = 2
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            ' Packages and weights can be edited only when modifying. The other actions send none
            ' of these fields.
            If Request("azione") = "modificatestataproforma" Then

                'imballaggio
                RigaTestata = New TableRow
                ' The packaging row holds package and pallet counts in one 35% cell and all three
                ' weights in a cell spanning the last two columns.
                CellaTestata = New TableCell
                CellaTestata.Width = Unit.Percentage(15)
                CellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("imballaggio") Then
                    CellaTestata.Text = Language("imballaggio")
                Else
                    CellaTestata.Text = "imballaggio"
                End If
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.Width = Unit.Percentage(35)
                ' LabelCambioValuta and TextBoxCambio are reused for new controls. The controls
                ' added earlier are already in the tree, so reassigning these variables does not
                ' affect them.
                LabelCambioValuta = New Label
                LabelCambioValuta.Text += " "
                If Language.ContainsKey("colli") Then
                    LabelCambioValuta.Text += Language("colli")
                Else
                    LabelCambioValuta.Text += "colli"
                End If
                LabelCambioValuta.Text += " "
                CellaTestata.Controls.Add(LabelCambioValuta)
                Dim TextBoxColli As New TextBox
                TextBoxColli.ID = "TextColli"
                TextBoxColli.Width = Unit.Pixel(60)
                ' Counts are checked as 'number' while typing, weights as 'decimal'.
                TextBoxColli.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                TextBoxColli.CssClass = "InputWhiteRight"
                ' The posted count is compared without trimming, so a posted value made only of
                ' spaces is kept as typed.
                If If(Request("colli"), "") <> "" Then
                    TextBoxColli.Text = Request("colli")
                Else
                    ' 0 packages or pallets leaves the field empty instead of showing 0.
                    If TestataFattura.Chiave > 0 AndAlso TestataFattura.Colli > 0 Then
                        ' Round(..., 0) shows the count without decimals, e.g. 3 rather than 3.00.
                        TextBoxColli.Text = Round(TestataFattura.Colli, 0)
                    End If
                End If
                CellaTestata.Controls.Add(TextBoxColli)
                LabelCambioValuta = New Label
                LabelCambioValuta.Text += " "
                If Language.ContainsKey("pallet") Then
                    LabelCambioValuta.Text += Language("pallet")
                Else
                    LabelCambioValuta.Text += "pallet"
                End If
                LabelCambioValuta.Text += " "
                CellaTestata.Controls.Add(LabelCambioValuta)
                Dim TextBoxPallet As New TextBox
                TextBoxPallet.ID = "TextPallet"
                TextBoxPallet.Width = Unit.Pixel(60)
                TextBoxPallet.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                TextBoxPallet.CssClass = "InputWhiteRight"
                ' Pallets follow the same rule as packages: posted value, then saved value when
                ' positive.
                If If(Request("pallet"), "") <> "" Then
                    TextBoxPallet.Text = Request("pallet")
                Else
                    If TestataFattura.Chiave > 0 AndAlso TestataFattura.Pallet > 0 Then
                        TextBoxPallet.Text = Round(TestataFattura.Pallet, 0)
                    End If
                End If
                CellaTestata.Controls.Add(TextBoxPallet)
                RigaTestata.Cells.Add(CellaTestata)
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 2
                LabelCambioValuta = New Label
                LabelCambioValuta.CssClass = "BlueCell"
                If Language.ContainsKey("peso") Then
                    LabelCambioValuta.Text += Language("peso")
                Else
                    LabelCambioValuta.Text += "peso"
                End If
                LabelCambioValuta.Text += " "
                CellaTestata.Controls.Add(LabelCambioValuta)
                LabelCambioValuta = New Label
                LabelCambioValuta.Text += " "
                If Language.ContainsKey("netto") Then
                    LabelCambioValuta.Text += Language("netto")
                Else
                    LabelCambioValuta.Text += "netto"
                End If
                LabelCambioValuta.Text += " "
                CellaTestata.Controls.Add(LabelCambioValuta)
                ' TextBoxCambio is reassigned for each weight box. Each new box gets its own ID,
                ' read by the pesonetto, pesolordo and pesopallet fragments.
                TextBoxCambio = New TextBox
                TextBoxCambio.ID = "TextPesoNetto"
                TextBoxCambio.CssClass = "InputWhiteRight"
                TextBoxCambio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextBoxCambio.Width = Unit.Pixel(60)
                ' Net weight precedence: posted non-blank value, then the saved weight when
                ' positive, rounded to two decimals, e.g. 12.3456 shown as 12.35.
                If If(Request("pesonetto"), "").Trim <> "" Then
                    TextBoxCambio.Text = Request("pesonetto")
                Else
                    If TestataFattura.Chiave > 0 AndAlso TestataFattura.PesoNetto > 0 Then
                        TextBoxCambio.Text = Round(TestataFattura.PesoNetto, 2)
                    Else
                        If If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                            If ObjAllestimento.PesoNetto > 0 Then
                                TextBoxCambio.Text = Round(ObjAllestimento.PesoNetto, 2)
                            End If
                        End If
                    End If
                End If
                CellaTestata.Controls.Add(TextBoxCambio)
                LabelCambioValuta = New Label
                LabelCambioValuta.Text += " "
                If Language.ContainsKey("lordo") Then
                    LabelCambioValuta.Text += Language("lordo")
                Else
                    LabelCambioValuta.Text += "lordo"
                End If
                LabelCambioValuta.Text += " "
                CellaTestata.Controls.Add(LabelCambioValuta)
                TextBoxCambio = New TextBox
                TextBoxCambio.ID = "TextPesoLordo"
                TextBoxCambio.CssClass = "InputWhiteRight"
                TextBoxCambio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextBoxCambio.Width = Unit.Pixel(60)
                ' Gross weight follows the same precedence and rounding as net weight.
                If If(Request("pesolordo"), "").Trim <> "" Then
                    TextBoxCambio.Text = Request("pesolordo")
                Else
                    If TestataFattura.Chiave > 0 AndAlso TestataFattura.PesoLordo > 0 Then
                        TextBoxCambio.Text = Round(TestataFattura.PesoLordo, 2)
                    Else
                        If If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                            If ObjAllestimento.PesoLordo > 0 Then
                                TextBoxCambio.Text = Round(ObjAllestimento.PesoLordo, 2)
                            End If
                        End If
                    End If
                End If
                CellaTestata.Controls.Add(TextBoxCambio)
                LabelCambioValuta = New Label
                LabelCambioValuta.Text += " "
                If Language.ContainsKey("pallet") Then
                    LabelCambioValuta.Text += Language("pallet")
                Else
                    LabelCambioValuta.Text += "pallet"
                End If
                LabelCambioValuta.Text += " "
                CellaTestata.Controls.Add(LabelCambioValuta)
                TextBoxCambio = New TextBox
                TextBoxCambio.ID = "TextPesoPallet"
                TextBoxCambio.CssClass = "InputWhiteRight"
                TextBoxCambio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextBoxCambio.Width = Unit.Pixel(60)
                ' Pallet weight follows the same precedence and rounding as the other weights.
                If If(Request("pesopallet"), "").Trim <> "" Then
                    TextBoxCambio.Text = Request("pesopallet")
                Else
                    If TestataFattura.Chiave > 0 AndAlso TestataFattura.PesoPallet > 0 Then
                        TextBoxCambio.Text = Round(TestataFattura.PesoPallet, 2)
                    ElseIf If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" Then
                        If ObjAllestimento.PesoPallet > 0 Then
                            TextBoxCambio.Text = Round(ObjAllestimento.PesoPallet, 2)
                        End If
                    End If
                End If
                CellaTestata.Controls.Add(TextBoxCambio)
                LabelCambioValuta = New Label
                ' All three weights are in kilograms.
                LabelCambioValuta.Text = " KG "
                CellaTestata.Controls.Add(LabelCambioValuta)
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)

            End If

            CellaContRef.Controls.Add(TabellaTestata)
            RigaContRef.Cells.Add(CellaContRef)
            TabellaContenitoreRef.Rows.Add(RigaContRef)

            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------
            ' TABELLA DEL CONTENITORE ALTRO
            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------
            RigaContRef = New TableRow
            ' Fourth section: VAT exemption on modify and copy, the note-transfer check box for
            ' some create actions, and the confirm button.
            CellaContRef = New TableCell
            CellaContRef.CssClass = "PadCell"

            TabellaTestata = New Table
            TabellaTestata.ID = "TabellaTestata"
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.Width = Unit.Percentage(100)
            TabellaTestata.CellPadding = 1
            '--------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------

            If Request("azione") = "modificatestataproforma" OrElse If(Request("azione"), "").Trim = "copiafatturaproforma" Then
                'esenzioni IVA
                RigaTestata = New TableRow
                CellaTestata = New TableCell
                CellaTestata.Width = Unit.Percentage(15)
                CellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("esenzioneiva") Then
                    CellaTestata.Text = Language("esenzioneiva")
                Else
                    CellaTestata.Text = "esenzioneiva"
                End If
                RigaTestata.Cells.Add(CellaTestata)
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 3
                ' This condition is the complement of the one used for the esenzioneiva parameter.
                ' Keep the two in step.
                If EsenzioniDisponibili.Count = 0 AndAlso TestataFattura.EsenzioneIVA <= 0 Then
                    CellaTestata.Text = Language("nessunaesezionedisponibile")
                Else
                    ' The drop-down ID DropEsenzioneIva matches the element read by the
                    ' esenzioneiva fragment.
                    Dim DropEsenzioneIva As New DropDownList()
                    DropEsenzioneIva.ID = "DropEsenzioneIva"
                    Dim ListItem As ListItem = Nothing
                    Dim EsenzioneSelezionataPresente As Boolean = False
                    ' The flag is true when the saved exemption still has to be added to the list.
                    ' It starts true when the invoice has an exemption and is cleared if that
                    ' exemption is among the available ones.
                    If TestataFattura.EsenzioneIVA > 0 Then EsenzioneSelezionataPresente = True
                    For Each Esenzione As FunzioniElementi.DichiarazioneEsenzione In EsenzioniDisponibili
                        ' Worked example: saved exemption 7 and available [5, 7] clear the flag
                        ' and list 5 and 7. Available [5] keeps the flag, so 7 is loaded and
                        ' appended after 5. The "no exemption" item comes last.
                        If Esenzione.Codice = TestataFattura.EsenzioneIVA Then EsenzioneSelezionataPresente = False
                        Dim NomeEsenzione As String = GeneraTestoEsenzioneIVA(Esenzione)
                        ListItem = New ListItem(NomeEsenzione, Esenzione.Codice)
                        DropEsenzioneIva.Items.Add(ListItem)
                    Next
                    If EsenzioneSelezionataPresente Then
                        ' Adds the saved exemption even when it is no longer available, so editing
                        ' does not silently change it. A missing record throws.
                        Dim Esenzione As FunzioniElementi.DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
                        ' Not applies to the comparison, so a saved exemption that cannot be
                        ' loaded throws with its code appended.
                        If Not Esenzione.Codice > 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & TestataFattura.EsenzioneIVA)
                        Dim NomeEsenzione As String = GeneraTestoEsenzioneIVA(Esenzione)
                        ListItem = New ListItem(NomeEsenzione, Esenzione.Codice)
                        DropEsenzioneIva.Items.Add(ListItem)
                    End If
                    ' The "no exemption" caption defaults to the literal text unless Language
                    ' supplies nessunaesenzione.
                    Dim StringaChiaveNoEsenzione As String = "nessuna esenzione"
                    If Language.ContainsKey("nessunaesenzione") Then StringaChiaveNoEsenzione = Language("nessunaesenzione")
                    ' -1 is the value meaning "no exemption".
                    ListItem = New ListItem(StringaChiaveNoEsenzione, -1)
                    DropEsenzioneIva.Items.Add(ListItem)
                    ' A posted value must match one of the items above. DropDownList throws on a
                    ' value it does not contain, and the panel is then lost.
                    If If(Request("esenzioneiva"), "").Trim <> "" Then
                        ' A posted selection wins. It is assigned as text, so it must equal one of
                        ' the item values above, including "-1".
                        DropEsenzioneIva.SelectedValue = Request("esenzioneiva")
                    ElseIf Request("azione") = "modificatestataproforma" Then
                        If TestataFattura.EsenzioneIVA > 0 Then
                            DropEsenzioneIva.SelectedValue = TestataFattura.EsenzioneIVA
                        Else
                            DropEsenzioneIva.SelectedValue = -1
                        End If
                    End If
                    CellaTestata.Controls.Add(DropEsenzioneIva)
                End If
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)
            End If

            ' trasfnote is appended only after all earlier handlers have copied ParamContainer, so
            ' only the confirm button below sends it. It exists only when the header comes from a
            ' fitting, sales order or sales offer.
            If If(Request("azione"), "").Trim = "creafatturaproformadaallestimento" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaordinevendita" OrElse If(Request("azione"), "").Trim = "creafatturaproformadaoffertavendita" Then
                ' The note-transfer row spans all four columns and holds a label followed by the
                ' check box.
                RigaTestata = New TableRow
                CellaTestata = New TableCell
                CellaTestata.ColumnSpan = 4
                CellaTestata.CssClass = "BlueCell"
                LabelCollegamentoDDT = New Label
                LabelCollegamentoDDT.Text += " "
                If Language.ContainsKey("trasferiscinoteaproforma") Then
                    LabelCollegamentoDDT.Text += Language("trasferiscinoteaproforma")
                Else
                    LabelCollegamentoDDT.Text += "trasferiscinoteaproforma"
                End If
                LabelCollegamentoDDT.Text += " "
                CellaTestata.Controls.Add(LabelCollegamentoDDT)
                Dim CheckTrasfNote As New HtmlInputCheckBox()
                CheckTrasfNote.ID = "CheckTrasfNote"
                ' The check box starts checked, so notes are transferred unless the user clears
                ' it.
                CheckTrasfNote.Checked = True
                CellaTestata.Controls.Add(CheckTrasfNote)
                RigaTestata.Cells.Add(CellaTestata)
                TabellaTestata.Rows.Add(RigaTestata)
                ' encodeURIComponent of a boolean sends the text true or false.
                ParamContainer = ParamContainer & "&trasfnote='+encodeURIComponent($('" & Me.ClientID & "_CheckTrasfNote').checked)+'"
            End If

            RigaTestata = New TableRow
            CellaTestata = New TableCell
            CellaTestata.ColumnSpan = 4
            CellaTestata.HorizontalAlign = HorizontalAlign.Right
            ' The confirm button, with ID ButtonConferma, reuses the ButtonCambio variable. The
            ' rate button built earlier is already in the control tree and is not affected.
            ButtonCambio = New HtmlInputButton
            ButtonCambio.ID = "ButtonConferma"
            ButtonCambio.Attributes.Add("class", "ButtonBlue")
            ' confermato=true is what marks this post as the final confirmation rather than a
            ' refresh.
            ButtonCambio.Attributes.Add("onclick", "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" & ParamContainer & "&confermato=true','" & ContainerRisposta & "','POST','windowtestata');")
            ' The button caption is the translated conferma, or the key itself when no translation
            ' exists.
            If Language.ContainsKey("conferma") Then
                ButtonCambio.Value = Language("conferma")
            Else
                ButtonCambio.Value = "conferma"
            End If
            CellaTestata.Controls.Add(ButtonCambio)
            RigaTestata.Cells.Add(CellaTestata)
            TabellaTestata.Rows.Add(RigaTestata)

            ' The last section table becomes the fourth row of the outer table, which is complete
            ' here and only waits to be added to Window.
            CellaContRef.Controls.Add(TabellaTestata)
            RigaContRef.Cells.Add(CellaContRef)
            TabellaContenitoreRef.Rows.Add(RigaContRef)

            ' The panel is attached only after everything above has succeeded. Any exception
            ' leaves Window without it.
            Window.Controls.Add(TabellaContenitoreRef)

        Catch ex As Exception
            ' Errors are logged with the current user and not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
