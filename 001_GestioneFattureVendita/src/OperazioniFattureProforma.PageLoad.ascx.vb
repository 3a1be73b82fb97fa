' Runs on every load of the pro-forma invoice operations control: it restores the logged-in user
' from session, builds the utility helper and the translation dictionary, then dispatches on the
' "azione" request value to one handler. Most actions take two requests: one without
' confermato=true renders an input or confirmation window, and a later one with it validates the
' posted data and performs the operation. Validators return a message key that is empty on
' success; a non-empty key re-renders the same window and adds a PWWindow carrying that key.
' Creation actions also pass through ControllaBlocchi, which either fills a Hashtable for a check
' window ("controlla") or returns an error key. Any exception inside the dispatch is logged
' against the user, and this method renders nothing further.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports PWKernel
Imports WebWindow

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The "PWLOGIN" session entry is cast directly to StrutturaLogin, so if it is absent Login
        ' is Nothing and the next line receives Nothing. These two statements run before the Try,
        ' so an exception from them is not caught by the Catch below, which itself needs Login and
        ' Utility to log.
        Login = CType(Session.Item("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)

        ' Everything from here is inside one Try. A failure in any handler stops the request at
        ' that point and is only logged, and the page keeps whatever controls were added before
        ' the exception.
        Try
            ' Loads the "application" section of the dictionary for the user's language from the
            ' module's Dictionary folder, mapped to a physical path. Language is then passed to
            ' every PWWindow created below, together with the message key it shows. A failure here
            ' is caught, so no branch runs.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")
            ' Called once per request before the dispatch, so every branch below runs after it.
            InizializzaValori()

            ' Appending "" turns a missing parameter into an empty string before Trim and ToLower
            ' are applied. Action names therefore match regardless of case and surrounding spaces.
            ' An empty or unknown action matches no Case, there is no Case Else, and the method
            ' adds no control.
            Select Case (Request.Item("azione") & "").Trim.ToLower
                Case "modificatarifdogana"
                    ' Here confermato is compared untrimmed and case-sensitively. Only exactly
                    ' "true" runs the update; anything else, including "True" or " true", shows
                    ' the tariff window again.
                    If (Request.Item("confermato") & "") = "true" Then
                        ModificaTarifDogana()
                    Else
                        GeneraWindowModificaTarifDogana()
                    End If
                ' Both action names open the same packaging window for the row.
                Case "visualizzaimballi", "gestisciimballi"
                    GeneraWindowImballiRiga()
                Case "inseriscigruppoimballi"
                    ' The insert runs only when ControllaDatiGruppoImballi returns an empty key
                    ' for the posted data.
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        Dim errore As String = ControllaDatiGruppoImballi()
                        ' Appending "" makes a Nothing result from the validator count as no
                        ' error, so Nothing and "" both lead to the insert.
                        If (errore & "").Trim = "" Then
                            InserisciGruppoImballi()
                        Else
                            ' On a validation failure the group window is rebuilt first and the
                            ' message window is added after it, so the message follows the form in
                            ' Controls. The error key and the current Request are both handed to
                            ' PWWindow.
                            GeneraWindowGruppoImballi()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowGruppoImballi()
                    End If
                ' The group edit uses the same validator as the insert, so an existing group must
                ' meet the same rules as a new one before ModificaGruppoImballi runs.
                Case "modificagruppoimballi"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        Dim errore As String = ControllaDatiGruppoImballi()
                        If (errore & "").Trim = "" Then
                            ModificaGruppoImballi()
                        Else
                            GeneraWindowGruppoImballi()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowGruppoImballi()
                    End If
                ' Group deletion has no validator, and an unconfirmed request falls back to the
                ' row packaging window rather than a dedicated confirmation dialog.
                Case "eliminagruppoimballi"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        EliminaGruppoImballi()
                    Else
                        GeneraWindowImballiRiga()
                    End If
                ' Components use their own validator, ControllaDatiComponenteImballo, with the
                ' same rule that an empty or Nothing message means valid.
                Case "inseriscicomponenteimballo"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        Dim messaggio As String = ControllaDatiComponenteImballo()
                        If (messaggio & "").Trim = "" Then
                            InserisciComponenteImballo()
                        Else
                            GeneraWindowComponenteImballo()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowComponenteImballo()
                    End If
                ' Same validate-then-act shape as the insert, ending in ModificaComponenteImballo.
                Case "modificacomponenteimballo"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        Dim messaggio As String = ControllaDatiComponenteImballo()
                        If (messaggio & "").Trim = "" Then
                            ModificaComponenteImballo()
                        Else
                            GeneraWindowComponenteImballo()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowComponenteImballo()
                    End If
                ' Mirrors the group deletion: an unconfirmed request shows the row packaging
                ' window again.
                Case "eliminacomponenteimballo"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        EliminaComponenteImballo()
                    Else
                        GeneraWindowImballiRiga()
                    End If
                Case "chiudigestisciimballi"
                    ' Closing the packaging window calls ControllaImballiRiga directly, with no
                    ' confirmation step and no window added here.
                    ControllaImballiRiga()
                Case "rigeneradoc"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        RigeneraPDF_FatturaProforma()
                    Else
                        ' Without confirmation only the "dm_rigeneradoc" message window is added.
                        ' RigeneraPDF_FatturaProforma runs only on a later request that carries
                        ' confermato=true.
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_rigeneradoc", Request, "", "", "", "", "", ""))
                    End If
                ' This is the header-based flow shared by the copy and the five creation actions
                ' below: validate the header, then ControllaBlocchi, and perform the operation
                ' only when both return empty. Example: an empty header result followed by an
                ' empty ControllaBlocchi result reaches CopiaFatturaProforma.
                Case "copiafatturaproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        ' Copying reuses the header-edit validator, so a copy must satisfy the
                        ' same header rules as an edit before any blocks are checked.
                        Dim errore As String = ControllaDatiModificaTestataProforma()
                        If errore.Trim = "" Then
                            ' A fresh Hashtable is created for each request and handed to
                            ' ControllaBlocchi, which can fill it because it is a reference type.
                            ' Its contents reach PWWindow only when the result is "controlla".
                            Dim parametriPerController As New Hashtable
                            errore = ControllaBlocchi(parametriPerController)
                            ' "controlla" is a sentinel, not a message key: it selects the
                            ' PWWindow overload that takes the Hashtable. Any other non-empty text
                            ' is shown as a message key. Both outcomes pass "windowtestata" in the
                            ' position where the header-validation failure below passes an empty
                            ' string.
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "windowtestata", "", "", ""))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowtestata", "", "", ""))
                            Else
                                CopiaFatturaProforma()
                            End If
                        Else
                            ' A header validation failure shows its message without
                            ' "windowtestata", unlike the two ControllaBlocchi outcomes above.
                            GeneraWindowDatiTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        'pagina di ritorno all'annullamento dell'operazione
                    Else
                        ' Any confermato value other than "true" or "false", including a missing
                        ' one, opens the header window. For "false", nothing is rendered from this
                        ' method.
                        GeneraWindowDatiTestataProforma()
                    End If

                Case "legadocumentomanuale"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        ' CreaLegameDocumentoManuale reports success as a Boolean. On failure the
                        ' link window is shown again with the fixed key "er_inslegame", not a
                        ' message returned by the function.
                        If CreaLegameDocumentoManuale() Then
                            VaiSchedaFatturaProforma("", "")
                        Else
                            GeneraWindowLegaDocumento("er_inslegame")
                        End If
                    Else
                        ' An empty key means the first display of the link window, with no
                        ' message.
                        GeneraWindowLegaDocumento("")
                    End If

                Case "eliminalegadocumentomanuale"
                    ' Removal runs without confirmation, and no result is checked. Unless it
                    ' throws, the request always moves on to the pro-forma card.
                    EliminaLegameDocumentoManuale()
                    VaiSchedaFatturaProforma("", "")
                Case "calcolalegami"
                    ' CalcolaLegami, the two row-reordering actions and the counter unlock run
                    ' directly, with no confirmation or validation in this method.
                    CalcolaLegami()
                Case "spostainalto"
                    OrdinaRigheSpostaInAlto()
                Case "spostainbasso"
                    OrdinaRigheSpostaInBasso()
                Case "sbloccacontatorefatturaproforma"
                    SbloccaContatoreFatturaProforma()
                Case "informazioni"
                    ' The card's outcome message (ok_, er_ key) after an action.
                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, Request.Item("informazioni") & "", Request, "", "", "", "", "", ""))
                Case "informazionirecordlock"
                    ' The "usercode" value is the lock owner's session id as the link sealed it to this
                    ' browser session; the window opens it.
                    GeneraWindowInformazioniRecordLock(Utility.SessionDecryptData(Session.SessionID, Request("usercode")))
                ' Same header-then-blocks flow as the copy, ending in CreaFatturaProforma.
                Case "creafatturaproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiModificaTestataProforma()
                        If errore.Trim = "" Then
                            Dim parametriPerController As New Hashtable
                            errore = ControllaBlocchi(parametriPerController)
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "windowtestata", "", "", ""))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowtestata", "", "", ""))
                            Else
                                CreaFatturaProforma()
                            End If
                        Else
                            GeneraWindowDatiTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        'pagina di ritorno all'annullamento dell'operazione
                    Else
                        GeneraWindowDatiTestataProforma()
                    End If
                ' Same header-then-blocks flow; only the final step differs, calling
                ' TrasformaAllestimentoInProforma.
                Case "creafatturaproformadaallestimento"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiModificaTestataProforma()
                        If errore.Trim = "" Then
                            Dim parametriPerController As New Hashtable
                            errore = ControllaBlocchi(parametriPerController)
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "windowtestata", "", "", ""))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowtestata", "", "", ""))
                            Else
                                TrasformaAllestimentoInProforma()
                            End If
                        Else
                            GeneraWindowDatiTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        'pagina di ritorno all'annullamento dell'operazione
                    Else
                        GeneraWindowDatiTestataProforma()
                    End If
                ' Same flow again, ending in TrasformaDDTTrasportoInProforma.
                Case "creafatturaproformadaddttrasporto"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiModificaTestataProforma()
                        If errore.Trim = "" Then
                            Dim parametriPerController As New Hashtable
                            errore = ControllaBlocchi(parametriPerController)
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "windowtestata", "", "", ""))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowtestata", "", "", ""))
                            Else
                                TrasformaDDTTrasportoInProforma()
                            End If
                        Else
                            GeneraWindowDatiTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        'pagina di ritorno all'annullamento dell'operazione
                    Else
                        GeneraWindowDatiTestataProforma()
                    End If

                ' Same flow, ending in TrasformaOrdineVenditaInProforma.
                Case "creafatturaproformadaordinevendita"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiModificaTestataProforma()
                        If errore.Trim = "" Then
                            Dim parametriPerController As New Hashtable
                            errore = ControllaBlocchi(parametriPerController)
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "windowtestata", "", "", ""))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowtestata", "", "", ""))
                            Else
                                TrasformaOrdineVenditaInProforma()
                            End If
                        Else
                            GeneraWindowDatiTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        'pagina di ritorno all'annullamento dell'operazione
                    Else
                        GeneraWindowDatiTestataProforma()
                    End If
                ' Same flow, ending in TrasformaOffertaVenditaInProforma.
                Case "creafatturaproformadaoffertavendita"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiModificaTestataProforma()
                        If errore.Trim = "" Then
                            Dim parametriPerController As New Hashtable
                            errore = ControllaBlocchi(parametriPerController)
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "windowtestata", "", "", ""))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowtestata", "", "", ""))
                            Else
                                TrasformaOffertaVenditaInProforma()
                            End If
                        Else
                            GeneraWindowDatiTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        'pagina di ritorno all'annullamento dell'operazione
                    Else
                        GeneraWindowDatiTestataProforma()
                    End If

                ' Editing the header skips ControllaBlocchi, so only the header validator gates
                ' ModificaTestataProforma.
                Case "modificatestataproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiModificaTestataProforma()
                        If errore.Trim = "" Then
                            ModificaTestataProforma()
                        Else
                            GeneraWindowDatiTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowDatiTestataProforma()
                    End If
                ' A row edit runs its validator and then ModificaRigaProforma, with no blocks
                ' check, unlike row insertion below.
                Case "modificarigaproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiModificaRigaProforma()
                        If (errore & "").Trim = "" Then
                            ModificaRigaProforma()
                        Else
                            GeneraWindowRigaFatturaProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowRigaFatturaProforma()
                    End If
                Case "inseriscirigaliberaproforma"
                    ' The obsolescence check runs on every request for this action, including the
                    ' first unconfirmed display, and its result gates the confirmed path.
                    Dim errore As String = ControllaDatiObsolescenzaProdotto()
                    ' Both conditions must hold: confermato is exactly "true" and there is no
                    ' obsolescence error. Example: a confirmed request that gets
                    ' "at_prodottoobsoleto" skips the insertion and falls to the Else, which shows
                    ' the row window and the obsolete-product window together.
                    If (Request.Item("confermato") & "") = "true" AndAlso errore = "" Then
                        errore = ControllaDatiInserisciRigaProforma()
                        If (errore & "").Trim = "" Then
                            Dim parametriPerController As New Hashtable
                            ' The blocks outcomes appear over the row window with
                            ' "windowrigafatturaproforma" in the position the header flows fill
                            ' with "windowtestata".
                            errore = ControllaBlocchi(parametriPerController)
                            If errore = "controlla" Then
                                GeneraWindowRigaFatturaProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "windowrigafatturaproforma", "", "", ""))
                            ElseIf errore <> "" Then
                                GeneraWindowRigaFatturaProforma()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowrigafatturaproforma", "", "", ""))
                            Else
                                InserisciRigaLiberaProforma()
                            End If
                        Else
                            GeneraWindowRigaFatturaProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        ' This point is reached on first display or when the obsolescence check
                        ' failed. Only "at_prodottoobsoleto" adds the extra window; any other
                        ' non-empty result shows the row window with no message.
                        If errore = "at_prodottoobsoleto" Then
                            GeneraWindowRigaFatturaProforma()
                            GeneraWindowProdottoObsoleto()
                        Else
                            GeneraWindowRigaFatturaProforma()
                        End If
                    End If

                Case "eliminarigaproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        EliminaRigaProforma()
                    Else
                        ' Row deletion asks first with the "dm_eliminariga" message window, and
                        ' EliminaRigaProforma runs only on a confirmed request.
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_eliminariga", Request, "", "", "", "", "", ""))
                    End If
                Case "inseriscirigafatturadaordine"
                    ' There is no confirmation or validation step for this action: only
                    ' ControllaBlocchi gates InserisciRigaFatturaDaOrdine. Its windows are added
                    ' without a base window and without a window identifier.
                    Dim parametriPerController As New Hashtable
                    Dim errore As String = ControllaBlocchi(parametriPerController)
                    If errore = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, parametriPerController, Request, "", "", "", "", "", ""))
                    ElseIf errore <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                    Else
                        InserisciRigaFatturaDaOrdine()
                    End If
                Case "inseriscinotatestataproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiNotaTestataProforma()
                        ' The plain = "" comparison treats a Nothing result as equal to "", so
                        ' Nothing also lets the note be inserted.
                        If errore = "" Then
                            InserisciNotaTestataProforma()
                        Else
                            GeneraWindowOperazioniNoteTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowOperazioniNoteTestataProforma()
                    End If
                Case "modificanotatestataproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiNotaTestataProforma()
                        ' Same check as the insert, gating ModificaNotaTestataProforma.
                        If errore = "" Then
                            ModificaNotaTestataProforma()
                        Else
                            GeneraWindowOperazioniNoteTestataProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowOperazioniNoteTestataProforma()
                    End If
                Case "eliminanotatestataproforma"
                    ' Three-way handling: "true" deletes, "false" returns to the card, and any
                    ' other value shows the delete confirmation window.
                    If (Request.Item("confermato") & "") = "true" Then
                        EliminaNotaTestataProforma()
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        VaiSchedaFatturaProforma("", "")
                    Else
                        GeneraWindowEliminaNotaTestataProforma()
                    End If
                Case "gestiscinoterigaproforma"
                    ' Managing and viewing row notes open the same notes window. Inserting and
                    ' deleting a row note run without confirmation, while editing one needs it.
                    GeneraWindowNoteRigaProforma()
                Case "inseriscinotarigaproforma"
                    InserisciNotaRigaProforma()
                Case "modificanotarigaproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        ModificaNotaRigaProforma()
                    Else
                        GeneraWindowNoteRigaProforma()
                    End If
                Case "eliminanotarigaproforma"
                    EliminaNotaRigaProforma()
                Case "visualizzanoterigaproforma"
                    GeneraWindowNoteRigaProforma()
                Case "inserisciallegatoproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        ' Attachments are checked twice. ControllaAllegaDocumento validates the
                        ' request, then InserisciAllegato returns its own error key. Either
                        ' non-empty key reshows the attachments window with that message, and only
                        ' two empty results lead to the card.
                        Dim errore As String = ControllaAllegaDocumento()
                        If errore <> "" Then
                            GeneraWindowOperazioniAllegati()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        Else
                            errore = InserisciAllegato()
                            If errore <> "" Then
                                GeneraWindowOperazioniAllegati()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                            Else
                                VaiSchedaFatturaProforma("", "")
                            End If
                        End If
                    Else
                        GeneraWindowOperazioniAllegati()
                    End If
                Case "modificaallegatoproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        ' Same two-stage check, with ModificaAllegato as the second stage.
                        Dim errore As String = ControllaAllegaDocumento()
                        If errore <> "" Then
                            GeneraWindowOperazioniAllegati()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        Else
                            errore = ModificaAllegato()
                            If errore <> "" Then
                                GeneraWindowOperazioniAllegati()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                            Else
                                VaiSchedaFatturaProforma("", "")
                            End If
                        End If
                    Else
                        GeneraWindowOperazioniAllegati()
                    End If
                Case "eliminaallegatoproforma"
                    ' Deleting an attachment, viewing it and opening the archived PDF all run
                    ' directly, without confirmation.
                    EliminaAllegato()
                Case "visualizzaallegatoproforma"
                    VisualizzaAllegato()
                Case "docarchiviatopdf"
                    DocArchiviatoPDF()
                Case "archiviadocfirmato"
                    ' The signed document is archived only on confirmation; otherwise its
                    ' archiving window is shown.
                    If (Request.Item("confermato") & "") = "true" Then
                        ArchiviaDocFirmato()
                    Else
                        GeneraWindowArchiviaDocFirmato()
                    End If
                Case "anteprimapdf"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        AnteprimaPdfFattura()
                    Else
                        ' When the request is not confirmed, the print-options window comes first
                        ' only if the company parameters contain MODALITASTAMPA with one
                        ' particular value after trimming. ContainsKey guards the lookup. With any
                        ' other value or no entry, the preview runs at once, as on a confirmed
                        ' request.
                        If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "ZALTAREN" Then
                            GeneraWindowOpzioniStampaFattura()
                        Else
                            AnteprimaPdfFattura()
                        End If
                    End If
                Case "archiviapdf"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        ' Same gating as the preview, applied to archiving the PDF.
                        ArchiviaPdfFattura()
                    Else
                        If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "ZALTAREN" Then
                            GeneraWindowOpzioniStampaFattura()
                        Else
                            ArchiviaPdfFattura()
                        End If
                    End If
                Case "archiviapdfinviamail"
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        ' Same gating, applied to archiving and sending by mail.
                        ArchiviaPdfInviaMailFattura()
                    Else
                        If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "ZALTAREN" Then
                            GeneraWindowOpzioniStampaFattura()
                        Else
                            ArchiviaPdfInviaMailFattura()
                        End If
                    End If
                Case "inviamail"
                    ' Sending mail on its own has no confirmation or print-options step.
                    InviaMailFattura()
                Case "annullafatturaproforma"
                    ' Same three-way confermato handling as the header note deletion, with
                    ' EliminaFatturaProforma on "true".
                    If (Request.Item("confermato") & "") = "true" Then
                        EliminaFatturaProforma()
                    ElseIf (Request.Item("confermato") & "") = "false" Then
                        VaiSchedaFatturaProforma("", "")
                    Else
                        GeneraWindowEliminaFatturaProforma()
                    End If
                Case "gestionescadenzefat"
                    ' The due-date window opens directly. Inserting a due date goes through
                    ' ControllaDatiInsScadenzaFat, while deleting one below runs without
                    ' confirmation.
                    GeneraWindowScadenzeFat()
                Case "inserisciscadenzafat"
                    If (Request.Item("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiInsScadenzaFat()
                        ' As elsewhere, appending "" lets a Nothing validator result count as
                        ' valid.
                        If (errore & "").Trim = "" Then
                            InserisciScadenzaFat()
                        Else
                            GeneraWindowInserisciScadenzaFat()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowInserisciScadenzaFat()
                    End If
                Case "eliminascadenzafat"
                    EliminaScadenzaFat()
                Case "gestiscireferenze"
                    ' Here confermato carries the operation name instead of "true". "inserisci"
                    ' and "modifica" both pass ControllaDatiReferenza first, "elimina" deletes
                    ' without validation, and any other value opens the references window.
                    If (Request.Item("confermato") & "").Trim = "inserisci" Then
                        Dim errore As String = ControllaDatiReferenza()
                        If errore = "" Then
                            InserisciReferenza()
                        Else
                            GeneraWindowOperazioniReferenze()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "").Trim = "modifica" Then
                        Dim errore As String = ControllaDatiReferenza()
                        If errore = "" Then
                            ModificaReferenza()
                        Else
                            GeneraWindowOperazioniReferenze()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    ElseIf (Request.Item("confermato") & "").Trim = "elimina" Then
                        EliminaReferenza()
                    Else
                        GeneraWindowOperazioniReferenze()
                    End If
                Case "preparazioneproforma"
                    If (Request.Item("confermato") & "") = "true" Then
                        ' Preparation runs only when ControllaDatiPreparazioneProforma returns
                        ' empty; otherwise the preparation window is rebuilt with the message over
                        ' it.
                        Dim errore As String = ControllaDatiPreparazioneProforma()
                        If errore.Trim = "" Then
                            PreparazioneFattura()
                        Else
                            GeneraWindowPreparazioneProforma()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowPreparazioneProforma()
                    End If
                Case "modificapesicolli"
                    If (Request.Item("confermato") & "") = "true" Then
                        ' ModificaPesiColli is gated by its own validator. A failure reshows the
                        ' same window with the message.
                        Dim messaggio As String = ControllaDatiModificaPesiColli()
                        If (messaggio & "").Trim = "" Then
                            ModificaPesiColli()
                        Else
                            GeneraWindowModificaPesiColli()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowModificaPesiColli()
                    End If
                Case "modificadescrizioneriga"
                    If (Request.Item("confermato") & "") = "true" Then
                        ' ModificaDescrizioneRiga runs on confirmation with no validator in this
                        ' method.
                        ModificaDescrizioneRiga()
                    Else
                        GeneraWindowModificaDescrizione()
                    End If
                Case "modificadescrizionerigaintransito"
                    If (Request.Item("confermato") & "") = "true" Then
                    Else
                        GeneraWindowModificaDescrizione()
                    End If
                Case "revisionefattura"
                    ' A confirmed request runs RevisioneFattura. Otherwise
                    ' GeneraWindowRevisioneOrdine supplies the window.
                    If (Request.Item("confermato") & "").Trim = "true" Then
                        RevisioneFattura()
                    Else
                        GeneraWindowRevisioneOrdine()
                    End If
                Case "generaxlstestateproforma"
                    ' The two spreadsheet exports run directly, with no parameters checked here.
                    GeneraXLSTestataFatture()
                Case "generaxlsrigheproforma"
                    GeneraXLSRigheFatture()
                Case "richiestapassaggioascheda"
                    ' The offer unlock runs whenever chiaveofferta is non-blank, before and
                    ' independently of confermato. An unconfirmed request with that key therefore
                    ' still attempts the unlock.
                    If (Request.Item("chiaveofferta") & "").Trim <> "" Then
                        ' A False result throws with the key "er_SbloccaRecordOffertaVendita". The
                        ' Catch below logs it, and the move to the card is skipped.
                        If FunzioniOfferteVendita.SbloccaRecordOffertaVendita(False, "SessionID") = False Then
                            Throw New Exception("er_SbloccaRecordOffertaVendita")
                        End If
                    End If
                    If (Request.Item("confermato") & "") = "true" Then
                        ' The invoice key is taken straight from the "chiavefattura" parameter as
                        ' the second argument, whereas the other callers pass two empty strings.
                        VaiSchedaFatturaProforma("", Request.Item("chiavefattura"))
                    End If
            End Select
        Catch ex As Exception
            ' Every exception from the dispatch ends here. It is logged with the user taken from
            ' Login, and the method returns without adding an error window.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
