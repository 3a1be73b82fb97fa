' Builds the popup window in which a pro forma invoice header is created, copied or edited,
' depending on the request's azione value. GeneraWindowDatiTestataProforma reads the header fields
' posted in the request. It fills any blank ones from a stored record: the pro forma itself, or
' the fitting, sales order, sales offer or transport document it is created from. It then resolves
' the sale causale, recalculates the document number and hands everything to
' GeneraWindowDatiTestataProforma_Tabella, which fills the window body. One ODBC connection serves
' every lookup and is closed in Finally.
Imports PWKernel.PWKernel
Imports PWKernel.FunzioniFatturaProforma
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniMovimenti
Imports PWKernel.FunzioniAziende
Imports PWKernel.FunzioniFatture
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniArticoli
Imports PWKernel.FunzioniStatistiche
Imports PWKernel.FunzioniAllestimentiVendita
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniOfferteVendita
Imports PWKernel.FunzioniDDTTrasporto
Imports PWKernel.FunzioniFattureProforma
Imports System.Web.HttpUtility
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
Imports ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
Imports PWReport.FunzioniNavigatore

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region "Fattura Proforma"
    ''' <summary>
    ''' Any failure, including the er_ exceptions thrown below when a record cannot be found, is
    ''' caught and only logged. In that case nothing is added to Me.Controls: no window and no
    ''' keyboard managers.
    ''' </summary>
    Private Sub GeneraWindowDatiTestataProforma()
        Dim cn As New OdbcConnection

        Try
            ' The connection is passed to every kernel lookup, to the numbering call and to the
            ' table builder, so it stays open until that builder returns.
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim numerofattura As String = ""
            ' Request values take priority, and each one left blank is filled later from the
            ' source record that azione selects. Trim is applied only when the parameter is
            ' present, so a missing value stays an empty string.
            If Not Request("numerofattura") Is Nothing Then numerofattura = CType(Request("numerofattura"), String).Trim
            Dim datafattura As Integer = 0
            ' Dates travel as yyyyMMdd integers. A value rejected by Utility.IsDate leaves 0,
            ' which the branches below treat as no date and replace.
            If Utility.IsDate(Trim(Request("datafattura"))) Then
                datafattura = CInt(Request("datafattura"))
            End If
            Dim intestatario As String = ""
            If Not Request("intestatario") Is Nothing Then intestatario = CType(Request("intestatario"), String).Trim
            Dim causale As String = ""
            If Not Request("causale") Is Nothing Then causale = CType(Request("causale"), String).Trim
            Dim oldnumerofattura As String = ""
            If Not Request("oldnumerofattura") Is Nothing Then oldnumerofattura = CType(Request("oldnumerofattura"), String).Trim
            Dim olddatafattura As Integer = 0
            If Utility.IsDate(Trim(Request("olddatafattura"))) Then
                olddatafattura = CInt(Request("olddatafattura"))
            End If
            Dim oldcausale As String = ""
            If Not Request("oldcausale") Is Nothing Then oldcausale = CType(Request("oldcausale"), String).Trim

            ' Every source header starts as an empty instance. The headers not used by the chosen
            ' action are therefore still non-null objects when all five are handed to the table
            ' builder.
            Dim fatturaproformadaallestimento As New PWKernel.FunzioniFattureProforma.TestataFatturaProforma
            Dim allestimentodavendita As New PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita
            Dim ordinedavendita As New PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita
            Dim offertadavendita As New PWKernel.FunzioniOfferteVendita.TestataOffertaVendita
            Dim ddtdavendita As New PWKernel.FunzioniDDTTrasporto.TestataDDTTrasporto

            ' In edit mode the stored number, date, holder and causale serve both as defaults for
            ' the new values and as the old values. A Chiave of 0 or less means the pro forma was
            ' not found.
            If CType(Request("azione"), String) = "modificatestataproforma" Then
                fatturaproformadaallestimento = FunzioniFattureProforma.RecuperaTestataFatturaProforma(cn, Request("chiavefattura"))
                If fatturaproformadaallestimento.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request("chiavefattura"))
                End If
                If numerofattura = "" Then numerofattura = fatturaproformadaallestimento.NumeroFattura
                If Not Utility.IsDate(datafattura) Then datafattura = fatturaproformadaallestimento.DataFattura
                If intestatario = "" Then intestatario = fatturaproformadaallestimento.IntestatarioOriginale
                If causale.Trim = "" Then causale = fatturaproformadaallestimento.Causale
                If oldnumerofattura = "" Then oldnumerofattura = fatturaproformadaallestimento.NumeroFattura
                If Not Utility.IsDate(olddatafattura) AndAlso Utility.IsDate(fatturaproformadaallestimento.DataFattura) Then
                    olddatafattura = fatturaproformadaallestimento.DataFattura
                End If
                If oldcausale = "" Then oldcausale = fatturaproformadaallestimento.Causale
            ElseIf Trim(Request("azione")) = "copiafatturaproforma" Then
                fatturaproformadaallestimento = FunzioniFattureProforma.RecuperaTestataFatturaProforma(cn, Request("chiavefattura"))
                If fatturaproformadaallestimento.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request("chiavefattura"))
                End If
                If intestatario = "" Then intestatario = fatturaproformadaallestimento.IntestatarioOriginale
                If causale.Trim = "" Then causale = fatturaproformadaallestimento.Causale
                ' Today's yyyyMMdd text is converted implicitly to the Integer, so year Y, month M
                ' and day D give Y*10000 + M*100 + D.
                If Not Utility.IsDate(datafattura) Then datafattura = Date.Now.ToString("yyyyMMdd")
            ElseIf CType(Request("azione"), String) = "creafatturaproforma" Then
                ' The holder is taken from the request untrimmed. If it is absent it becomes
                ' Nothing, which VB compares equal to "", so the numbering block below is skipped.
                intestatario = Request("intestatario")
                If Not Utility.IsDate(datafattura) Then datafattura = Date.Now.ToString("yyyyMMdd")
            ElseIf Trim(Request("azione")) = "creafatturaproformadaallestimento" Then
                ' Fittings, orders and offers follow one pattern: load the source by its key, fail
                ' when Chiave is 0 or less, then fill only the blanks. A fitting supplies
                ' Intestatario, while orders and offers supply IntestatarioOriginale.
                allestimentodavendita = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(cn, Trim(Request("chiaveallestimento")))
                If allestimentodavendita.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataAllestimento_" & Trim(Request("chiaveallestimento")))
                End If
                If intestatario = "" Then intestatario = allestimentodavendita.Intestatario
                If Not Utility.IsDate(datafattura) Then datafattura = Date.Now.ToString("yyyyMMdd")
                If causale.Trim = "" Then causale = allestimentodavendita.Causale
            ElseIf Trim(Request("azione")) = "creafatturaproformadaordinevendita" Then
                ordinedavendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(cn, Trim(Request("chiaveordine")))
                If ordinedavendita.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataOrdineVendita_" & Trim(Request("chiaveordine")))
                End If
                If intestatario = "" Then intestatario = ordinedavendita.IntestatarioOriginale
                If Not Utility.IsDate(datafattura) Then datafattura = Date.Now.ToString("yyyyMMdd")
                If causale.Trim = "" Then causale = ordinedavendita.Causale
            ElseIf Trim(Request("azione")) = "creafatturaproformadaoffertavendita" Then
                offertadavendita = FunzioniOfferteVendita.RecuperaTestataOffertaVendita(cn, Trim(Request("chiaveofferta")))
                If offertadavendita.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataOffertaVendita_" & Trim(Request("chiaveofferta")))
                End If
                If intestatario = "" Then intestatario = offertadavendita.IntestatarioOriginale
                If Not Utility.IsDate(datafattura) Then datafattura = Date.Now.ToString("yyyyMMdd")
                If causale.Trim = "" Then causale = offertadavendita.Causale
            ElseIf Trim(Request("azione")) = "creafatturaproformadaddttrasporto" Then
                ' The transport document is not checked for Chiave. Its element code becomes the
                ' holder only when TipoElemento is CLIENTE; otherwise the posted holder is kept.
                ddtdavendita = FunzioniDDTTrasporto.RecuperaTestataDDTTrasporto(cn, Trim(Request("chiaveddt")))
                If ddtdavendita.TipoElemento = "CLIENTE" Then
                    intestatario = ddtdavendita.CodiceElemento
                End If
                If Not Utility.IsDate(datafattura) Then datafattura = Date.Now.ToString("yyyyMMdd")
                If causale.Trim = "" Then causale = ddtdavendita.Causale
            End If

            Dim causalevenditaeffettiva As New PWKernel.FunzioniAnagrafiche.CausaleVendita
            Dim vLogs As ArrayList = Nothing

            ' The number is recalculated only when a holder is known, and it then overwrites any
            ' numerofattura from the request or the stored record. With no holder,
            ' causalevenditaeffettiva stays empty and vLogs stays Nothing.
            If intestatario <> "" Then
                If causale = "" Then
                    ' Without a causale, the holder's registry (first address only) is read so
                    ' that the default sale causale for its code and country can be chosen.
                    Dim anagraficaintestatario As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(cn, intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.PrimoIndirizzo, False, False, False, False, False)
                    If anagraficaintestatario.Codice Is Nothing OrElse anagraficaintestatario.Codice.Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & intestatario)
                    End If
                    causale = FunzioniAnagrafiche.RecuperaCausaleVenditaDefault(cn, anagraficaintestatario.Codice, anagraficaintestatario.Nazione)
                End If
                ' If no default causale is found, no causale is loaded and the number is left as
                ' it was.
                If Not causale Is Nothing AndAlso causale <> "" Then
                    causalevenditaeffettiva = FunzioniAnagrafiche.RecuperaCausaleVendita(cn, causale)
                    If causalevenditaeffettiva.Codice Is Nothing OrElse causalevenditaeffettiva.Codice.Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleVendita_" & causale)
                    End If
                    Dim tipocausale As String = ""
                    ' The type of the previous causale is looked up only when an old causale
                    ' exists. Otherwise tipocausale is passed as an empty string.
                    If oldcausale <> "" Then
                        Dim oldcausalevenditaeffettiva As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(cn, oldcausale)
                        If oldcausalevenditaeffettiva.Codice Is Nothing OrElse oldcausalevenditaeffettiva.Codice.Trim = "" Then
                            Throw New Exception("er_RecuperaCausaleVendita_" & oldcausale)
                        End If
                        tipocausale = CStr(oldcausalevenditaeffettiva.TipoCausale)
                    End If
                    ' The number is computed from document type FATPRO, the sale causale, its type
                    ' and the invoice date, with the old number, date, causale and type passed
                    ' alongside. vLogs is then handed on to the table builder.
                    numerofattura = FunzioniPegasoWeb.calcolaNumDoc(cn, Nothing, "FATPRO", FunzioniAnagrafiche.TipoCausale.Vendita, CStr(causalevenditaeffettiva.TipoCausale), causalevenditaeffettiva.Codice, datafattura, oldnumerofattura, olddatafattura, tipocausale, oldcausale, vLogs, True, False)
                End If
            End If

            ' The window is bound to the client element named by container2, the same target used
            ' by the close action below.
            Dim windowtestata As New WebWindow.WebWindow(Login, "windowtestata", True, Request("container2"))


            ' Title keys are looked up in the Language dictionary. When a key has no translation,
            ' the key itself is shown as the title.
            If CType(Request("azione"), String) = "creafatturaproforma" OrElse _
               Trim(Request("azione")) = "creafatturaproformadaallestimento" OrElse _
               Trim(Request("azione")) = "creafatturaproformadaordinevendita" OrElse _
               Trim(Request("azione")) = "creafatturaproformadaoffertavendita" OrElse _
               Trim(Request("azione")) = "creafatturaproformadaddttrasporto" Then
                If Language.ContainsKey("creafatturaproforma") Then
                    windowtestata.Title = Language.Item("creafatturaproforma")
                Else
                    windowtestata.Title = "creafatturaproforma"
                End If
            ElseIf Trim(Request("azione")) = "copiafatturaproforma" Then
                If Language.ContainsKey("copiafattura") Then
                    windowtestata.Title = Language.Item("copiafattura")
                Else
                    windowtestata.Title = "copiafattura"
                End If
            Else
                If Language.ContainsKey("modificafattura") Then
                    windowtestata.Title = Language.Item("modificafattura")
                Else
                    windowtestata.Title = "modificafattura"
                End If
            End If
            windowtestata.Width = 1050
            windowtestata.Height = 570

            GeneraWindowDatiTestataProforma_Tabella(cn, windowtestata, fatturaproformadaallestimento, allestimentodavendita, ordinedavendita, offertadavendita, ddtdavendita, numerofattura, datafattura, intestatario, causalevenditaeffettiva, vLogs)

            ' Only edit mode, or an unrecognised azione, gets a close action that posts
            ' sbloccacontatorefatturaproforma with the recalculated number back to container2.
            ' Create and copy windows close without it.
            If CType(Request("azione"), String) <> "creafatturaproforma" AndAlso _
               Trim(Request("azione")) <> "creafatturaproformadaallestimento" AndAlso _
               Trim(Request("azione")) <> "creafatturaproformadaordinevendita" AndAlso _
               Trim(Request("azione")) <> "creafatturaproformadaoffertavendita" AndAlso _
               Trim(Request("azione")) <> "creafatturaproformadaddttrasporto" AndAlso _
               Trim(Request("azione")) <> "copiafatturaproforma" Then
                Dim querystring As String = "app=" & Request("app")
                querystring &= "&page=" & Request("page")
                querystring &= "&azione=sbloccacontatorefatturaproforma"
                querystring &= "&numerofattura=" & numerofattura
                GeneraUrl(querystring, True, False, False)
                ' Both arguments are JavaScript-encoded because they sit inside single-quoted
                ' literals of the inline AjaxExecute call.
                windowtestata.OnCloseWindow = "AjaxExecute('" & JavaScriptStringEncode(querystring) & "','" & JavaScriptStringEncode(CStr(Request("container2"))) & "','POST');"
            End If
            ' The &= operator keeps any AjaxExecute call in place and runs it first, so the key
            ' lists are deactivated on close in every mode.
            windowtestata.OnCloseWindow &= "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');"
            Me.Controls.Add(windowtestata)

            Dim keyboardactionwindowtestata As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter in the window triggers the confirm button, whose client ID is
            ' prefixed with this control's ClientID.
            keyboardactionwindowtestata.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim windowtestataKeyBoardManager As New ControlliGrafici.KeyboardManager(Login, keyboardactionwindowtestata, "windowtestata")
            Me.Controls.Add(windowtestataKeyBoardManager)

            ' The toolbar manager gets an empty function-key list and is bound to
            ' toolwindowtestata, the name deactivated on close above.
            Dim tollwindowtestataKeyBoardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowtestata")
            Me.Controls.Add(tollwindowtestataKeyBoardManager)

            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)
            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' This closes the connection when an exception skipped the Close call in the Try
            ' block.
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try
    End Sub

#End Region

End Class
