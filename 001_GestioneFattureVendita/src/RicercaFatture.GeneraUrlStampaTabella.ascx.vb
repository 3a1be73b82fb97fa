' Builds the query-string tail for an invoice-search request and renders the results table with
' its keyboard shortcuts. GeneraUrl appends server-side values (containers, mode, paging, sort
' order, section) percent-encoded through CodificaValoreUrl. It also splices in JavaScript
' expressions that read filter inputs, whose element ids are prefixed with ClientID, when the
' script runs in the browser. Configuration flags and authorized document types decide which
' filters are sent. StampaTabella adds its controls in a fixed order: refresh script, toolbar,
' header, table, then keyboard manager.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ControlliGrafici
Imports TelnoVan.Extensions
Imports PopUpRicerca.PopupRicerca
Imports SelezionaData.SelezionaData

Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"
#End Region

#Region "Metodi"
#Region "metodi - generali"
    ''' <summary>
    ''' UrlAjax is extended in place through ByRef, and every parameter starts with "&amp;", so the
    ''' caller's string must already hold a query part. On an exception the error is logged and the
    ''' string keeps only what was appended before the failure.
    ''' </summary>
    Private Sub GeneraUrl(ByRef UrlAjax As String, Optional ByVal Container As Boolean = True, Optional ByVal Cerca As Boolean = True, Optional ByVal Paginazione As Boolean = True, Optional ByVal Ordinamento As Boolean = True, Optional ByVal Modalita As Boolean = False)
        Try
            If Container Then
                UrlAjax = UrlAjax & "&" & "container1=" & CodificaValoreUrl(Request.Item("container1"))
                UrlAjax = UrlAjax & "&" & "container2=" & CodificaValoreUrl(Request.Item("container2"))
                UrlAjax = UrlAjax & "&" & "container3=" & CodificaValoreUrl(Request.Item("container3"))
            End If
            If Modalita Then
                UrlAjax = UrlAjax & "&modalita=" & CodificaValoreUrl(ModVisualizza)
            End If
            ' Each "'+ $('id').value +'" fragment closes the surrounding JavaScript string
            ' literal, concatenates the input's current value and reopens the literal. The
            ' caller's string must therefore sit inside single quotes, and these values are not
            ' encoded.
            UrlAjax = UrlAjax & "&findnumerofattura='+ $('" & ClientID & "_SEARCHNUMEROFATTURA').value +'"
            UrlAjax = UrlAjax & "&findcausale='+ $('" & ClientID & "_SEARCHCAUSALE_Hidden').value +'"
            UrlAjax = UrlAjax & "&findclieint='+ $('" & ClientID & "_RicercaClieInt_Hidden').value +'"
            UrlAjax = UrlAjax & "&findindirizzospedizione='+ $('" & ClientID & "_SEARCHINDIRIZZOSPED').value +'"
            ' Boolean.Parse throws on anything other than a true/false text. The Catch then logs
            ' the error, and every later parameter is dropped.
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri.Item("VISUALIZZACLIEFAT")) Then
                UrlAjax = UrlAjax & "&findcliefatt='+ $('" & ClientID & "_RicercaClieFatt_Hidden').value +'"
            End If
            UrlAjax = UrlAjax & "&findcliesped='+ $('" & ClientID & "_RicercaClieSped_Hidden').value +'"
            ' Joins the year padded to 4 digits with the month and day padded to 2 each, giving an
            ' eight-digit yyyyMMdd value.
            UrlAjax = UrlAjax & "&finddatacreazioneinizio='+PadLeftNumber($('" & ClientID & "_SEARCHDATACREAZIONEINIZIO_Anno').value,4)+PadLeftNumber($('" & ClientID & "_SEARCHDATACREAZIONEINIZIO_Mese').value,2)+PadLeftNumber($('" & ClientID & "_SEARCHDATACREAZIONEINIZIO_Giorno').value,2) +'"
            UrlAjax = UrlAjax & "&finddatacreazionefine='+PadLeftNumber($('" & ClientID & "_SEARCHDATACREAZIONEFINE_Anno').value,4)+PadLeftNumber($('" & ClientID & "_SEARCHDATACREAZIONEFINE_Mese').value,2)+PadLeftNumber($('" & ClientID & "_SEARCHDATACREAZIONEFINE_Giorno').value,2) +'"
            ' A missing "sezione" becomes an empty string, so the archive, mail, payment and
            ' status filters below are sent unless the section is "prefatture".
            If If(Request.Item("sezione"), "").Trim() <> "prefatture" Then
                If ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1 Then
                    UrlAjax = UrlAjax & "&finddocarchiviato='+ $('" & ClientID & "_DropDocArchiviato').value +'"
                    UrlAjax = UrlAjax & "&findinviomail='+ $('" & ClientID & "_DropInvioMail').value +'"
                End If
                If ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari.Item("SCADENZIARIOCLIENTI")) Then
                    UrlAjax = UrlAjax & "&findstatopagamento='+ $('" & ClientID & "_DropStatoPagamento').value +'"
                    UrlAjax = UrlAjax & "&findesitopagamento='+ $('" & ClientID & "_DropEsitoPagamento').value +'"
                End If
                ' Empty, "normale" and "fatturazioneelettronica" modes filter on
                ' electronic-invoice state, and "contabilita" filters on accounting state. Any
                ' other mode sends neither filter.
                If If(ModVisualizza, "").Trim() = "" OrElse If(ModVisualizza, "").Trim() = "normale" OrElse If(ModVisualizza, "").Trim() = "fatturazioneelettronica" Then
                    UrlAjax = UrlAjax & "&findstatofattele='+ $('" & ClientID & "_DropStatoFattEle').value +'"
                ElseIf If(ModVisualizza, "").Trim() = "contabilita" Then
                    UrlAjax = UrlAjax & "&findstatocont='+ $('" & ClientID & "_DropStatoCont').value +'"
                End If
            End If
            If Paginazione Then
                ' Page numbers are appended as plain text without encoding.
                UrlAjax = UrlAjax & "&actualpage=" & ActualPage
                UrlAjax = UrlAjax & "&totalpage=" & TotalPage
            End If
            If Ordinamento Then
                UrlAjax = UrlAjax & "&orddettaglio=" & CodificaValoreUrl(Ord_Dettaglio)
                UrlAjax = UrlAjax & "&ordverso=" & CodificaValoreUrl(Ord_Verso)
            End If
            UrlAjax = UrlAjax & "&sezione=" & CodificaValoreUrl(Request.Item("sezione"))
            ' GetFlag defaults to False, so each of these optional filters is sent only when its
            ' parameter is explicitly enabled.
            If ListaParametri.GetFlag("FILTAGGT_DATACREAZIONE", False) Then
                UrlAjax = UrlAjax + SelezionaData.SelezionaData.GetRequest(ClientID, "SEARCHDATACREAZIONE", "finddatacreazione")
            End If
            If ListaParametri.GetFlag("FILTAGGT_USERCREAZIONE", False) Then
                UrlAjax = UrlAjax + PopUpRicerca.PopupRicerca.GetRequest(ClientID, "FindUtCreazione", "cercautcreazione", False)
            End If
            If ListaParametri.GetFlag("FILTAGGT_ASSOCIAZIONE", False) Then
                UrlAjax = UrlAjax & PopUpRicerca.PopupRicerca.GetRequest(ClientID, "FindAssociazione", "cercaassociazione", False)
            End If
            UrlAjax = UrlAjax & "&itaest='+ $('" & ClientID & "_DropItaEst').value +'"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' A null value becomes an empty string, so a missing request item yields "name=" instead of an
    ''' exception. Reserved characters such as "&amp;" and "=" are percent-encoded so they cannot
    ''' split parameters.
    ''' </summary>
    Private Shared Function CodificaValoreUrl(ByVal Valore As String) As String
        Return Uri.EscapeDataString(If(Valore, ""))
    End Function

    Private Sub StampaTabella()
        Try
            Dim Script As New HtmlGenericControl("SCRIPT")
            Script.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt Vendita", "Ricerca Fatture Vendita", "")
            Controls.Add(Script)
            StampaTabella_ToolBar()
            Header()

            ' The table is added to the control tree before its header and body are assigned.
            Dim Table As New ScrollTable(Login, ClientID, "ScrollTable", 96, False, 0, True, True)
            Controls.Add(Table)
            Table.Header = StampaTabella_Header()
            Table.Body = StampaTabella_Dati()

            Dim KeyList As KeyboardManager.KeyboardButtonsListAction = New KeyboardManager.KeyboardButtonsListAction
            KeyList.EnterKey = ClientID & "_ButtonCerca"

            ' The footer and the PageUp/PageDown/Home/End bindings exist only when there is more
            ' than one page. Enter is bound to the search button in every case.
            If TotalPage > 1 Then
                Table.Footer = StampaTabella_Footer()

                KeyList.PageDownKey = ClientID & "_PageForward"
                KeyList.PageUpKey = ClientID & "_PageBackward"
                KeyList.StartKey = ClientID & "_PageStart"
                KeyList.EndKey = ClientID & "_PageEnd"
            End If

            ' The manager receives the completed key list, so all key assignments must come before
            ' it is constructed.
            Dim KeyManager As KeyboardManager = New KeyboardManager(Login, KeyList, "paginaprincipale")
            Controls.Add(KeyManager)

        Catch ex As Exception
            ' A failure is logged, and any controls already added stay in place.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
#End Region
End Class
