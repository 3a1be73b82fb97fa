' Builds the production-order card's toolbar of actions and its header table.
' StampaTabella_ToolBar picks the buttons from several inputs: the card mode, the ListaFunzioni
' and ListaParametri dictionaries, the record lock, the order state and a few database lookups. It
' adds the finished toolbar to Me.Controls as its last step. Every button runs AjaxExecute with a
' query string built from request values read through ParametroScript, then passed to GeneraUrl.
' Mode changes and navigation post into container1, and the other actions post into container2.
' StampaTabella_Intestazione returns a table for the caller to place, or Nothing after logging a
' failure.
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici.ToolBar.OpzioniToolItem
Imports ControlliGrafici.FormElementi.OpzioniSezione.OpzioniElementiDiretti
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniElementi.ModalitaScheda
Imports PWKernel.FunzioniElementi.anagrafiche
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Web.DataVisualization
Imports PWKernel.FunzioniStampe

Partial Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region " AREA DATI PERSONALI "

#End Region

#Region "Impostazione ToolBar"

    ''' <summary>
    ''' The toolbar is attached only at the end, so any exception along the way leaves the card with
    ''' no toolbar at all, just a log entry. One such case is Boolean.Parse meeting a dictionary
    ''' value other than True or False. Button titles come from Language by key and fall back to the
    ''' key itself, so an untranslated button shows text such as "copiaordine".
    ''' </summary>
    Private Sub StampaTabella_ToolBar(ByRef DBData As OdbcConnection, ByVal RecordLock As TelnoVan.TelnoVan.RecordLock)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolschedaordine", False, Nothing)

            Dim Titolo As String = ""
            Dim Url As String = ""
            ' NuovoToolItem is used only for the dropdown entries of the label-print button; every
            ' other button goes straight to AddButton.
            Dim NuovoToolItem As ControlliGrafici.ToolBar.OpzioniToolItem = Nothing

            ' Any mode other than Visualizza falls to the Else branch, which offers the return to
            ' view mode instead of the edit button, whatever the lock state.
            If Me.ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza Then
                ' The edit button requires either the all-lines right or the order's production
                ' line among the comma-separated codes of the authorized-lines value.
                If (Me.ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(Me.ListaFunzioni("LINEEAUTORIZZATETUTTE"))) OrElse (Me.ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso Me.ListaFunzioni("LINEEAUTORIZZATE").Split(","c).Contains(Ordine.LineaProduzione)) Then
                    ' Edit is offered when the record is not locked, or when the lock's UserCode
                    ' equals the current login's SessionID. A lock held by anyone else replaces it
                    ' with a red error button that opens the lock-information action on page 2. In
                    ' view mode without line authorization, neither button is added.
                    If RecordLock.isLock = False OrElse (RecordLock.isLock AndAlso RecordLock.UserCode = Login.SessionID) Then
                        'Modifica
                        Url = "app=" & ParametroScript("app")
                        Url += "&page=" & ParametroScript("page")
                        Url += "&azione=passamodalitamodifica"
                        GeneraUrl(Url, True, True, True, False)
                        If Language.ContainsKey("passaamodalitamodifica") Then Titolo = Language("passaamodalitamodifica") Else Titolo = "passaamodalitamodifica"
                        ' F2 goes to whichever mode button is shown; at most one of edit, lock
                        ' info or cancel edit is added per call.
                        ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');", "ButtonModify", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
                    Else
                        'il record è in lock
                        Url = "app=" & ParametroScript("app")
                        Url += "&page=2"
                        Url += "&azione=informazionirecordlock"
                        ' The lock owner's code is encrypted with the session id and then
                        ' URL-encoded so it can travel as a query value; the & "" turns a Nothing
                        ' UserCode into an empty string first.
                        Url += "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RecordLock.UserCode & ""))
                        GeneraUrl(Url, True, True, True, False)
                        If Language.ContainsKey("elementoinuso") Then Titolo = Language("elementoinuso") Else Titolo = "elementoinuso"
                        ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonError", "<font class='RedCell'>" + Titolo + "</font>", ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
                    End If
                End If
            Else
                'Annulla modifica
                Url = "app=" & ParametroScript("app")
                ' Cancel edit reuses the current page and posts into container1 like the edit
                ' button, so the whole card reloads in view mode.
                Url += "&page=" & ParametroScript("page")
                Url += "&azione=passamodalitavisualizza"
                GeneraUrl(Url, True, True, True, False)
                If Language.ContainsKey("passaamodalitavisualizza") Then Titolo = Language("passaamodalitavisualizza") Else Titolo = "passaamodalitavisualizza"
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');", "ButtonRefresh", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
            End If

            ' Everything from here to the copy-order button appears only in Modifica mode:
            ' priority, state changes, reopen, unlink, label printing and copy.
            If Me.ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                'Modifica lo stato dell'ordine
                Dim GestisciOrdine As Boolean
                ' Order management needs the GESTISCIORDINE parameter set to True and a
                ' GESTISCIORDINE function entry, and the function's value then decides. If the
                ' parameter is missing, the function is never read. If the function entry is
                ' empty, & "" yields "" and Boolean.Parse throws, which ends the method through
                ' the catch.
                If Me.ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(Me.ListaParametri("GESTISCIORDINE") & "") AndAlso Me.ListaFunzioni.ContainsKey("GESTISCIORDINE") Then
                    GestisciOrdine = Boolean.Parse(Me.ListaFunzioni("GESTISCIORDINE") & "")
                Else
                    GestisciOrdine = False
                End If
                If GestisciOrdine Then
                    'Priorita
                    Url = "app=" & ParametroScript("app")
                    Url += "&page=2"
                    Url += "&azione=impostapriorita"
                    Url += "&setta=ordine"
                    GeneraUrl(Url, True, True, True, False)
                    If Language.ContainsKey("impostapriorita") Then Titolo = Language("impostapriorita") Else Titolo = "impostapriorita"
                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonExclamationBlack", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

                    'Se non è in modalita velvoro conferma l'ordine
                    If Me.ListaParametri.ContainsKey("MODALITAELCO") = False OrElse Boolean.Parse(Me.ListaParametri("MODALITAELCO")) = False Then
                        ' A draft order (Bozza) gets both delete and confirm, each bound to F7;
                        ' every later state goes to the Else branch.
                        If Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Bozza Then
                            'Elimina l'ordine generato
                            Url = "app=" & ParametroScript("app")
                            Url += "&page=2"
                            Url += "&azione=eliminaordineproduzione"
                            Url += "&confermato=true"
                            GeneraUrl(Url, True, True, True, False)
                            If Language.ContainsKey("eliminaordineproduzione") Then Titolo = Language("eliminaordineproduzione") Else Titolo = "eliminaordineproduzione"
                            ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonDelete", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)
                            'Conferma
                            Url = "app=" & ParametroScript("app")
                            Url += "&page=2"
                            Url += "&azione=confermaordineproduzione"
                            Url += "&confermato=true"
                            GeneraUrl(Url, True, True, True, False)
                            If Language.ContainsKey("confermaordineproduzione") Then Titolo = Language("confermaordineproduzione") Else Titolo = "confermaordineproduzione"
                            ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonAccept", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)
                        Else
                            ' Settled, completed and closed orders get neither delete nor settle;
                            ' a closed order gets the reopen button further down instead.
                            If Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Saldato AndAlso Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Completato AndAlso Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso Then
                                ' ContaVers comes from Utility.GetCodeValue with a COUNT(*)
                                ' expression on dt_ordprz_vers, matched on CHIAVEORDINE against
                                ' the order key. Zero offers deletion of the order; any other
                                ' value, e.g. 3, offers the settle action in its place.
                                Dim ContaVers As Integer = CInt(Utility.GetCodeValue(DBData, "dt_ordprz_vers", Ordine.Chiave, "CHIAVEORDINE", "COUNT(*)", True, Nothing, "", -1))
                                If ContaVers = 0 Then
                                    'Elimina l'ordine generato
                                    Url = "app=" & ParametroScript("app")
                                    Url += "&page=2"
                                    Url += "&azione=eliminaordineproduzione"
                                    Url += "&confermato=true"
                                    GeneraUrl(Url, True, True, True, False)
                                    If Language.ContainsKey("eliminaordineproduzione") Then Titolo = Language("eliminaordineproduzione") Else Titolo = "eliminaordineproduzione"
                                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonDelete", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)
                                Else
                                    Url = "app=" & ParametroScript("app")
                                    Url += "&page=2"
                                    Url += "&azione=saldaordineproduzione"
                                    Url += "&confermato=true"
                                    GeneraUrl(Url, True, True, True, False)
                                    If Language.ContainsKey("saldaordineproduzione") Then Titolo = Language("saldaordineproduzione") Else Titolo = "saldaordineproduzione"
                                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonTick", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)
                                End If
                            End If
                        End If
                    End If

                    ' Reopen depends only on the Chiuso state and not on MODALITAELCO, so it
                    ' appears even when the other state buttons are suppressed; it still needs
                    ' GestisciOrdine.
                    If Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso Then
                        Url = "app=" & ParametroScript("app")
                        Url += "&page=2"
                        Url += "&azione=riapriordineproduzione"
                        Url += "&confermato=true"
                        GeneraUrl(Url, True, True, True, False)
                        If Language.ContainsKey("riapriordineproduzione") Then Titolo = Language("riapriordineproduzione") Else Titolo = "riapriordineproduzione"
                        ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonRestore", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)
                    End If

                    ' Unlinking the job order needs job-order mode, the job order being shown, and
                    ' a non-empty CodiceCommessa on the order; it has no shortcut key.
                    If Me.ModalitaCommessa AndAlso Me.MostraCommessa AndAlso Ordine.CodiceCommessa <> "" Then
                        'Slega commessa
                        Url = "app=" & ParametroScript("app")
                        Url += "&page=2"
                        Url += "&azione=slegacommessa"
                        GeneraUrl(Url, True, True, True, False)
                        If Language.ContainsKey("slegacommessa") Then Titolo = Language("slegacommessa") Else Titolo = "slegacommessa"
                        ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonCancel", Titolo, Nothing, Nothing)
                    End If
                End If

                'Stampa etichetta
                If ListaModuliEtich.ContainsKey("ETICHDASTAMP") AndAlso Boolean.Parse(ListaModuliEtich("ETICHDASTAMP")) Then
                    ' The label button appears only when ETICHDASTAMP is True in ListaModuliEtich
                    ' and at least one print configuration exists. The lookup is made once per
                    ' label type, using the product code, the nation, the trimmed code of the
                    ' registry record fetched for the order, and the logged-in user.
                    Dim EsisteFormatoVersamento As Boolean = False
                    Dim EsisteFormatoTestata As Boolean = False

                    'Prima di tutto controllo se c'è almeno un formato da stampare
                    Dim AnagraficheOrdine = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(DBData, Nothing, Me.Ordine, Nothing, False, False, False, False, False, False)
                    ' A lookup counts as found only when its result is not Nothing, not
                    ' DBNull.Value and holds at least one entry.
                    Dim ListaConfiguraz = FunzioniStampe.RecuperaConfigurazioni(DBData, FunzioniStampe.Tipologia.EtichettaVersamento, "", Me.Ordine.CodiceProdotto, AnagraficheOrdine.Nazione, Trim(AnagraficheOrdine.Codice), Me.Login.Utente, "", "")
                    If ListaConfiguraz IsNot Nothing AndAlso ListaConfiguraz IsNot DBNull.Value AndAlso ListaConfiguraz.Count > 0 Then
                        EsisteFormatoVersamento = True
                    End If

                    ' ListaConfiguraz can be reused for the header lookup because the versamento
                    ' result is already stored in EsisteFormatoVersamento.
                    ListaConfiguraz = FunzioniStampe.RecuperaConfigurazioni(DBData, FunzioniStampe.Tipologia.EtichettaTestata, "", Me.Ordine.CodiceProdotto, AnagraficheOrdine.Nazione, Trim(AnagraficheOrdine.Codice), Me.Login.Utente, "", "")
                    If ListaConfiguraz IsNot Nothing AndAlso ListaConfiguraz IsNot DBNull.Value AndAlso ListaConfiguraz.Count > 0 Then
                        EsisteFormatoTestata = True
                    End If

                    If EsisteFormatoVersamento = True OrElse EsisteFormatoTestata = True Then
                        ' ListaToolBuilder keeps the dropdown order: the header label first, then
                        ' the versamento label; with only one kind found, the dropdown has a
                        ' single entry.
                        Dim ListaToolBuilder As New ArrayList
                        If EsisteFormatoTestata Then
                            'Prima metto la stampa della testata
                            NuovoToolItem = New ControlliGrafici.ToolBar.OpzioniToolItem

                            ' This Descrizione is replaced just below by the
                            ' stampaetichettetestata text, which is what the item finally shows.
                            If Language.ContainsKey("stampaetichetta") Then
                                NuovoToolItem.Descrizione = Language("stampaetichetta")
                            Else
                                NuovoToolItem.Descrizione = "stampaetichetta"
                            End If
                            NuovoToolItem.Icona = "Stampante"

                            Url = "app=" & ParametroScript("app")
                            Url += "&page=2"
                            Url += "&azione=stampaetichetta"
                            Url += "&modalitastampaetich=testata"
                            GeneraUrl(Url, True, True, True, False)
                            ' keyordini is appended after GeneraUrl has run, so the order key is
                            ' not part of what that call processes; the copy-order URL adds its
                            ' key before the call instead.
                            Url += "&keyordini=" & Me.Ordine.Chiave
                            If Language.ContainsKey("stampaetichettetestata") Then
                                NuovoToolItem.Descrizione = Language("stampaetichettetestata")
                            Else
                                NuovoToolItem.Descrizione = "stampaetichettetestata"
                            End If
                            NuovoToolItem.JavaScripts = "AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');"
                            ListaToolBuilder.Add(NuovoToolItem)
                        End If

                        If EsisteFormatoVersamento Then
                            NuovoToolItem = New ControlliGrafici.ToolBar.OpzioniToolItem
                            If Language.ContainsKey("stampaetichetta") Then
                                NuovoToolItem.Descrizione = Language("stampaetichetta")
                            Else
                                NuovoToolItem.Descrizione = "stampaetichetta"
                            End If
                            NuovoToolItem.Icona = "Stampante"

                            Url = "app=" & ParametroScript("app")
                            Url += "&page=2"
                            Url += "&azione=stampaetichetta"
                            Url += "&modalitastampaetich=versamenti"
                            ' stampatoetich=0 is sent only with versamento labels, while the
                            ' header entry carries keyordini instead.
                            Url += "&stampatoetich=0"
                            GeneraUrl(Url, True, True, True, False)
                            If Language.ContainsKey("stampaetichettavers") Then
                                NuovoToolItem.Descrizione = Language("stampaetichettavers")
                            Else
                                NuovoToolItem.Descrizione = "stampaetichettavers"
                            End If
                            NuovoToolItem.JavaScripts = "AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');"
                            ListaToolBuilder.Add(NuovoToolItem)
                        End If

                        If Language.ContainsKey("stampaetichetta") Then
                            Titolo = Language("stampaetichetta")
                        Else
                            Titolo = "stampaetichetta"
                        End If

                        ' The parent button has an empty script because the item list passed as
                        ' the last argument supplies the actions, each item posting into
                        ' container2.
                        ToolBar.AddButton("", "ButtonPrinterShadow", Titolo, Nothing, ListaToolBuilder)
                    End If
                End If

                'Copia ordine
                If Me.ListaFunzioni.ContainsKey("ABILITACOPIAORDINE") AndAlso Boolean.Parse(Me.ListaFunzioni("ABILITACOPIAORDINE")) Then
                    ' The source order key goes into ordineorigine before GeneraUrl, so the copy
                    ' action receives it as part of the processed query.
                    Url = "app=" & ParametroScript("app")
                    Url += "&page=2"
                    Url += "&azione=copiaordine"
                    Url += "&ordineorigine=" & Me.Ordine.Chiave
                    GeneraUrl(Url, True, True, True, False)
                    If Language.ContainsKey("copiaordine") Then Titolo = Language("copiaordine") Else Titolo = "copiaordine"
                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonCopy", Titolo, Nothing, Nothing)
                End If
            End If

            'Liste di movimentazione
            'Bottone per le liste
            Dim ListaListeMovimentazione = FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(DBData, Me.Ordine.Chiave, False, False)
            ' This button appears in every mode. It opens the order's movement lists when any
            ' exist, or offers to create them when there are none; both use the package icon.
            If ListaListeMovimentazione.Count > 0 Then
                Url = "app=" & ParametroScript("app")
                Url += "&page=2"
                Url += "&azione=listemovimentazione"
                GeneraUrl(Url, True, True, True, False)
                If Language.ContainsKey("listemovimentazione") Then Titolo = Language("listemovimentazione") Else Titolo = "listemovimentazione"
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonPackage", Titolo, Nothing, Nothing)
            Else
                Url = "app=" & ParametroScript("app")
                Url += "&page=2"
                Url += "&azione=crealistemovimentazione"
                GeneraUrl(Url, True, True, True, False)
                If Language.ContainsKey("crealistemovimentazione") Then Titolo = Language("crealistemovimentazione") Else Titolo = "crealistemovimentazione"
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonPackage", Titolo, Nothing, Nothing)
            End If


            'Bottone per il reinvio del file
            If Me.ListaParametri.ContainsKey("REI_INVIAFILEAMAGA") AndAlso (Trim(Me.ListaParametri("REI_INVIAFILEAMAGA")) <> "" AndAlso Boolean.Parse(Me.ListaParametri("REI_INVIAFILEAMAGA"))) Then
                ' The resend block needs REI_INVIAFILEAMAGA to be non-blank and True, with the
                ' Trim test keeping Boolean.Parse away from blank values. It also needs at least
                ' one program linked to the order.
                Dim ListaProgrammi = FunzioniOrdiniProduzione.RecuperaListaProgrammiDaChiaveOrdine(DBData, Me.Ordine.Chiave, 0)
                If ListaProgrammi.Count > 0 Then
                    'Se è in coda mostro il bottone per eliminare l'ordine dalla coda di invio
                    Dim OrdineProduzione = FunzioniOrdiniProduzione.RecuperaOrdPrzCoda(DBData, Me.Ordine.Chiave)

                    ' The queue entry counts as pending only with a positive ChiaveOrdine and
                    ' Inviato False. A missing entry, or one already sent, gets the send button,
                    ' so an order that was sent can be queued again.
                    If OrdineProduzione.ChiaveOrdine > 0 AndAlso OrdineProduzione.Inviato = False Then
                        Url = "app=" & ParametroScript("app")
                        Url += "&page=2"
                        Url += "&azione=rimuovidacoda"
                        GeneraUrl(Url, True, True, True, False)
                        If Language.ContainsKey("rimuovidacoda") Then Titolo = Language("rimuovidacoda") Else Titolo = "rimuovidacoda"
                        ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonDelete", Titolo, Nothing, Nothing)
                    Else
                        'Altrimenti mostro il bottone per mettere in coda il file
                        Url = "app=" & ParametroScript("app")
                        Url += "&page=2"
                        Url += "&azione=inviaordineamaga"
                        GeneraUrl(Url, True, True, True, False)
                        If Language.ContainsKey("inviafileamaga") Then Titolo = Language("inviafileamaga") Else Titolo = "inviafileamaga"
                        ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonRelease", Titolo, Nothing, Nothing)
                    End If
                End If
            End If

            If Me.ListaParametri.ContainsKey("TIPODOCUMENTODISEGNOPRODOTTO") AndAlso Trim(Me.ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO")) <> "" Then
                'Cerco se esiste un documento di tipo disegno allegato al prodotto
                Dim ListaFiles As ArrayList = FunzioniProdotti.RecuperaAllegati(DBData, Me.Ordine.CodiceProdotto, Me.ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO"), Nothing)
                ' The drawing button needs TIPODOCUMENTODISEGNOPRODOTTO set and at least one
                ' attachment of that type on the product; it is bound to F8.
                If Not ListaFiles Is Nothing AndAlso ListaFiles.Count > 0 Then
                    'Esiste allegato un disegno al prodotto
                    Url = "app=" & ParametroScript("app")
                    Url += "&page=2"
                    Url += "&azione=visualizzatavolaprodotto"
                    ' The product value steps out of the single-quoted string that AjaxExecute
                    ' receives, so the browser encodes it at click time. For app X and product 123
                    ' the script reads
                    ' AjaxExecute('app=X&page=2&azione=visualizzatavolaprodotto&prodotto='+
                    ' encodeURIComponent('123') +'',…). The code is first filtered by
                    ' Utility.ValidateString with MatchType.Numerico, and this URL is used without
                    ' a GeneraUrl call.
                    Url += "&prodotto='+ encodeURIComponent('" & Utility.ValidateString(Me.Ordine.CodiceProdotto & "", MatchType.Numerico) & "') +'"
                    If Language.ContainsKey("visualtavoloprodotto") Then Titolo = Language("visualtavoloprodotto") Else Titolo = "visualtavoloprodotto"
                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonFilePdf", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F8Key, Nothing)
                End If
            End If

            ' GetFlag is given False as the default, and the title here comes from
            ' Language.Translate rather than the ContainsKey lookup used elsewhere.
            If ListaParametri.GetFlag("STAMPAFOGLIOLAVOROCONFERMAORDINE", False) Then

                'Stampa report
                Url = "app=" & ParametroScript("app")
                Url += "&page=2"
                Url += "&azione=stampapdf"
                ' Only this button and the bill-of-materials report pass True as GeneraUrl's last
                ' argument; every other button passes False.
                GeneraUrl(Url, True, True, True, True)
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonFilePdf", Language.Translate("reportordine", ""), Nothing, Nothing)

            End If

            'Prendo il foglio di lavoro
            Url = "app=" & ParametroScript("app")
            ' From here on the buttons are added in every mode and state: the bill-of-materials
            ' report, the load/unload view, back to selection and back to desktop.
            Url += "&page=2"
            Url += "&azione=reportdistinta"
            GeneraUrl(Url, True, True, True, True)
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonFilePdf", Language.Translate("reportdistintaordine", ""), Nothing, Nothing)

            'Visualizza caric/scaric prod
            Url = "app=" & ParametroScript("app")
            Url += "&page=2"
            Url += "&azione=visualizzacaricoprod"
            GeneraUrl(Url, True, True, True, False)
            If Language.ContainsKey("visualizzacaricoprod") Then Titolo = Language("visualizzacaricoprod") Else Titolo = "visualizzacaricoprod"
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonAccept", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key, Nothing)

            'Torna alla selezione
            Url = "app=" & ParametroScript("app")
            ' The two navigation buttons keep the current page value and post into container1,
            ' replacing the whole card, unlike the page-2 actions that post into container2.
            Url += "&page=" & ParametroScript("page")
            Url += "&azione=tornaaselezione"
            GeneraUrl(Url, True, True, True, False)
            If Language.ContainsKey("tornaaselezione") Then Titolo = Language("tornaaselezione") Else Titolo = "tornaaselezione"
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');", "ButtonDesktop", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F10Key, Nothing)

            Url = "app=" & ParametroScript("app")
            Url += "&page=" & ParametroScript("page")
            Url += "&azione=tornaadesktop"
            GeneraUrl(Url, True, True, True, False)
            If Language.ContainsKey("tornaadesktop") Then Titolo = Language("tornaadesktop") Else Titolo = "tornaadesktop"
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');", "ButtonDesktop", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key, Nothing)

            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            ' Errors are logged with the current user and swallowed, so the caller gets no signal
            ' that the toolbar is missing.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the named value from the request and turns a missing value into "" through &amp; "".
    ''' JavaScriptStringEncode then escapes it so it can sit inside the single-quoted literals of
    ''' the AjaxExecute scripts built above.
    ''' </summary>
    Private Function ParametroScript(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

#End Region

#Region "Creazione Intestazione"

    ''' <summary>
    ''' Builds a one-row, full-width table. The first cell is 80 pixels wide and holds a div whose
    ''' class is "IconDiv " plus Login.Icona, so an Icona of X gives "IconDiv X". The second cell
    ''' holds the order data from StampaTabella_Intestazione_DatiOrdine. On any exception the method
    ''' logs and returns Nothing, so the caller must check the result before adding it.
    ''' </summary>
    Private Function StampaTabella_Intestazione(ByRef DBData As OdbcConnection) As WebControls.Table
        Try
            Dim NewTable As New WebControls.Table
            NewTable.CssClass = "WhiteTable"
            NewTable.Width = Unit.Percentage(100)
            NewTable.CellPadding = 2
            NewTable.CellSpacing = 0

            Dim NewRow As TableRow = New TableRow
            Dim NewCell As TableCell = New TableCell
            NewCell.Width = Unit.Pixel(80)
            Dim IcoDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            IcoDiv.Attributes.Add("Class", "IconDiv " + Login.Icona)
            NewCell.Controls.Add(IcoDiv)
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Controls.Add(StampaTabella_Intestazione_DatiOrdine(DBData))
            NewRow.Cells.Add(NewCell)

            NewTable.Rows.Add(NewRow)
            Return NewTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
