' Builds the main toolbar of the invoice search control for the current request and adds it to the
' control's children. StampaTabella_ToolBar first works out from ListaParametri and ListaFunzioni
' whether invoice management is allowed. It then adds buttons in three layers: a set chosen by
' ModVisualizza, a set for creating, billing and deleting chosen by the "sezione" request value,
' and an export and desktop pair added in every mode. Action buttons carry JavaScript that posts a
' query string, built from request values and GeneraUrl, through AjaxExecute; selection buttons
' act on the checkboxes in the element named by container1. Captions come from Language, and the
' finished toolbar goes through StampaTabella_ToolBar_Caption before being added; any exception is
' only logged.
Imports System
Imports System.Web.Mail
Imports PWKernel.FunzioniStampe
Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl

#Region "Tabella Main Function"


    ''' <summary>
    ''' Action buttons share one pattern: reset Url to app and page, append azione and extra
    ''' parameters, call GeneraUrl, then embed Url inside a single-quoted JavaScript literal. The
    ''' order of the appends therefore fixes the parameter order of the posted query.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        Try
            ' ButtonError is the icon of the send-queue button only. It starts as ButtonMail and
            ' switches to the blinking red asterisk when ControlloErroriCodaInvio reports errors
            ' in fatturazioneelettronica mode.
            Dim ButtonError As String = "ButtonMail"
            Dim GestFatturaBool As Boolean = False

            ' Invoice management is on only when ListaParametri has GESTISCIFATTURE parsing to
            ' True and ListaFunzioni also has that key; the result is then the parsed
            ' ListaFunzioni value. The "& """ turns Nothing into an empty string, which
            ' Boolean.Parse rejects with a FormatException. That lands in the Catch, so no toolbar
            ' is added at all.
            If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso (Boolean.Parse(ListaParametri("GESTISCIFATTURE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTURE")) Then
                GestFatturaBool = Boolean.Parse(ListaFunzioni("GESTISCIFATTURE") & "")
            Else
                GestFatturaBool = False
            End If

            If GestFatturaBool = True Then
                GestFatturaBool = True
            End If
            ' In the prefatture section a user without general invoice management still gets the
            ' management buttons when GESTISCIPREFATTURE in ListaFunzioni is True. The non-empty
            ' check keeps an empty value from reaching Boolean.Parse.
            If GestFatturaBool = False AndAlso (Request("sezione") & "").Trim = "prefatture" Then

                If ListaFunzioni.ContainsKey("GESTISCIPREFATTURE") AndAlso ListaFunzioni("GESTISCIPREFATTURE") <> "" AndAlso Boolean.Parse(ListaFunzioni("GESTISCIPREFATTURE") & "") Then
                    GestFatturaBool = True
                End If
            End If

            ' TB collects every button below and joins Controls only at the very end, so an
            ' exception at any step leaves the page without a toolbar.
            Dim TB As New ControlliGrafici.ToolBar(Login, "MainToolBar", False)

            Dim Url As String = ""
            Dim Titolo As String = ""
            ' This branch compares ModVisualizza as it is, while the ElseIf branches guard against
            ' Nothing and trim it first.
            If ModVisualizza = "inviodocumenti" Then

                ' Each caption is looked up in Language; when the key is missing, the key itself
                ' is shown, so an untranslated "selezionatutti" appears literally on the button.
                If Language.ContainsKey("selezionatutti") Then
                    Titolo = Language("selezionatutti")
                Else
                    Titolo = "selezionatutti"
                End If

                ' JavaScriptStringEncode escapes the container1 request value so it can sit inside
                ' a single-quoted JavaScript argument. The true/false first argument is the only
                ' difference between the select and deselect buttons.
                TB.AddButton("CheckboxSelection(true,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonCheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key)
                If Language.ContainsKey("deselezionatutti") Then
                    Titolo = Language("deselezionatutti")
                Else
                    Titolo = "deselezionatutti"
                End If

                TB.AddButton("CheckboxSelection(false,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonUncheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key)
                ' The send-by-mail button appears only when FATTURAVENDITA is found in
                ' ListaTipiDocAutorizzati and the section is not prefatture.
                If ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1 Then
                    If (Request("sezione") & "").Trim <> "prefatture" Then
                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                        Url &= "&azione=inviamail"
                        GeneraUrl(Url)

                        ' Url ends up inside a single-quoted JavaScript literal. This fragment
                        ' closes the literal, concatenates the URI-encoded result of
                        ' CheckedDataToString for the checked rows in container1, then reopens it,
                        ' so the keys are read at click time rather than when the page is built.
                        ' It is appended after GeneraUrl, so GeneraUrl only ever sees the plain
                        ' query.
                        Url &= "&chiavifatture='+ encodeURIComponent(CheckedDataToString('" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','chiavifatture')) + '"
                        If Language.ContainsKey("inviadocumentiselezionati") Then
                            Titolo = Language("inviadocumentiselezionati")
                        Else
                            Titolo = "inviadocumentiselezionati"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonSendMail", Titolo)
                    End If
                End If

                ' The print-selected button is added in inviodocumenti mode whatever the document
                ' types or section. It always targets page 3, and tipo=docselezionati is appended
                ' after GeneraUrl.
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"

                Url &= "&azione=stampafattureinblocco"
                GeneraUrl(Url)
                Url &= "&tipo=docselezionati"

                Url &= "&chiavifatture='+ encodeURIComponent(CheckedDataToString('" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','chiavifatture')) + '"
                ' confermato=true is appended only when VerificaPresenzaConfigurazione returns a
                ' value above zero for regolefatturazione and the current user, and MODALITASTAMPA
                ' in ParametriAziendali is not GALDANEX. With that mode, or a result of zero or
                ' less, the parameter is left off.
                Dim IntRaux As Integer = FunzioniStampe.VerificaPresenzaConfigurazione(Tipologia.regolefatturazione, Login.Utente)
                If IntRaux > 0 Then
                    If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX" Then

                    Else
                        Url &= "&confermato=true"
                    End If

                End If
                If Language.ContainsKey("stampaselezionate") Then
                    Titolo = Language("stampaselezionate")
                Else
                    Titolo = "stampaselezionate"
                End If

                ' The print action posts its result into the element named by container2, which is
                ' kept apart from the checkbox container read by CheckedDataToString.
                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonFilePdf", Titolo)


                ' With invoice management on, two more print buttons follow: one with no tipo and
                ' no selected keys, and one with tipo=elenco. Here tipo is appended before
                ' GeneraUrl, whereas docselezionati was appended after it.
                If GestFatturaBool = True Then
                    Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                    Url &= "&page=3"
                    Url &= "&azione=stampafattureinblocco"
                    GeneraUrl(Url)

                    If Language.ContainsKey("stampafatture") Then
                        Titolo = Language("stampafatture") 'Il nome della toolbar va tradotto
                    Else
                        Titolo = "stampafatture"
                    End If

                    TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonFilePdf", Titolo)


                    Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                    Url &= "&page=3"
                    Url &= "&azione=stampafattureinblocco"
                    Url &= "&tipo=elenco"
                    GeneraUrl(Url)

                    If Language.ContainsKey("stampaelencofatture") Then
                        Titolo = Language("stampaelencofatture") 'Il nome della toolbar va tradotto
                    Else
                        Titolo = "stampaelencofatture"
                    End If

                    TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonFilePdf", Titolo)
                End If
            ElseIf (ModVisualizza & "").Trim = "emettiscadenze" Then
                If Language.ContainsKey("selezionatutti") Then
                    Titolo = Language("selezionatutti")
                Else
                    Titolo = "selezionatutti"
                End If

                TB.AddButton("CheckboxSelection(true,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonCheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key)
                If Language.ContainsKey("deselezionatutti") Then
                    Titolo = Language("deselezionatutti")
                Else
                    Titolo = "deselezionatutti"
                End If

                ' Every mode that offers select and deselect adds them first, so they precede that
                ' mode's action buttons.
                TB.AddButton("CheckboxSelection(false,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonUncheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key)
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"
                Url &= "&azione=emettiscadenzemultiple"
                GeneraUrl(Url)
                Url &= "&chiavifatture='+ encodeURIComponent(CheckedDataToString('" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','chiavifatture')) +'"
                If Language.ContainsKey("emettiscadenze") Then
                    Titolo = Language("emettiscadenze")
                Else
                    Titolo = "emettiscadenze"
                End If

                ' This action posts into container1, the same element that holds the checkboxes;
                ' every other AjaxExecute in this method targets container2.
                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');", "ButtonUpload", Titolo)
            ElseIf (ModVisualizza & "").Trim = "contabilita" Then
                If Language.ContainsKey("selezionatutti") Then
                    Titolo = Language("selezionatutti")
                Else
                    Titolo = "selezionatutti"
                End If

                TB.AddButton("CheckboxSelection(true,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonCheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key)
                If Language.ContainsKey("deselezionatutti") Then
                    Titolo = Language("deselezionatutti")
                Else
                    Titolo = "deselezionatutti"
                End If

                TB.AddButton("CheckboxSelection(false,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonUncheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key)
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"
                Url &= "&azione=transfercontabilita"
                GeneraUrl(Url)

                ' Selected keys travel as listachiavifatt here, while inviodocumenti and
                ' emettiscadenze send them as chiavifatture. Every variant reads the chiavifatture
                ' data of the checked rows.
                Url &= "&listachiavifatt='+ encodeURIComponent(CheckedDataToString('" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','chiavifatture')) +'"
                If Language.ContainsKey("transfercontabilita") Then
                    Titolo = Language("transfercontabilita")
                Else
                    Titolo = "transfercontabilita"
                End If

                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonRelease", Titolo)
                ' The daa variant sends no selected keys and calls GeneraUrl with the flags (True,
                ' True, True, True, False), the same combination the creation buttons use. The
                ' last two flags differ from the export call at the end.
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"
                Url &= "&azione=transfercontabilitadaa"
                GeneraUrl(Url, True, True, True, True, False)

                If Language.ContainsKey("transfercontabilitadaa") Then
                    Titolo = Language("transfercontabilitadaa")
                Else
                    Titolo = "transfercontabilitadaa"
                End If

                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonRelease", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key)
            ElseIf (ModVisualizza & "").Trim = "fatturazioneelettronica" Then
                If Language.ContainsKey("selezionatutti") Then
                    Titolo = Language("selezionatutti")
                Else
                    Titolo = "selezionatutti"
                End If

                ' In this mode select and deselect take F2 and F3 instead of F6 and F7, leaving F6
                ' and F7 to the send-queue and zip buttons added below.
                TB.AddButton("CheckboxSelection(true,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonCheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)
                If Language.ContainsKey("deselezionatutti") Then
                    Titolo = Language("deselezionatutti")
                Else
                    Titolo = "deselezionatutti"
                End If

                TB.AddButton("CheckboxSelection(false,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonUncheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key)
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"
                Url &= "&azione=fattelettronica"
                GeneraUrl(Url)

                Url &= "&listachiavifatt='+ encodeURIComponent(CheckedDataToString('" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','chiavifatture')) +'"
                If Language.ContainsKey("fattelettronica") Then
                    Titolo = Language("fattelettronica")
                Else
                    Titolo = "fattelettronica"
                End If

                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonRelease", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key)
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"
                Url &= "&azione=fattelettronicadaa"
                GeneraUrl(Url, True, True, True, True, False)

                If Language.ContainsKey("fattelettronicadaa") Then
                    Titolo = Language("fattelettronicadaa")
                Else
                    Titolo = "fattelettronicadaa"
                End If

                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonRelease", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key)

                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"
                Url &= "&azione=codainvio"
                GeneraUrl(Url)

                If Language.ContainsKey("codainvio") Then
                    Titolo = Language("codainvio")
                Else
                    Titolo = "codainvio"
                End If
                ' ControlloErroriCodaInvio runs on every render of this mode. When it returns
                ' True, the caption is wrapped in a font tag with class RedCell and the icon
                ' becomes ButtonRedAsteriskBlink; otherwise ButtonError keeps ButtonMail.
                If ControlloErroriCodaInvio() = True Then
                    Titolo = "<font class='RedCell'>" & Titolo & "</font>"
                    ButtonError = "ButtonRedAsteriskBlink"
                End If
                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", ButtonError, Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key)
                Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=3"
                Url &= "&azione=generazip"
                GeneraUrl(Url, True, True, True, True, False)
                If Language.ContainsKey("generazip") Then
                    Titolo = Language("generazip")
                Else
                    Titolo = "generazip"
                End If
                ' The zip button, like the daa variant, sends no selected keys and uses the
                ' five-flag GeneraUrl call.
                TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonFileZip", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key)

            End If

            ' This second layer is independent of the mode branch above. The sezione value picks
            ' between pre-invoice and invoice creation buttons, and in both cases they appear only
            ' when the trimmed ModVisualizza is normale or empty.
            If (Request("sezione") & "").Trim = "prefatture" Then


                If ((ModVisualizza & "").Trim = "normale" OrElse (ModVisualizza & "").Trim = "") Then
                    If GestFatturaBool = True Then
                        ' The new-document button sends the same nuoverighefatturaintransito
                        ' action as in the invoice branch, without prefattura=true; only the
                        ' caption, icon and section differ.
                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=nuoverighefatturaintransito"
                        GeneraUrl(Url, True, True, True, True, False)

                        If Language.ContainsKey("nuovaprefattura") Then
                            Titolo = Language("nuovaprefattura")
                        Else
                            Titolo = "nuovaprefattura"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonOffer", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)

                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=fatturazionecentralizzata"
                        Url &= "&prefattura=true"
                        GeneraUrl(Url, True, True, True, True, False)

                        ' Centralized billing always covers the whole current month in yyyyMMdd
                        ' form. Month 2 of a leap year gives datada yyyy0201 and dataa yyyy0229:
                        ' Month is padded to two digits and DaysInMonth supplies the last day.
                        Url &= "&tipoelemento=consorzio&datada=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "01&dataa=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.Year, Date.Now.Month)
                        If Language.ContainsKey("prefatturazionecentralizzata") Then
                            Titolo = Language("prefatturazionecentralizzata")
                        Else
                            Titolo = "prefatturazionecentralizzata"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonOffer", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key)
                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=fatturazionedimassa"
                        Url &= "&prefattura=true"
                        ' Start of the mass-billing range. With PERIODOFATTURAZIONE set to
                        ' 15GIORNI and today after the 15th, the range starts on the 1st of this
                        ' month; otherwise it starts on the 1st of the previous month.
                        ' AddMonths(-1) is read for both Year and Month, so in month 01 both roll
                        ' back, giving the previous year followed by 1201.
                        If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                            If Date.Now.Day > 15 Then

                                Url &= "&datada=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "01"
                            Else
                                Url &= "&datada=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & "01"
                            End If
                        Else
                            Url &= "&datada=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & "01"
                        End If

                        ' End of the range, paired with the start above. After the 15th with
                        ' 15GIORNI the range is the 1st to the 15th of this month. On day 15 or
                        ' earlier, or without 15GIORNI, it is the whole previous month, so from
                        ' month 05 it ends on the 0430 suffix.
                        If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                            If Date.Now.Day > 15 Then

                                Url &= "&dataa=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "15"
                            Else
                                Url &= "&dataa=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.AddMonths(-1).Year, Date.Now.AddMonths(-1).Month)
                            End If
                        Else
                            Url &= "&dataa=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.AddMonths(-1).Year, Date.Now.AddMonths(-1).Month)
                        End If
                        ' GeneraUrl runs only after both dates are appended here; for the
                        ' centralized button, the date range is appended after its GeneraUrl call.
                        GeneraUrl(Url, True, True, True, True, False)

                        If Language.ContainsKey("prefatturazionedimassa") Then
                            Titolo = Language("prefatturazionedimassa")
                        Else
                            Titolo = "prefatturazionedimassa"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonOffer", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key)

                        ' Delete here has no shortcut key, where the invoice branch binds F6,
                        ' leaving F6 and F7 to the select and deselect buttons added below.
                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=eliminafatture"
                        Url &= "&prefattura=true"
                        GeneraUrl(Url, True, True, True, True, False)

                        If Language.ContainsKey("eliminafatture") Then
                            Titolo = Language("eliminafatture")
                        Else
                            Titolo = "eliminafatture"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonDelete", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
                    End If

                    ' GestFatturaBool is recomputed from GESTISCIFATTURE alone. Access granted
                    ' only through GESTISCIPREFATTURE therefore covers the creation buttons above
                    ' but not the selection and confirmation buttons below.
                    If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso (Boolean.Parse(ListaParametri("GESTISCIFATTURE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTURE")) Then
                        GestFatturaBool = Boolean.Parse(ListaFunzioni("GESTISCIFATTURE") & "")
                    Else
                        GestFatturaBool = False
                    End If
                    If GestFatturaBool = True Then
                        If Language.ContainsKey("selezionatutti") Then
                            Titolo = Language("selezionatutti")
                        Else
                            Titolo = "selezionatutti"
                        End If

                        TB.AddButton("CheckboxSelection(true,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonCheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key)
                        If Language.ContainsKey("deselezionatutti") Then
                            Titolo = Language("deselezionatutti")
                        Else
                            Titolo = "deselezionatutti"
                        End If

                        TB.AddButton("CheckboxSelection(false,'" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "');", "ButtonUncheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key)
                        ' The confirm button is a dropdown. Its own script is empty, and the two
                        ' OpzioniToolItem entries collected in ChildButtonLista carry the actions.
                        Dim ChildButtonLista As ArrayList = New ArrayList
                        Dim b As ControlliGrafici.ToolBar.OpzioniToolItem

                        b = New ControlliGrafici.ToolBar.OpzioniToolItem

                        b = New ControlliGrafici.ToolBar.OpzioniToolItem

                        If Language.ContainsKey("confermaprefatture") Then
                            b.Descrizione = Language("confermaprefatture")
                        Else
                            b.Descrizione = "confermaprefatture"
                        End If

                        b.Icona = "Conferma"

                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=confermaprefatture"
                        GeneraUrl(Url)


                        ' The first child confirms only the checked rows, whose keys are spliced
                        ' in at click time as listachiavifatt.
                        Url &= "&listachiavifatt='+ encodeURIComponent(CheckedDataToString('" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','chiavifatture')) +'"
                        b.JavaScripts = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                        ChildButtonLista.Add(b)
                        b = New ControlliGrafici.ToolBar.OpzioniToolItem
                        If Language.ContainsKey("confermaprefatturedaa") Then
                            b.Descrizione = Language("confermaprefatturedaa")
                        Else
                            b.Descrizione = "confermaprefatturedaa"
                        End If

                        b.Icona = "Conferma"

                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=confermaprefatturedaa"
                        GeneraUrl(Url)


                        ' The daa child posts no selected keys, only what GeneraUrl adds to the
                        ' query.
                        b.JavaScripts = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                        ChildButtonLista.Add(b)

                        If Language.ContainsKey("confermaprefatture") Then
                            Titolo = Language("confermaprefatture")
                        Else
                            Titolo = "confermaprefatture"
                        End If
                        ' The parent carries F10 and the child list. Because its script is an
                        ' empty string, clicking it runs nothing by itself.
                        TB.AddButton("", "ButtonAccept", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F10Key, ChildButtonLista)
                    End If
                End If
            Else
                If ((ModVisualizza & "").Trim = "normale" OrElse (ModVisualizza & "").Trim = "") Then
                    If GestFatturaBool = True Then 'Non è in visione nuova prefatture
                        ' This branch covers every sezione value other than prefatture, including
                        ' a missing one, since Nothing becomes an empty string before Trim.
                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=nuoverighefatturaintransito"
                        GeneraUrl(Url, True, True, True, True, False)

                        If Language.ContainsKey("nuovafattura") Then
                            Titolo = Language("nuovafattura")
                        Else
                            Titolo = "nuovafattura"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonAdd", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)

                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=fatturazionecentralizzata"
                        GeneraUrl(Url, True, True, True, True, False)

                        Url &= "&tipoelemento=consorzio&datada=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "01&dataa=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.Year, Date.Now.Month)
                        If Language.ContainsKey("fatturazionecentralizzata") Then
                            Titolo = Language("fatturazionecentralizzata")
                        Else
                            Titolo = "fatturazionecentralizzata"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonAdd", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key)
                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=fatturazionedimassa"
                        If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                            If Date.Now.Day > 15 Then

                                Url &= "&datada=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "01"
                            Else
                                Url &= "&datada=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & "01"
                            End If
                        Else
                            Url &= "&datada=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & "01"
                        End If

                        If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                            If Date.Now.Day > 15 Then

                                Url &= "&dataa=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "15"
                            Else
                                Url &= "&dataa=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.AddMonths(-1).Year, Date.Now.AddMonths(-1).Month)
                            End If
                        Else
                            Url &= "&dataa=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.AddMonths(-1).Year, Date.Now.AddMonths(-1).Month)
                        End If
                        GeneraUrl(Url, True, True, True, True, False)
                        If Language.ContainsKey("fatturazionedimassa") Then
                            Titolo = Language("fatturazionedimassa")
                        Else
                            Titolo = "fatturazionedimassa"
                        End If

                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonAdd", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key)
                        ' A second mass-billing button with modfatt=singola appears only when
                        ' FATTMASSASINGOLA exists and parses True. Its date range is computed
                        ' exactly like the one above and it takes F5.
                        If ListaParametri.ContainsKey("FATTMASSASINGOLA") AndAlso Boolean.Parse(ListaParametri("FATTMASSASINGOLA")) Then

                            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                            Url &= "&page=3"
                            Url &= "&azione=fatturazionedimassa"
                            Url &= "&modfatt=singola"
                            If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                                If Date.Now.Day > 15 Then

                                    Url &= "&datada=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "01"
                                Else
                                    Url &= "&datada=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & "01"
                                End If
                            Else
                                Url &= "&datada=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & "01"
                            End If

                            If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                                If Date.Now.Day > 15 Then

                                    Url &= "&dataa=" & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "15"
                                Else
                                    Url &= "&dataa=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.AddMonths(-1).Year, Date.Now.AddMonths(-1).Month)
                                End If
                            Else
                                Url &= "&dataa=" & Date.Now.AddMonths(-1).Year & Date.Now.AddMonths(-1).Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(Date.Now.AddMonths(-1).Year, Date.Now.AddMonths(-1).Month)
                            End If
                            GeneraUrl(Url, True, True, True, True, False)
                            If Language.ContainsKey("fatturazionedimassaspeciale") Then
                                Titolo = Language("fatturazionedimassaspeciale")
                            Else
                                Titolo = "fatturazionedimassaspeciale"
                            End If

                            TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonAdd", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key)
                        End If

                        Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=3"
                        Url &= "&azione=eliminafatture"
                        GeneraUrl(Url, True, True, True, True, False)

                        If Language.ContainsKey("eliminafatture") Then
                            Titolo = Language("eliminafatture")
                        Else
                            Titolo = "eliminafatture"
                        End If

                        ' Unlike its pre-invoice counterpart, this delete button carries no
                        ' prefattura parameter and is bound to F6.
                        TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonDelete", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key)
                    End If

                End If

            End If

            ' This third layer is added in every mode and section: the XLS export, whose GeneraUrl
            ' call uses the flags (True, True, False, True, True), and the desktop link.
            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=3"
            Url &= "&azione=exportxlstestata"
            GeneraUrl(Url, True, True, False, True, True)
            If Language.ContainsKey("stampareport") Then
                Titolo = Language("stampareport")
            Else
                Titolo = "stampareport"
            End If
            TB.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonFileXls", Titolo)
            If Language.ContainsKey("tornaadesktop") Then
                Titolo = Language("tornaadesktop")
            Else
                Titolo = "tornaadesktop"
            End If

            ' Unlike the other action buttons, this one navigates the window instead of posting
            ' through AjaxExecute, going to page 1 of the same app.
            TB.AddButton("window.location.href = 'default.aspx?app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & "&page=1';", "ButtonDesktop", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key)
            ' StampaTabella_ToolBar_Caption receives TB after every button is in place and before
            ' TB joins Controls.
            StampaTabella_ToolBar_Caption(TB)
            Me.Controls.Add(TB)
        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown, so the page still
            ' renders, only without this toolbar.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
