' Routes each request for sales-invoice operations to a branch chosen by the trimmed, lower-cased
' azione parameter. The session login, the helper object, the dictionary and InizializzaValori are
' set up in that order before dispatch, because the windows built later take Login, Language and
' ListaFunzioni. Inside a branch, request flags such as confermato decide between building a
' dialog, running a Controlla check that returns a message key, asking a follow-up question whose
' answer posts back another flag, and calling the member that performs the operation. An optional
' informazioni window is appended last, and exceptions raised inside the Try are logged with the
' user taken from Login.
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports System.Math
Imports System.Globalization
Imports System.Web.UI
Imports WebWindow

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Dispatches on the azione parameter. Most actions take more than one post. Without confermato
    ''' the dialog is built. With confermato=true the input is checked and the operation runs.
    ''' Further flags (confermato2, confermato3, confermatoscpag, confermatolotto, confermatomese,
    ''' confermatoprop) carry the answers to follow-up questions. When a check fails, the dialog is
    ''' rebuilt and the message window is added after it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These two lines run before the Try, so an exception from a missing session or from the
        ' TelnoVan constructor is not logged by the Catch below. The Catch also reads
        ' Login.Utente, so it relies on Login being set here.
        Login = Session("PWLOGIN")
        ' Utility has three jobs in this method. It loads the dictionary, it decrypts usercode
        ' with the session id for informazionirecordlock, and it writes the log record in the
        ' Catch. For that reason it must be assigned before the Try opens, and replacing it later
        ' in the request would change which object logs the error.
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ' Every window built below takes Language, so the dictionary must load before the
            ' Select.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")
            ' InizializzaValori runs once per request, after Language is loaded and before the
            ' Select. Every branch below therefore runs with it already done, whichever action was
            ' requested, including actions that only call one member directly.
            InizializzaValori()
            ' The action name is trimmed and lowered before matching, so "ModificaRiga " selects
            ' "modificariga". Appending "" turns a missing parameter into an empty string. That
            ' matches no Case and renders nothing except a possible informazioni window.
            Select Case (Request("azione") & "").Trim().ToLower()
                ' Credit note from a complaint, in two posts. The first post runs the lock check
                ' and then opens the header dialog. The confirmed post checks the header, then the
                ' payment discount, and then calls CreaNotaAccreditoDaReclamo. Neither post checks
                ' line values, unlike the credit note from a commercial return further below.
                Case "creanotacdareclamo"
                    ' In Visual Basic & binds tighter than =, so this reads (Request("confermato")
                    ' & "") = "true". The comparison is case-sensitive and untrimmed in this form,
                    ' so "True" or " true" falls to the first-display branch. The same form recurs
                    ' throughout this Select.
                    If Request("confermato") & "" = "true" Then
                        Dim tmp As String
                        ' ControllaDatiModificaTestata returns a message key. The result is
                        ' trimmed before the test, so a blank result counts as success in the same
                        ' way as an empty one. Any other text is shown after the rebuilt header
                        ' dialog.
                        tmp = ControllaDatiModificaTestata()
                        If tmp.Trim() = "" Then
                            ' The discount result is compared without Trim. A result made only of
                            ' spaces therefore counts as a message and leads to the
                            ' dm_scontopagamento question rather than straight to creation. A
                            ' Nothing result compares equal to "" in Visual Basic, so it counts as
                            ' no message.
                            tmp = ControllaScontoPagamentoDefault()
                            If tmp = "" Then
                                ' The lock check ran only before the header dialog opened. The
                                ' confirmed post goes from header validation straight to the
                                ' discount check.
                                CreaNotaAccreditoDaReclamo()
                            Else
                                ' This flag is trimmed, so " true" is accepted here, while the
                                ' outer confermato test on this path needs the exact text "true".
                                ' Without a matching answer, the question window is added and the
                                ' credit note is not created on this post.
                                If (Request("confermatoscpag") & "").Trim() = "true" Then
                                    CreaNotaAccreditoDaReclamo()
                                Else
                                    ' The payment discount question posts back with
                                    ' confermatoscpag, and only "true" continues. On that post
                                    ' ControllaScontoPagamentoDefault runs again and still returns
                                    ' text, so the answer is what lets the operation through.
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false"))
                                End If
                            End If
                        Else
                            ' The dialog is rebuilt before the message window is added, so the
                            ' message follows it in the control collection.
                            GeneraWindowDatiTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        Dim dcBlocchi As New Hashtable
                        ' ControllaBlocchi has three outcomes, used the same way everywhere below.
                        ' "controlla" hands the Hashtable it filled to the window. Any other
                        ' non-empty text is a dictionary key for a message window. An empty string
                        ' lets the operation go ahead.
                        Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                        ' A "controlla" lock result is shown through the PWWindow call that takes
                        ' the Hashtable instead of a message key. The header dialog is not built
                        ' on this post, so the first step ends with the lock window alone.
                        If strBlocchi = "controlla" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                        ElseIf strBlocchi <> "" Then
                            ' A lock message other than "controlla" is passed as text. As with the
                            ' table, this post ends without the header dialog, and the credit note
                            ' flow does not move on.
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                        Else
                            ' Only an empty lock result opens the header dialog on the first post,
                            ' so reaching the confirmed step requires the lock check to have
                            ' passed once before.
                            GeneraWindowDatiTestata()
                        End If
                    End If
                ' The lock check guards the recalculation, and there is no separate confirmation
                ' step.
                Case "riproporzionaspese"
                    Dim dcBlocchi As New Hashtable
                    Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                    If strBlocchi = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                    ElseIf strBlocchi <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                    Else
                        ' RiproprozionaSpese runs on the same request that passed the lock check.
                        ' No dialog or confermato flag comes between the check and the
                        ' recalculation, so a repeated request recalculates again.
                        RiproprozionaSpese()
                    End If
                Case "riproporzionaspeseintransito"
                    ' The in-transit recalculation has neither a lock check nor a confirmation
                    ' step. It runs as soon as the action name matches, which sets it apart from
                    ' riproporzionaspese just above.
                    RiproprozionaSpeseInTransito()
                Case "gestionecommesse"
                    ' Without & "", a missing confermato is Nothing, which compares as an empty
                    ' string, so the commesse dialog opens.
                    If Request("confermato") = "true" Then
                        Dim tmp As String
                        ' ControllaDatiModificaCommesse returns a message key. Because it is
                        ' trimmed before the test, a blank result counts as success and lets
                        ' ModificaCommesseRigheMassivo run.
                        tmp = ControllaDatiModificaCommesse()
                        If tmp.Trim() = "" Then
                            ModificaCommesseRigheMassivo()
                        Else
                            ' On failure the commesse window is rebuilt first and the message is
                            ' added after it, so both are in the control collection on the same
                            ' response.
                            GeneraWindowGestisciCommesse()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowGestisciCommesse()
                    End If
                Case "eliminarateorisconto"
                    ' Any confermato other than exactly "true", including "false" or " true",
                    ' shows the dm_eliminarateorisconto question again. This action has no
                    ' separate cancel branch, unlike eliminarigafattura or annullafattura.
                    If (Request("confermato") & "") = "true" Then
                        EliminaRateoRisconto()
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_eliminarateorisconto", Request))
                    End If
                Case "gestionerateorisconto"
                    ' numFattCed starts at 0. It is handed to ControllaDatiRateoRisconto and then
                    ' passed to the message window as its argument.
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim tmp As String
                        Dim numFattCed As Integer = 0
                        tmp = ControllaDatiRateoRisconto(numFattCed)
                        If tmp.Trim() = "" Then
                            ' GestioneRateoRisconto runs only when the check result trims to
                            ' empty. Any other result rebuilds the rateo window and passes
                            ' numFattCed along with the message.
                            GestioneRateoRisconto()
                        Else
                            GeneraWindowRateoRisconto()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, numFattCed))
                        End If
                    Else
                        GeneraWindowRateoRisconto()
                    End If
                Case "gestiscicontabilita"
                    ' This action trims confermato, so " true" is accepted. On a validation
                    ' failure GeneraWindowSistemaContabilita is rebuilt before the message window,
                    ' and SistemaDatiContabilita is not called.
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiSistContabilita()
                        If tmp.Trim() = "" Then
                            SistemaDatiContabilita()
                        Else
                            GeneraWindowSistemaContabilita()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowSistemaContabilita()
                    End If
                Case "visualizzacontabilitaanalitica"
                    ' Viewing builds the analytic accounting window with no check. It is the same
                    ' window that gestiscicontabilitaanalitica shows on its first post and after a
                    ' failed check.
                    GeneraWindowSistemaContabilitaAnalitica()
                Case "gestiscicontabilitaanalitica"
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiSistContabilitaAnalitica()
                        If tmp.Trim() = "" Then
                            ' SistemaDatiContabilitaAnalitica runs only after
                            ' ControllaDatiSistContabilitaAnalitica returns a result that trims to
                            ' empty.
                            SistemaDatiContabilitaAnalitica()
                        Else
                            GeneraWindowSistemaContabilitaAnalitica()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowSistemaContabilitaAnalitica()
                    End If
                Case "modificarigafatturadaticoge"
                    ' This case uses the untrimmed form, so confermato must be exactly "true" for
                    ' ControllaDatiModificaRigaDatiCoge to run. Any other value, including a
                    ' missing one, opens GeneraWindowModificaRigaDatiCoge.
                    If Request("confermato") & "" = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiModificaRigaDatiCoge()
                        If tmp.Trim() = "" Then
                            ModificaRigaDatiCoge()
                        Else
                            GeneraWindowModificaRigaDatiCoge()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowModificaRigaDatiCoge()
                    End If
                Case "settaritenuta"
                    If (Request("confermato") & "").Trim() = "true" Then
                        ' SettaRitenutaSuRighe has no Controlla step in front of it. A post whose
                        ' trimmed confermato is "true" calls it directly, and any other value
                        ' opens GeneraWindowRitenute.
                        SettaRitenutaSuRighe()
                    Else
                        GeneraWindowRitenute()
                    End If
                Case "ricalcolascadauto"
                    ' RicalcolaScadAuto runs directly, with no confirmation flag and no lock
                    ' check, so each request for this action runs it.
                    RicalcolaScadAuto()
                Case "creawindowcheckval"
                    ' GeneraWindowFatturazione_ElencoNoPrezzi is built directly for this action,
                    ' without any check.
                    GeneraWindowFatturazione_ElencoNoPrezzi()

                ' The two paths check in different orders. First display checks for an empty
                ' invoice, then locks, then line values. The confirmed post checks the header,
                ' then the payment discount, then line values again.
                Case "creanotaaccreditodaresocommerciale"
                    If Request("confermato") & "" = "true" Then
                        Dim tmp, strValore As String
                        ' On the confirmed post the header is checked first. A failure here skips
                        ' both the discount check and the line value check, and the header dialog
                        ' is rebuilt with the message.
                        tmp = ControllaDatiModificaTestata()
                        If tmp.Trim() = "" Then
                            tmp = ControllaScontoPagamentoDefault()
                            If tmp = "" Then
                                ' strValore is reset before it is handed to
                                ' ControllaDatiValoreRiga and then passed to the message window as
                                ' its extra argument.
                                strValore = ""
                                ' Line values are checked after the discount check passes. A
                                ' failure rebuilds the header dialog and shows tmp with strValore
                                ' as the extra argument, so the confirmed step can still stop on
                                ' line values even after the first display passed them.
                                tmp = ControllaDatiValoreRiga(strValore)
                                If tmp.Trim() = "" Then
                                    CreaNotaAccreditoDaResoComm()
                                Else
                                    GeneraWindowDatiTestata()
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, strValore))
                                End If
                            Else
                                ' When the discount question was answered "true", the line values
                                ' are still checked before CreaNotaAccreditoDaResoComm runs.
                                ' Accepting the discount therefore does not bypass that check.
                                If (Request("confermatoscpag") & "").Trim() = "true" Then
                                    Dim swValore As String
                                    swValore = ""
                                    tmp = ControllaDatiValoreRiga(swValore)
                                    If tmp.Trim() = "" Then
                                        CreaNotaAccreditoDaResoComm()
                                    Else
                                        GeneraWindowDatiTestata()
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, swValore))
                                    End If
                                Else
                                    ' Without an accepted discount answer, only the question
                                    ' window is added. No header dialog is rebuilt behind it, and
                                    ' the credit note is not created on this post.
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false"))
                                End If
                            End If
                        Else
                            GeneraWindowDatiTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        Dim valore As String
                        'Devo controllare se la fattura prevede delle righe valorizzate 
                        valore = ControllaDatiCreaNCDaResoVuota()
                        ' OrElse stops at the first true test. Either an invoice with valued lines
                        ' or a confirmed empty invoice moves on to the lock check.
                        If valore.Trim() = "" OrElse Request("fatturavuota") & "" = "true" Then
                            Dim dcBlocchi As New Hashtable
                            Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                            If strBlocchi = "controlla" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                            ElseIf strBlocchi <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                            Else
                                Dim swValore As String
                                swValore = ""
                                ' After the lock check passes, line values are checked before the
                                ' header dialog opens. A failing check shows only its message,
                                ' with swValore as argument, and no header dialog.
                                valore = ControllaDatiValoreRiga(swValore)
                                If valore.Trim() = "" Then
                                    GeneraWindowDatiTestata()
                                Else
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, valore, Request, swValore))
                                End If
                            End If
                        Else
                            ' Without a blank check result or fatturavuota=true, the empty-invoice
                            ' confirmation is shown, and neither the lock check nor the line value
                            ' check runs on this post.
                            GeneraWindowConfermaFatturaVuota()
                        End If
                    End If
                Case "fattelettronica"
                    If Request("confermato") & "" = "true" Then
                        Dim errore As String
                        Dim listachiavi As ArrayList = New ArrayList
                        ' The comma list is trimmed as a whole, not per key. "12, 15" gives "12"
                        ' and " 15". A missing parameter gives a single empty key, because
                        ' splitting an empty string returns one empty element.
                        Dim chiavi As String() = (Request("listachiavi") & "").Trim().Split(","c)
                        For Each chiave As String In chiavi
                            listachiavi.Add(chiave)
                        Next
                        ' ControllaFatturazioneElettronica runs on each confirmed post, including
                        ' those carrying confermato2 or confermato3, so a follow-up answer cannot
                        ' skip it.
                        errore = ControllaFatturazioneElettronica()
                        If errore <> "" Then
                            ' A failed check shows only the message window. No dialog is rebuilt
                            ' beneath it, and neither the element check nor the stamp check runs.
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        Else
                            ' confermato2 has three states. "true" means the user forced the
                            ' flagged elements. "false" means dm_forzaelementi was declined, and
                            ' nothing further is rendered. No value runs
                            ' ControlloElementiFatturazioneElettronica first.
                            If Request("confermato2") & "" = "true" Then
                                ' confermato3 set to "true" skips the virtual stamp check
                                ' entirely. Otherwise ControlloFatturePerAppBolloVirt chooses
                                ' between going ahead (Vero), showing the stamp window (Falso) and
                                ' showing a message window (Errore).
                                If Request("confermato3") & "" = "true" Then
                                    FatturazioneElettronica()
                                Else
                                    ' This call selects invoices by the explicit key list in
                                    ' listachiavifatt. The date-range variant below selects by
                                    ' dates and escludigiatrasferite instead.
                                    Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("listachiavifatt") & "").Trim())
                                        Case stResult.Vero
                                            FatturazioneElettronica()
                                        Case stResult.Falso
                                            GeneraWindowAppBolloVirt()
                                        Case stResult.Errore
                                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request))
                                    End Select
                                End If
                            Else
                                ' Not has lower precedence than = in Visual Basic, and & binds
                                ' tighter than both, so this reads Not ((confermato2 & "") =
                                ' "false"). A missing confermato2 passes, while "false" renders
                                ' nothing.
                                If Not Request("confermato2") & "" = "false" Then
                                    ' The text returned here is checked after trimming. Non-blank
                                    ' text becomes the argument of dm_forzaelementi, and the
                                    ' window's two answers append &confermato2=true or
                                    ' &confermato2=false.
                                    Dim elementi As String = ControlloElementiFatturazioneElettronica()
                                    If (elementi & "").Trim() <> "" Then
                                        Dim altro As String = ""
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_forzaelementi", Request, elementi, "", "", "&confermato2=true", "&confermato2=false"))
                                    Else
                                        ' With nothing to force, the stamp answer is still
                                        ' honoured. A post carrying confermato3=true but no
                                        ' confermato2 goes straight to FatturazioneElettronica
                                        ' without the stamp check.
                                        If Request("confermato3") & "" = "true" Then
                                            FatturazioneElettronica()
                                        Else
                                            ' This is the same stamp check as the forced branch
                                            ' above, selecting by the key list in listachiavifatt.
                                            Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("listachiavifatt") & "").Trim())
                                                Case stResult.Vero
                                                    FatturazioneElettronica()
                                                Case stResult.Falso
                                                    GeneraWindowAppBolloVirt()
                                                Case stResult.Errore
                                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request))
                                            End Select
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A confermato of "false" is a cancelled first dialog, and nothing is
                        ' rendered.
                        If Not Request("confermato") & "" = "false" Then
                            ' Any confermato other than "true" or "false", including a missing
                            ' one, shows dm_fatturazioneelettronica as the starting question.
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_fatturazioneelettronica", Request))
                        End If
                    End If
                Case "fattelettronicadaa"
                    ' The date-range variant follows the same sequence: the electronic invoicing
                    ' check, then the forced elements, then the stamp check. It does not build a
                    ' key list from listachiavi.
                    If Request("confermato") & "" = "true" Then
                        Dim errore As String
                        errore = ControllaFatturazioneElettronica()
                        If errore <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        Else
                            If Request("confermato2") & "" = "true" Then
                                If Request("confermato3") & "" = "true" Then
                                    FatturazioneElettronica()
                                Else
                                    ' No key list is passed here. The invoices come from the
                                    ' datafatturada and datafatturaa range, with
                                    ' escludigiatrasferite in the third slot.
                                    Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), "", (Request("escludigiatrasferite") & "").Trim(), Request("datafatturada"), Request("datafatturaa"))
                                        Case stResult.Vero
                                            FatturazioneElettronica()
                                        Case stResult.Falso
                                            GeneraWindowAppBolloVirt()
                                        Case stResult.Errore
                                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request))
                                    End Select
                                End If
                            Else
                                ' Same reading as in fattelettronica: a missing confermato2 runs
                                ' the element check, and "false" ends the request with nothing
                                ' rendered.
                                If Not Request("confermato2") & "" = "false" Then
                                    Dim elementi As String = ControlloElementiFatturazioneElettronica()
                                    If (elementi & "").Trim() <> "" Then
                                        Dim altro As String = ""
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_forzaelementi", Request, elementi, "", "", "&confermato2=true", "&confermato2=false"))

                                    Else
                                        If Request("confermato3") & "" = "true" Then
                                            FatturazioneElettronica()
                                        Else
                                            Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), "", (Request("escludigiatrasferite") & "").Trim(), Request("datafatturada"), Request("datafatturaa"))
                                                Case stResult.Vero
                                                    FatturazioneElettronica()
                                                Case stResult.Falso
                                                    GeneraWindowAppBolloVirt()
                                                Case stResult.Errore
                                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, errore, Request))
                                            End Select
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        If Not Request("confermato") & "" = "false" Then
                            ' The first display of the range variant builds
                            ' GeneraWindowFatturazioneElettronicaDaA instead of a single question
                            ' window. A cancelled "false" renders nothing.
                            GeneraWindowFatturazioneElettronicaDaA()
                        End If
                    End If
                Case "rigeneradoc"
                    ' Regeneration checks locks only on the confirmed post. The first post shows
                    ' dm_rigeneradoc without looking at locks, so a lock can still stop the
                    ' request after the user has confirmed.
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim dcBlocchi As New Hashtable
                        Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                        If strBlocchi = "controlla" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                        ElseIf strBlocchi <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                        Else
                            ' The PDF is regenerated before VaiSchedaFattura runs, and only after
                            ' the lock check passed.
                            RigeneraPDF_Fattura()
                            VaiSchedaFattura()
                        End If
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_rigeneradoc", Request))
                    End If
                Case "creafatturadaallestimento"
                    ' This action uses the untrimmed confermato test, so only exactly "true"
                    ' reaches the header, lock and discount checks.
                    If Request("confermato") & "" = "true" Then
                        Dim tmp As String
                        Dim blocchi As Hashtable
                        ' Header data are checked first, then locks, then the payment discount. A
                        ' locked document never reaches the discount question.
                        tmp = ControllaDatiModificaTestata()
                        If tmp.Trim() = "" Then
                            blocchi = New Hashtable
                            ' A fresh Hashtable is created for the lock check. Both lock outcomes
                            ' show their window without rebuilding the header dialog, unlike a
                            ' header failure, which rebuilds it.
                            tmp = ControllaBlocchi(blocchi)
                            If tmp = "controlla" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                            ElseIf tmp <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                            Else
                                tmp = ControllaScontoPagamentoDefault()
                                If tmp = "" Then
                                    ' CreaFatturaDaAllestimento runs when the discount check
                                    ' returns an exact empty string, or when the question was
                                    ' answered "true" after trimming.
                                    CreaFatturaDaAllestimento()
                                Else
                                    If (Request("confermatoscpag") & "").Trim() = "true" Then
                                        CreaFatturaDaAllestimento()
                                    Else
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false"))
                                    End If
                                End If
                            End If
                        Else
                            GeneraWindowDatiTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        ' Before the header dialog opens, the line values are checked. A failure
                        ' shows the message with valore as its argument.
                        Dim valore As String = ""
                        Dim tmp As String = ControllaDatiValoreRiga(valore)
                        If tmp.Trim() = "" Then
                            GeneraWindowDatiTestata()
                        Else
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, valore))
                        End If
                    End If
                Case "legadocumentomanuale"
                    If (Request("confermato") & "").Trim() = "true" Then
                        ' CreaLegameDocumentoManuale reports failure as False. The link dialog
                        ' then reopens with er_inslegame instead of moving to the invoice card.
                        If CreaLegameDocumentoManuale() Then
                            VaiSchedaFattura()
                        Else
                            ' A failed link creation reopens the same dialog with er_inslegame as
                            ' its argument, while the first post calls GeneraWindowLegaDocumento
                            ' with no argument.
                            GeneraWindowLegaDocumento("er_inslegame")
                        End If
                    Else
                        GeneraWindowLegaDocumento()
                    End If
                Case "calcolalegami"
                    ' CalcolaLegami runs directly, with no confirmation and no lock check.
                    CalcolaLegami()
                Case "eliminalegadocumentomanuale"
                    ' The manual link is removed with no confirmation step, and the invoice card
                    ' follows straight after on the same request.
                    EliminaLegameDocumentoManuale()
                    VaiSchedaFattura()
                Case "spostainalto"
                    ' OrdinaRigheSpostaInAlto and OrdinaRigheSpostaInBasso run directly, with no
                    ' lock check or confirmation, so each request moves the row once.
                    OrdinaRigheSpostaInAlto()
                Case "spostainbasso"
                    OrdinaRigheSpostaInBasso()
                Case "visualizzaimballi"
                    ' Viewing and managing packaging build the same window.
                    GeneraWindowImballiRiga()
                Case "gestisciimballi"
                    GeneraWindowImballiRiga()
                Case "inseriscigruppoimballi"
                    ' Group insertion and group update share ControllaDatiGruppoImballi and
                    ' GeneraWindowGruppoImballi. They differ only in the member called after a
                    ' passing check.
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiGruppoImballi()
                        ' Appending "" lets a Nothing result count as success instead of throwing
                        ' on Trim. The same guard appears in the component branches below.
                        If (tmp & "").Trim() = "" Then
                            InserisciGruppoImballi()
                        Else
                            GeneraWindowGruppoImballi()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowGruppoImballi()
                    End If
                Case "modificagruppoimballi"
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiGruppoImballi()
                        If (tmp & "").Trim() = "" Then
                            ModificaGruppoImballi()
                        Else
                            GeneraWindowGruppoImballi()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowGruppoImballi()
                    End If
                ' Without confirmation the packaging window is simply shown again.
                Case "eliminagruppoimballi"
                    If (Request("confermato") & "").Trim() = "true" Then
                        EliminaGruppoImballi()
                    Else
                        GeneraWindowImballiRiga()
                    End If
                Case "inseriscicomponenteimballo"
                    ' Component insertion and update mirror the group pair, using
                    ' ControllaDatiComponenteImballo and GeneraWindowComponenteImballo for the
                    ' check and the rebuilt dialog.
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiComponenteImballo()
                        If (tmp & "").Trim() = "" Then
                            InserisciComponenteImballo()
                        Else
                            GeneraWindowComponenteImballo()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowComponenteImballo()
                    End If
                Case "modificacomponenteimballo"
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiComponenteImballo()
                        If (tmp & "").Trim() = "" Then
                            ModificaComponenteImballo()
                        Else
                            GeneraWindowComponenteImballo()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowComponenteImballo()
                    End If
                Case "eliminacomponenteimballo"
                    If (Request("confermato") & "").Trim() = "true" Then
                        ' Component deletion, like group deletion, falls back to the packaging
                        ' window when confermato does not trim to "true".
                        EliminaComponenteImballo()
                    Else
                        GeneraWindowImballiRiga()
                    End If
                Case "chiudigestisciimballi"
                    ' Closing the packaging window calls ControllaImballiRiga directly, with no
                    ' confirmation flag.
                    ControllaImballiRiga()
                Case "stampafattureinblocco"
                    ' elemento stays empty in this branch. It is passed as the extra argument only
                    ' when the filter check fails.
                    Dim elemento As String = ""
                    Dim msg As String
                    msg = ControllaDatiStampaBloccoFatture()
                    ' The print filters are checked on every request for this action, including
                    ' the first, before confermato is looked at.
                    If msg = "" Then
                        If Request("confermato") & "" = "true" Then
                            ' An "elenco" print only lists invoices and does not go through the
                            ' virtual stamp check.
                            If (Request("tipo") & "").Trim() <> "elenco" Then
                                ' confermato3=true skips the stamp check and prints the block at
                                ' once. Without it, the stamp check decides between printing, the
                                ' stamp window and a message.
                                If Request("confermato3") & "" = "true" Then
                                    StampaBloccoFatture()
                                Else
                                    ' The arguments are positional. The empty third slot is where
                                    ' the date-range calls pass escludigiatrasferite. The three
                                    ' empty strings sit where the accounting transfer passes
                                    ' codice, causale and registroiva.
                                    Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavifatture") & "").Trim(), , (Request("datafatturada") & "").Trim(), (Request("datafatturaa") & "").Trim(), (Request("datacompetenzada") & "").Trim(), (Request("datacompetenzaa") & "").Trim(), (Request("numeroda") & "").Trim(), (Request("numeroa") & "").Trim(), "", "", "", (Request("tipo") & "").Trim, (Request("stampato") & "").Trim(), (Request("inviato") & "").Trim(), (Request("sezione") & "").Trim())
                                        Case stResult.Vero
                                            StampaBloccoFatture()
                                        Case stResult.Falso
                                            GeneraWindowAppBolloVirt()
                                        Case stResult.Errore
                                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                                    End Select
                                End If
                            Else
                                StampaElencoFatture()
                            End If
                        Else
                            ' When the filters pass but confermato is not exactly "true", the
                            ' print window opens. A first display therefore shows the window only
                            ' if the posted filters already pass.
                            GeneraWindowStampaFatture()
                        End If
                    Else
                        ' Failing filters show only the message window, even on first display,
                        ' with no print window behind it.
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request, elemento))
                    End If
                Case "gestioneacconti"
                    ' GeneraWindowAcconti is built directly. EliminaAcconto, just below, runs with
                    ' no confirmation.
                    GeneraWindowAcconti()
                Case "eliminaacconto"
                    EliminaAcconto()
                ' Both actions share checks and insertion.
                Case "insertaccontoscad", "insertaccontofatt"
                    ' The confirmed post validates the advance and, on failure, rebuilds
                    ' GeneraWindowInserisciAcconto before adding the message. A success calls
                    ' InserisciAcconto for either action name.
                    If Request("confermato") & "" = "true" Then
                        Dim msg As String
                        msg = ControllaDatiInsAcconto()
                        If (msg & "").Trim() = "" Then
                            InserisciAcconto()
                        Else
                            GeneraWindowInserisciAcconto()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowInserisciAcconto()
                    End If
                Case "nuoverighefatturaintransito"
                    If Request("confermato") & "" = "true" Then
                        Dim msg As String
                        ' The transit check result is tested without Trim, so only an exact empty
                        ' string, or Nothing, lets the lock check run.
                        msg = ControllaDatiNuoveRigheFatturaInTransito()
                        If msg = "" Then
                            Dim dcBlocchi As New Hashtable
                            Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                            If strBlocchi = "controlla" Then
                                GeneraWindowNuoveRigheFatturaInTransito()
                                ' The lock windows name windownuoverighefattura in the eighth
                                ' position, after the transit dialog has been rebuilt.
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request, , , "windownuoverighefattura"))
                            ElseIf strBlocchi <> "" Then
                                GeneraWindowNuoveRigheFatturaInTransito()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request, , , "windownuoverighefattura"))
                            Else
                                NuoveRigheFatturaInTransito()
                            End If
                        ElseIf msg = "at_clienteobsoleto" OrElse msg = "at_clienteobsoletosegnalazione" Then
                            GeneraWindowElementoObsoleto(msg)
                        Else
                            GeneraWindowNuoveRigheFatturaInTransito()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowNuoveRigheFatturaInTransito()
                    End If
                Case "sbloccacontatorefattura"
                    ' SbloccaContatoreFattura runs directly, with no confirmation.
                    SbloccaContatoreFattura()
                Case "informazionirecordlock"
                    ' usercode is decrypted with the current SessionID and the result is handed to
                    ' the record-lock information window. Nothing else is checked first.
                    GeneraWindowInformazioniRecordLock(Utility.SessionDecryptData(Session.SessionID, Request("usercode")))
                ' "false" returns to the transit area, and no value opens the deletion dialog.
                Case "eliminarighefatturaintransito"
                    If Request("confermato") & "" = "true" Then
                        EliminaRigheInTransito()
                    ElseIf Request("confermato") & "" = "false" Then
                        VaiAreaTransitoRigheFattura()
                    Else
                        ' The deletion dialog is the same GeneraWindowEliminaRigheFattura used for
                        ' saved invoice lines in eliminarigafattura.
                        GeneraWindowEliminaRigheFattura()
                    End If
                Case "inseriscirigheintransito"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    ' Order for transit insertion: locks, line values, payment method, then the
                    ' DDT month check. Each failure shows only its own message window and stops
                    ' there.
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        Dim valore As String = ""
                        ' valore is handed to ControllaDatiValoreRiga and, on failure, becomes the
                        ' message argument of the window.
                        messaggio = ControllaDatiValoreRiga(valore)
                        If messaggio.Trim() = "" Then
                            ' The payment method is checked only after the line values pass.
                            messaggio = ControllaModalitaPagamento()
                            If messaggio <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                            Else
                                ' confermatomese "true" means the ControllaDataDDT warning was
                                ' accepted. An empty value runs that check and asks through
                                ' dm_controllameseddttransito. "false", or any other value,
                                ' renders nothing.
                                If (Request("confermatomese") & "").Trim() = "true" Then
                                    InserisciRigheInTransito()
                                ElseIf (Request("confermatomese") & "").Trim() = "" Then
                                    ' The text from ControllaDataDDT is not shown itself. A
                                    ' non-empty result only triggers the
                                    ' dm_controllameseddttransito question.
                                    messaggio = ControllaDataDDT()
                                    If messaggio <> "" Then
                                        ' The ninth and tenth arguments are the query fragments
                                        ' for the two answers. Each adds confermatomese, which the
                                        ' test above reads on the next post.
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_controllameseddttransito", Request, "", "", "", "&confermatomese=true", "&confermatomese=false"))
                                    Else
                                        InserisciRigheInTransito()
                                    End If
                                End If
                            End If
                        Else
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, valore))
                        End If
                    End If
                ' Unlike the transit variant, this path has no ControllaDataDDT step.
                Case "inseriscirighe"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        Dim valore As String = ""
                        messaggio = ControllaDatiValoreRiga(valore)
                        If (messaggio & "").Trim() = "" Then
                            ' The payment method is checked after line values, as in the transit
                            ' variant. A pass calls InserisciRighe directly.
                            messaggio = ControllaModalitaPagamento()
                            If messaggio <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                            Else
                                InserisciRighe()
                            End If
                        Else
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, valore))
                        End If
                    End If
                Case "creafatturadaddt"
                    ' The confirmed post checks the header, then locks, then the discount, in the
                    ' same order as creafatturadaallestimento.
                    If Request("confermato") & "" = "true" Then
                        Dim tmp As String
                        Dim blocchi As Hashtable
                        tmp = ControllaDatiModificaTestata()
                        If tmp.Trim() = "" Then
                            blocchi = New Hashtable
                            tmp = ControllaBlocchi(blocchi)
                            If tmp = "controlla" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                            ElseIf tmp <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                            Else
                                tmp = ControllaScontoPagamentoDefault()
                                If tmp = "" Then
                                    ' TrasformaDDTInFattura runs once the discount result is
                                    ' exactly empty, or when the question was answered "true"
                                    ' after trimming.
                                    TrasformaDDTInFattura()
                                Else
                                    If (Request("confermatoscpag") & "").Trim() = "true" Then
                                        TrasformaDDTInFattura()
                                    Else
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false", ""))
                                    End If
                                End If
                            End If
                        Else
                            GeneraWindowDatiTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    ElseIf Request("confermato") & "" = "false" Then
                        ' confermato=false returns to the DDT card through VaiSchedaDDT instead of
                        ' the invoice card.
                        VaiSchedaDDT()
                    Else
                        Dim valore As String = ""
                        ' First display checks line values before the header dialog. A failure
                        ' shows the message with valore and no dialog.
                        Dim tmp As String = ControllaDatiValoreRiga(valore)
                        If tmp.Trim() = "" Then
                            GeneraWindowDatiTestata()
                        Else
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, valore))
                        End If
                    End If
                Case "trasformarighefatturaintransito"
                    If Request("confermato") & "" = "true" Then
                        Dim tmp As String
                        Dim tmp2 As String
                        ' ControllaDatiModificaTestata runs only when the transfer data pass, so
                        ' tmp holds the first failing check. ControllaBlocchi runs regardless, and
                        ' a "controlla" result is shown ahead of any message in tmp.
                        tmp = ControllaDatiTrasformaRigheFatturaInTransito()
                        If tmp.Trim() = "" Then
                            tmp = ControllaDatiModificaTestata()
                        End If
                        Dim blocchi As New Hashtable
                        tmp2 = ControllaBlocchi(blocchi)

                        ' Lock windows outrank the data messages only for "controlla". A plain
                        ' lock message in tmp2 ranks below tmp, so it is shown only when both data
                        ' checks passed.
                        If tmp2 = "controlla" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                        ElseIf tmp <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        ElseIf tmp2 <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp2, Request))
                        Else
                            If tmp.Trim() = "" Then
                                ' This point is reached only when tmp and tmp2 are both empty, so
                                ' the discount check is the last step before the transfer.
                                tmp = ControllaScontoPagamentoDefault()
                                If tmp = "" Then
                                    ' True is passed on both discount outcomes, whether the check
                                    ' returned nothing or the question was answered "true".
                                    TrasformaRigheFatturaInTransito(True)
                                Else
                                    If (Request("confermatoscpag") & "").Trim() = "true" Then
                                        TrasformaRigheFatturaInTransito(True)
                                    Else
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false", ""))
                                    End If
                                End If
                            Else
                                GeneraWindowDatiTestata()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                            End If

                        End If
                    ElseIf Request("confermato") & "" = "false" Then
                        ' confermato=false returns to the transit area through
                        ' VaiAreaTransitoRigheFattura.
                        VaiAreaTransitoRigheFattura()
                    Else
                        Dim tmp As String = ControllaDatiConfermaFatturaVuota()
                        ' An empty check result, or fatturavuota=true posted back, opens the
                        ' header dialog. Otherwise the empty-invoice confirmation comes first.
                        If tmp.Trim() = "" OrElse Request("fatturavuota") & "" = "true" Then
                            GeneraWindowDatiTestata()
                        Else
                            GeneraWindowConfermaFatturaVuota()
                        End If
                    End If
                Case "eliminarigafattura"
                    If (Request("confermato") & "") = "true" Then
                        ' For saved invoice lines, "true" deletes and "false" returns to the
                        ' invoice card. Any other value opens GeneraWindowEliminaRigheFattura.
                        EliminaRigheFattura()
                    ElseIf (Request("confermato") & "") = "false" Then
                        VaiSchedaFattura()
                    Else
                        GeneraWindowEliminaRigheFattura()
                    End If
                Case "gestiscinoteriga"
                    ' Managing and viewing row notes both build GeneraWindowNoteRiga, with no
                    ' check.
                    GeneraWindowNoteRiga()
                Case "inseriscinotariga"
                    ' There is no confermato step. The note is inserted as soon as its length
                    ' passes, and otherwise the note window is reloaded with the message.
                    Dim tmp As String = ControllaLunghezzaNota()
                    If tmp = "" Then
                        InserisciNotaRiga()
                    Else
                        ' RicaricaWindowNoteRiga receives the message key and True.
                        ' modificanotariga instead rebuilds with GeneraWindowNoteRiga and adds a
                        ' separate message window.
                        RicaricaWindowNoteRiga(tmp, True)
                    End If
                Case "modificanotariga"
                    If (Request("confermato") & "") = "true" Then
                        Dim tmp As String
                        tmp = ControllaLunghezzaNota()
                        If tmp = "" Then
                            ModificaNotaRiga()
                        Else
                            GeneraWindowNoteRiga()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowNoteRiga()
                    End If
                Case "eliminanotariga"
                    ' EliminaNotaRiga runs directly with no confirmation.
                    EliminaNotaRiga()
                Case "visualizzanoteriga"
                    GeneraWindowNoteRiga()
                Case "inseriscinotatestata"
                    If (Request("confermato") & "") = "true" Then
                        Dim tmp As String
                        ' Insertion and update of header notes share ControllaDatiNotaTestata,
                        ' tested against an exact empty string.
                        tmp = ControllaDatiNotaTestata()
                        If tmp = "" Then
                            InserisciNotaTestata()
                        Else
                            GeneraWindowOperazioniNoteTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowOperazioniNoteTestata()
                    End If
                Case "modificanotatestata"
                    If (Request("confermato") & "") = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiNotaTestata()
                        If tmp = "" Then
                            ModificaNotaTestata()
                        Else
                            GeneraWindowOperazioniNoteTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowOperazioniNoteTestata()
                    End If
                Case "eliminanotatestata"
                    If Request("confermato") & "" = "true" Then
                        ' Header note deletion has three outcomes. "true" deletes, "false" returns
                        ' to the invoice card, and any other value opens
                        ' GeneraWindowEliminaNotaTestata.
                        EliminaNotaTestata()
                    ElseIf Request("confermato") & "" = "false" Then
                        VaiSchedaFattura()
                    Else
                        GeneraWindowEliminaNotaTestata()
                    End If
                Case "inserisciallegato"
                    Dim msg As String
                    If (Request("confermato") & "") = "true" Then
                        ' ControllaAllegaDocumento runs first, and InserisciAllegato can also
                        ' return a message. Both failures reopen GeneraWindowOperazioniAllegati
                        ' with the message.
                        msg = ControllaAllegaDocumento()
                        If msg <> "" Then
                            GeneraWindowOperazioniAllegati()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        Else
                            ' InserisciAllegato returns a message key on failure. An empty result
                            ' is the only outcome that moves to the invoice card.
                            msg = InserisciAllegato()
                            If msg <> "" Then
                                GeneraWindowOperazioniAllegati()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                            Else
                                VaiSchedaFattura()
                            End If
                        End If
                    Else
                        GeneraWindowOperazioniAllegati()
                    End If
                Case "modificaallegato"
                    Dim msg As String
                    If (Request("confermato") & "") = "true" Then
                        msg = ControllaAllegaDocumento()
                        If msg <> "" Then
                            GeneraWindowOperazioniAllegati()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        Else
                            ' ModificaAllegato follows the same rule: an empty result moves to the
                            ' invoice card, and anything else reopens the attachment dialog with
                            ' the message.
                            msg = ModificaAllegato()
                            If msg <> "" Then
                                GeneraWindowOperazioniAllegati()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                            Else
                                VaiSchedaFattura()
                            End If
                        End If
                    Else
                        GeneraWindowOperazioniAllegati()
                    End If
                Case "eliminaallegato"
                    ' Attachment deletion runs directly, and VisualizzaAllegato below also runs
                    ' with no check.
                    EliminaAllegato()
                Case "visualizzaallegato"
                    VisualizzaAllegato()
                Case "modificatestata"
                    If (Request("confermato") & "") = "true" Then
                        Dim tmp As String
                        ' Header update order: header data, discount, locks, then the bollo
                        ' decision. ModificaTestata is reached only after all of them pass.
                        tmp = ControllaDatiModificaTestata()
                        If tmp.Trim() = "" Then
                            tmp = ControllaScontoPagamentoDefault()
                            ' The discount question is skipped when the check returns nothing or
                            ' the user already answered "true". The lock check follows in both
                            ' cases, so it always runs before the header is saved.
                            If tmp = "" OrElse (Request("confermatoscpag") & "").Trim() = "true" Then
                                Dim blocchi As New Hashtable
                                Dim strBlocchi As String = ControllaBlocchi(blocchi)
                                If strBlocchi = "controlla" Then
                                    GeneraWindowDatiTestata()
                                    ' The lock windows here name windowtestata in the eighth
                                    ' position, after the header dialog has been rebuilt.
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request, , , "windowtestata"))
                                ElseIf strBlocchi <> "" Then
                                    GeneraWindowDatiTestata()
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request, , , "windowtestata"))
                                Else
                                    ' A posted confermatobollo overrides ControllaDatiBollo. CBool
                                    ' accepts "true" or "false" in any case, as well as numeric
                                    ' text. Any other text throws, and the exception is logged
                                    ' with nothing rendered.
                                    If (Request("confermatobollo") & "").Trim() <> "" Then
                                        ModificaTestata(CBool((Request("confermatobollo") & "").Trim()))
                                    Else
                                        ' When ControllaDatiBollo returns False,
                                        ' GeneraWindowProseguiEsenzione asks the user instead of
                                        ' saving the header.
                                        If ControllaDatiBollo() Then
                                            ModificaTestata(True)
                                        Else
                                            GeneraWindowProseguiEsenzione()
                                        End If
                                    End If
                                End If
                            Else
                                ' With the discount question still unanswered, only the question
                                ' window is added.
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false"))
                            End If
                        Else
                            GeneraWindowDatiTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowDatiTestata()
                    End If
                Case "annullafattura"
                    ' Cancellation checks locks only on the confirmed post. EliminaFattura is
                    ' reached only when the lock result is empty.
                    If (Request("confermato") & "") = "true" Then
                        Dim tmp As String
                        Dim blocchi As New Hashtable
                        tmp = ControllaBlocchi(blocchi)
                        If tmp = "controlla" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                        ElseIf tmp <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        Else
                            EliminaFattura()
                        End If

                    ElseIf Request("confermato") & "" = "false" Then
                        Me.VaiSchedaFattura()
                    Else
                        ' Any confermato other than "true" or "false" opens
                        ' GeneraWindowEliminaFattura.
                        GeneraWindowEliminaFattura()
                    End If
                Case "eliminafatture"
                    If (Request("confermato") & "").Trim() = "true" Then
                        Dim msg As String
                        ' ControllaDatiEliminaFatture runs on each confirmed post, including the
                        ' confermato2 answers, so the filters are checked again just before
                        ' deletion.
                        msg = ControllaDatiEliminaFatture()
                        If msg = "" Then
                            ' confermato2 "true" deletes, and "false" reopens the filter dialog.
                            ' No value counts the selection first.
                            If (Request("confermato2") & "").Trim() = "true" Then
                                EliminaFatture()
                            ElseIf (Request("confermato2") & "").Trim() = "false" Then
                                GeneraWindowEliminaFatture()
                            Else
                                Dim numeroFatt As Integer
                                ' A negative count means the count failed, and zero means nothing
                                ' matched. A positive count is shown in the confirmation: 3 gives
                                ' dm_eliminafatturenumero with 3, and its answers post back
                                ' confermato2.
                                numeroFatt = ControllaNumeroFatture_EliminaFatture()
                                If numeroFatt < 0 Then
                                    GeneraWindowEliminaFatture()
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_ControllaNumeroFatture", Request))
                                ElseIf numeroFatt = 0 Then
                                    GeneraWindowEliminaFatture()
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "at_nessunafatturasel", Request))
                                Else
                                    ' numeroFatt is the sixth argument. The fragments in the ninth
                                    ' and tenth positions carry the yes and no answers.
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_eliminafatturenumero", Request, numeroFatt, , , "&confermato2=true", "&confermato2=false"))
                                End If
                            End If
                        Else
                            GeneraWindowEliminaFatture()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowEliminaFatture()
                    End If
                Case "richiestapassaggioascheda"
                    ' "true" opens the invoice card for editing. "apriddt" and "false" choose a
                    ' card by the key present, and any other value renders nothing.
                    If (Request("confermato") & "") = "true" Then
                        ApriSchedaFatturaInModifica()
                    ElseIf (Request("confermato") & "") = "apriddt" Then
                        ' Without chiaveddt the request falls back to the transit area instead of
                        ' the DDT card.
                        If Request("chiaveddt") & "" <> "" Then
                            VaiSchedaDDT()
                        Else
                            VaiAreaTransitoRigheFattura()
                        End If
                    ElseIf (Request("confermato") & "") = "false" Then
                        If Request("chiavefattura") & "" <> "" Then
                            VaiSchedaFattura()
                        Else
                            VaiAreaTransitoRigheFattura()
                        End If
                    End If
                Case "modificarigaintransito"
                    Dim param As String
                    If (Request("confermato") & "") = "true" Then
                        ' Transit lines skip the lock check. The order is the data check, then the
                        ' lot answer, then ControlloLottoMinimo.
                        param = ControllaDatiModificaRiga()
                        If (param & "").Trim() = "" Then
                            ' Without & "", a missing confermatolotto is Nothing, which Visual
                            ' Basic compares as an empty string, so it reaches the lot check.
                            ' "true" saves past a failed lot check, and "false" reopens the line
                            ' dialog.
                            If Request("confermatolotto") = "true" Then
                                ModificaRigaInTransito()
                            ElseIf Request("confermatolotto") = "false" Then
                                GeneraWindowRigaFattura()
                            Else
                                ' A failed minimum lot check asks through GeneraWindowForzaLotto
                                ' instead of saving.
                                If Not ControlloLottoMinimo() Then
                                    ' When ControlloLottoMinimo returns False and no lot answer
                                    ' was posted, GeneraWindowForzaLotto is shown and the line is
                                    ' not saved on this post.
                                    GeneraWindowForzaLotto()
                                Else
                                    ModificaRigaInTransito()
                                End If
                            End If
                        Else
                            GeneraWindowRigaFattura()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, param, Request))
                        End If
                    Else
                        GeneraWindowRigaFattura()
                    End If
                ' Unlike modificarigaintransito, saved invoice lines also go through
                ' ControllaBlocchi before the lot check.
                Case "modificariga", "dettaglioriga"
                    ' modificariga and dettaglioriga share one branch, so a detail request with
                    ' confermato=true saves the line in the same way as an edit.
                    If (Request("confermato") & "") = "true" Then
                        Dim param As String
                        param = ControllaDatiModificaRiga()
                        If (param & "").Trim() = "" Then
                            ' "false" is a declined dm_proporzionavaloresufatt, and nothing is
                            ' rendered.
                            If (Request("confermatoprop") & "").Trim() = "false" Then
                                'Do Nothing
                            Else
                                Dim blocchi As New Hashtable
                                ' The lock windows name windowrigafattura in the eighth position,
                                ' after the line dialog has been rebuilt.
                                Dim tmp As String = ControllaBlocchi(blocchi)
                                If tmp = "controlla" Then
                                    GeneraWindowRigaFattura()
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request, , , "windowrigafattura"))
                                ElseIf tmp <> "" Then
                                    GeneraWindowRigaFattura()
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, , , "windowrigafattura"))
                                Else
                                    ' Once locks pass, lot handling repeats the transit variant:
                                    ' "true" saves, "false" reopens the dialog, and no value runs
                                    ' the lot check.
                                    If Request("confermatolotto") = "true" Then
                                        ModificaRiga()
                                    ElseIf Request("confermatolotto") = "false" Then
                                        GeneraWindowRigaFattura()
                                    Else
                                        If Not ControlloLottoMinimo() Then
                                            GeneraWindowForzaLotto()
                                        Else
                                            ModificaRiga()
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' at_proporzionavaloresufatt is handled as a question rather than an
                            ' error. Its dialog posts back confermatoprop.
                            If (param & "").Trim() = "at_proporzionavaloresufatt" Then
                                ' The confermatoprop fragments sit in the ninth and tenth
                                ' positions of this question window.
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_proporzionavaloresufatt", Request, , , , "&confermatoprop=true", "&confermatoprop=false"))
                            Else
                                GeneraWindowRigaFattura()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, param, Request))
                            End If
                        End If
                    Else
                        GeneraWindowRigaFattura()
                    End If
                Case "eliminarighedachiaveddt"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    ' Deleting lines by DDT key needs only an empty lock result. There is no
                    ' confirmation step.
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        EliminaRigheDaChiaveDDT()
                    End If

                Case "aggiungirighedachiaveddt"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        Dim valore As String = ""
                        ' Adding lines by DDT key follows the transit insertion order: locks, line
                        ' values, payment method, then the DDT month.
                        messaggio = ControllaDatiValoreRiga(valore)
                        If messaggio.Trim() = "" Then
                            messaggio = ControllaModalitaPagamento()
                            If messaggio <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                            Else
                                ' The confermatomese handling here is the same as for the transit
                                ' lines, with dm_controllameseddt as the question.
                                If (Request("confermatomese") & "").Trim() = "true" Then
                                    AggiungiRigheDaChiaveDDT()
                                ElseIf (Request("confermatomese") & "").Trim() = "" Then
                                    messaggio = ControllaDataDDT()
                                    If messaggio <> "" Then
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_controllameseddt", Request, "", "", "", "&confermatomese=true", "&confermatomese=false"))
                                    Else
                                        AggiungiRigheDaChiaveDDT()
                                    End If
                                End If
                            End If
                        Else
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, valore))
                        End If
                    End If
                Case "inseriscirigalibera"
                    ' Product obsolescence is checked on every request, including first display.
                    ' On a confirmed post it must come back empty before the line data are checked
                    ' at all.
                    Dim msg As String = ControllaDatiObsolescenzaProdotto()
                    ' With AndAlso, line data are checked only on a confirmed post whose
                    ' obsolescence check returned exactly empty.
                    If (Request("confermato") & "") = "true" AndAlso msg = "" Then
                        msg = ControllaDatiInserisciRiga()
                        If (msg & "").Trim() = "" Then
                            Dim blocchi As New Hashtable
                            ' Locks are checked after the line data pass, and the lock windows
                            ' name windowrigafattura.
                            Dim strBlocchi As String = ControllaBlocchi(blocchi)
                            If strBlocchi = "controlla" Then
                                GeneraWindowRigaFattura()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request, , , "windowrigafattura"))
                            ElseIf strBlocchi <> "" Then
                                GeneraWindowRigaFattura()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request, , , "windowrigafattura"))
                            Else
                                ' The lot answer is read before the bill-of-materials question, so
                                ' a forced lot still goes through ControlloDistinta.
                                If Request("confermatolotto") = "true" Then
                                    ' ControlloDistinta True inserts a plain line. Otherwise
                                    ' confermadistintaesplosa decides: "true" inserts the exploded
                                    ' bill, "false" a plain line, and no value asks through
                                    ' GeneraWindowEsplodiDistinta.
                                    If ControlloDistinta() Then
                                        InserisciRigaLibera()
                                    Else
                                        If (Request("confermadistintaesplosa") & "") = "true" Then
                                            InserisciDistintaBaseEsplosa()
                                        ElseIf (Request("confermadistintaesplosa") & "") = "false" Then
                                            InserisciRigaLibera()
                                        Else
                                            GeneraWindowEsplodiDistinta()
                                        End If
                                    End If
                                ElseIf Request("confermatolotto") = "false" Then
                                    ' confermatolotto=false reopens the line dialog without
                                    ' inserting anything.
                                    GeneraWindowRigaFattura()
                                Else
                                    ' Without a lot answer, a passing ControlloLottoMinimo leads
                                    ' to the same ControlloDistinta choice. A failing one asks
                                    ' through GeneraWindowForzaLotto first.
                                    If ControlloLottoMinimo() Then
                                        If ControlloDistinta() Then
                                            InserisciRigaLibera()
                                        Else
                                            If (Request("confermadistintaesplosa") & "") = "true" Then
                                                InserisciDistintaBaseEsplosa()
                                            ElseIf (Request("confermadistintaesplosa") & "") = "false" Then
                                                InserisciRigaLibera()
                                            Else
                                                GeneraWindowEsplodiDistinta()
                                            End If
                                        End If
                                    Else
                                        GeneraWindowForzaLotto()
                                    End If
                                End If
                            End If
                        Else
                            GeneraWindowRigaFattura()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    ElseIf msg = "at_prodottoobsoleto" Then
                        ' An obsolete product shows the line dialog and the obsolete-product
                        ' window together, on first display as well as on a confirmed post.
                        GeneraWindowRigaFattura()
                        GeneraWindowProdottoObsoleto()
                    Else
                        ' A confirmed post whose obsolescence check returned any other text lands
                        ' here too, and only the line dialog is shown.
                        GeneraWindowRigaFattura()
                    End If
                Case "eliminarigalibera"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    ' Deleting a free line needs only an empty lock result.
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        EliminaRigaLibera()
                    End If
                Case "docarchiviatopdf"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    ' DocArchiviatoPDF runs after an empty lock result, with no confirmation.
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        DocArchiviatoPDF()
                    End If
                Case "archiviadocfirmato"
                    ' GeneraWindowArchiviaDocFirmato opens unless confermato is exactly "true".
                    If (Request("confermato") & "") = "true" Then
                        ArchiviaDocFirmato()
                    Else
                        GeneraWindowArchiviaDocFirmato()
                    End If
                Case "anteprimapdf"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    ' Preview, archive and archive-with-mail all start with the lock check, then
                    ' choose between the print options window and the stamp check.
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        If (Request("confermato") & "").Trim() = "true" Then
                            If Request("confermato3") & "" = "true" Then
                                ' confermato3=true skips the stamp check on the confirmed post.
                                AnteprimaPdfFattura()
                            Else
                                ' This stamp check covers a single invoice, selected by
                                ' chiavefattura.
                                Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                    Case stResult.Vero
                                        AnteprimaPdfFattura()
                                    Case stResult.Falso
                                        GeneraWindowAppBolloVirt()
                                    Case stResult.Errore
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                                End Select
                            End If
                        Else
                            ' The print options window opens when MODALITASTAMPA is exactly "GALDANEX"
                            ' after trimming, or when ATT_MODALITACARTAINTESTATA parses as True.
                            ' ContainsKey guards a missing entry. A present entry that is not true
                            ' or false makes Boolean.Parse throw, which ends the request in the
                            ' Catch.
                            If (Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX") OrElse (ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA"))) Then
                                GeneraWindowOpzioniStampaFattura()
                            Else
                                ' Without print options, the preview runs on the first post as
                                ' soon as the stamp check returns Vero.
                                Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                    Case stResult.Vero
                                        AnteprimaPdfFattura()
                                    Case stResult.Falso
                                        GeneraWindowAppBolloVirt()
                                    Case stResult.Errore
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                                End Select
                            End If
                        End If
                    End If
                Case "archiviapdf"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        ' stampaImballi is a String, so assigning False stores the text "False".
                        ' The result of Boolean.Parse is likewise stored as "True" or "False",
                        ' which relies on implicit conversion. An empty parameter leaves "False".
                        ' Text other than true or false (in any case) makes Boolean.Parse throw,
                        ' and the request ends in the Catch.
                        Dim stampaImballi As String
                        'Nel caso in cui il parametro dovesse essere vuoto va ad impostare di default false la variabile stampaImballi
                        stampaImballi = False
                        If (Request("stampaimballi") & "").Trim() <> "" Then
                            stampaImballi = Boolean.Parse((Request("stampaimballi") & ""))
                        End If
                        If (Request("confermato") & "").Trim() = "true" Then
                            If Request("confermato3") & "" = "true" Then
                                ' The second argument is False here and True in
                                ' archiviapdfinviamail. chiavefattura is passed untrimmed.
                                ArchiviaPdfFattura(Request("chiavefattura"), False, True, stampaImballi, ListaParametri)
                            Else
                                Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                    Case stResult.Vero
                                        ArchiviaPdfFattura(Request("chiavefattura"), False, True, stampaImballi, ListaParametri)
                                    Case stResult.Falso
                                        GeneraWindowAppBolloVirt()
                                    Case stResult.Errore
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                                End Select
                            End If
                        Else
                            ' This is the same print-option test as the preview. Archiving without
                            ' options goes straight to the stamp check.
                            If (Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX") OrElse (ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA"))) Then
                                GeneraWindowOpzioniStampaFattura()
                            Else
                                Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                    Case stResult.Vero
                                        ArchiviaPdfFattura(Request("chiavefattura"), False, True, stampaImballi, ListaParametri)
                                    Case stResult.Falso
                                        GeneraWindowAppBolloVirt()
                                    Case stResult.Errore
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                                End Select
                            End If
                        End If
                    End If
                Case "archiviapdfinviamail"
                    Dim messaggio As String = ""
                    Dim blocchi As New Hashtable
                    messaggio = ControllaBlocchi(blocchi)
                    If messaggio = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                    ElseIf messaggio <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                    Else
                        Dim stampaImballi As String
                        'Nel caso in cui il parametro dovesse essere vuoto va ad impostare di default false la variabile stampaImballi
                        stampaImballi = False
                        If (Request("stampaimballi") & "").Trim() <> "" Then
                            stampaImballi = Boolean.Parse((Request("stampaimballi") & ""))
                        End If
                        If (Request("confermato") & "").Trim() = "true" Then
                            If Request("confermato3") & "" = "true" Then
                                ArchiviaPdfFattura(Request("chiavefattura"), True, True, stampaImballi, ListaParametri)
                            Else
                                Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                    Case stResult.Vero
                                        ArchiviaPdfFattura(Request("chiavefattura"), True, True, stampaImballi, ListaParametri)
                                    Case stResult.Falso
                                        GeneraWindowAppBolloVirt()
                                    Case stResult.Errore
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                                End Select
                            End If
                        Else
                            If (Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX") OrElse (ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA"))) Then
                                GeneraWindowOpzioniStampaFattura()
                            Else
                                ' Unlike archiviapdf, this branch honours confermato3 also when no
                                ' print options are needed.
                                If Request("confermato3") & "" = "true" Then
                                    ArchiviaPdfFattura(Request("chiavefattura"), True, True, stampaImballi, ListaParametri)
                                Else
                                    Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                        Case stResult.Vero
                                            ArchiviaPdfFattura(Request("chiavefattura"), True, True, stampaImballi, ListaParametri)
                                        Case stResult.Falso
                                            GeneraWindowAppBolloVirt()
                                        Case stResult.Errore
                                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                                    End Select
                                End If
                            End If
                        End If
                    End If
                Case "stampadocumento"
                    ' stampadocumento has no lock check, unlike the preview and archive actions.
                    If (Request("confermato") & "").Trim() = "true" Then
                        If Request("confermato3") & "" = "true" Then
                            StampaDocumento()
                        Else
                            Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                Case stResult.Vero
                                    StampaDocumento()
                                Case stResult.Falso
                                    GeneraWindowAppBolloVirt()
                                Case stResult.Errore
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                            End Select
                        End If
                    Else
                        If (Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX") OrElse (ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA"))) Then
                            GeneraWindowOpzioniStampaFattura()
                        Else
                            Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                Case stResult.Vero
                                    StampaDocumento()
                                Case stResult.Falso
                                    GeneraWindowAppBolloVirt()
                                Case stResult.Errore
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "", Request))
                            End Select
                        End If
                    End If

                Case "inviamail"
                    Dim dcBlocchi As New Hashtable
                    Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                    ' Mail sending checks locks first. There is no confermato step, only
                    ' confermato3 for the stamp answer.
                    If strBlocchi = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                    ElseIf strBlocchi <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                    Else
                        If Request("confermato3") & "" = "true" Then
                            InviaMailFattura()
                        Else
                            Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                                Case stResult.Vero
                                    InviaMailFattura()
                                Case stResult.Falso
                                    GeneraWindowAppBolloVirt()
                                Case stResult.Errore
                                    ' A stamp check error here shows er_inviamail.
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_inviamail", Request))
                            End Select
                        End If
                    End If
                Case "transfercontabilita"
                    Dim tmp As String = ""
                    Dim data As String
                    If (Request("confermato") & "") = "true" Then
                        ' ControllaTransferToContabilita receives tmp and returns a message key.
                        ' tmp then carries the message argument.
                        data = ControllaTransferToContabilita(tmp)
                        If (data & "").Trim() = "at_dataminblocco" Then
                            ' The at_dataminblocco message carries the accounting block date.
                            ' DataBloccoCoge is read as yyyyMMdd with a culture-independent
                            ' DateTimeFormatInfo, then shown in the current culture's short date
                            ' form. A value that is not a valid yyyyMMdd date throws and is
                            ' logged.
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, data, Request, Date.ParseExact(CStr(FunzioniContabilita.DataBloccoCoge), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString))
                        ElseIf data <> "" Then
                            ' Every other message carries tmp, which was handed to
                            ' ControllaTransferToContabilita above.
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, data, Request, tmp))
                        Else
                            If Request("confermato3") & "" = "true" Then
                                TransferToContabilita()
                            Else
                                ' The single transfer runs its stamp check on listachiavifatt.
                                Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("listachiavifatt") & "").Trim())
                                    Case stResult.Vero
                                        TransferToContabilita()
                                    Case stResult.Falso
                                        GeneraWindowAppBolloVirt()
                                    Case stResult.Errore
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, data, Request))
                                End Select
                            End If
                        End If
                    ElseIf Request("confermato") & "" = "false" Then
                    Else
                        ' A cancelled dialog ("false") renders nothing above. Any other value
                        ' opens the transfer dialog.
                        GeneraWindowTransferToContabilita()
                    End If
                Case "transfercontabilitadaa"
                    ' The range transfer repeats the single transfer except for the stamp check
                    ' arguments and its dialog, GeneraWindowTransferToContabilitaDaA.
                    Dim tmp As String = ""
                    Dim data As String
                    If (Request("confermato") & "") = "true" Then
                        data = ControllaTransferToContabilita(tmp)
                        If (data & "").Trim() = "at_dataminblocco" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, data, Request, Date.ParseExact(CStr(FunzioniContabilita.DataBloccoCoge), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString))
                        ElseIf data <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, data, Request, tmp))
                        Else
                            If Request("confermato3") & "" = "true" Then
                                TransferToContabilita()
                            Else
                                ' The range selection also passes codice, causale and registroiva
                                ' in the last three slots. The four empty slots are where the
                                ' block print passes the competence dates and the number range.
                                Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), "", (Request("escludigiatrasferite") & "").Trim(), Request("datafatturada"), Request("datafatturaa"), , , , , (Request("codice") & "").Trim(), (Request("causale") & "").Trim(), (Request("registroiva") & "").Trim())
                                    Case stResult.Vero
                                        TransferToContabilita()
                                    Case stResult.Falso
                                        GeneraWindowAppBolloVirt()
                                    Case stResult.Errore
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, data, Request))
                                End Select
                            End If
                        End If
                    ElseIf Request("confermato") & "" = "false" Then
                    Else
                        GeneraWindowTransferToContabilitaDaA()
                    End If
                Case "confermaprefatture"
                    If Request("confermato") & "" = "true" Then
                        Dim msg As String
                        msg = ControllaDatiConfermaPreFatture()
                        If msg = "" Then
                            ' An empty list, or more than one comma-separated key, goes to the
                            ' batch confirmation. Exactly one key is confirmed directly after a
                            ' line value check. For example "12,15" splits into 2 and goes to
                            ' LanciaConfermaFatture, while "12" gives 1 and goes to
                            ' ConfermaPreFatture. The empty test comes first, so ToString is never
                            ' reached when the parameter is missing.
                            If (Request("listachiavifatt") & "").Trim() = "" OrElse Request("listachiavifatt").ToString().Split(","c).Count > 1 Then
                                ' A trailing comma also counts. "12," splits into "12" and an
                                ' empty piece, so it takes the batch path too.
                                LanciaConfermaFatture()
                            Else
                                Dim valore As String = ""
                                msg = ControllaDatiValoreRiga(valore)
                                If msg.Trim() = "" Then
                                    ' With a single key, ConfermaPreFatture runs only after the
                                    ' line values pass.
                                    ConfermaPreFatture()
                                Else
                                    ' A failing line value check shows only the message, with
                                    ' valore as its argument.
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request, valore))
                                End If

                            End If
                        Else
                            GeneraWindowConfermaPreFatture()
                            ' A failed pre-invoice check rebuilds GeneraWindowConfermaPreFatture
                            ' before adding the message.
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        ' A cancelled dialog renders nothing.
                        If Request("confermato") & "" = "false" Then
                        Else
                            GeneraWindowConfermaPreFatture()
                        End If
                    End If
                Case "confermaprefatturedaa"
                    Dim msg As String
                    If Request("confermato") & "" = "true" Then
                        msg = ControllaDatiConfermaPreFatture()
                        If msg = "" Then
                            ' The range variant goes to LanciaConfermaFatture whenever
                            ' ControllaDatiConfermaPreFatture returns empty. The key list is not
                            ' read.
                            LanciaConfermaFatture()
                        Else
                            GeneraWindowConfermaPreFattureDaA()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        If Request("confermato") & "" = "false" Then
                        Else
                            GeneraWindowConfermaPreFattureDaA()
                        End If
                    End If
                Case "gestionescadenzefat"
                    ' GeneraWindowScadenzeFat is built with no check.
                    GeneraWindowScadenzeFat()
                Case "inserisciscadenzafat"
                    If Request("confermato") & "" = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiInsScadenzaFat()
                        If (tmp & "").Trim() = "" Then
                            ' InserisciScadenzaFat runs when the check trims to empty. Otherwise
                            ' the insert window is rebuilt with the message.
                            InserisciScadenzaFat()
                        Else
                            GeneraWindowInserisciScadenzaFat()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowInserisciScadenzaFat()
                    End If
                Case "eliminascadenzafat"
                    ' EliminaScadenzaFat, EmettiScadenze, AllineaScadenze and
                    ' EmettiScadenzeMultiple run directly, without confirmation or lock check.
                    EliminaScadenzaFat()
                Case "emettiscadenze"
                    EmettiScadenze()
                Case "allineascadenze"
                    AllineaScadenze()
                Case "emettiscadenzemultiple"
                    EmettiScadenzeMultiple()
                Case "detailedsearch"
                    ' GeneraWindowDetailedSearch is built with no check.
                    GeneraWindowDetailedSearch()
                Case "sbloccafattsentcontabil"
                    ' sbloccafattsentcontabil and settafattsentcontabil run the same code. "false"
                    ' renders nothing.
                    If Request("confermato") & "" = "true" Then
                        SetFattSentContabil()
                    ElseIf Request("confermato") & "" = "false" Then
                    Else
                        GeneraWindowSetFattSentContabil()
                    End If
                Case "settafattsentcontabil"
                    If Request("confermato") & "" = "true" Then
                        SetFattSentContabil()
                    ElseIf Request("confermato") & "" = "false" Then
                    Else
                        GeneraWindowSetFattSentContabil()
                    End If
                Case "gestiscireferenze"
                    Dim tmp As String
                    ' Here confermato names the operation (inserisci, modifica or elimina) rather
                    ' than being "true". Anything else opens the references window.
                    If (Request("confermato") & "").Trim() = "inserisci" Then
                        tmp = ControllaDatiReferenza()
                        If tmp = "" Then
                            InserisciReferenza()
                        Else
                            GeneraWindowOperazioniReferenze()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    ElseIf (Request("confermato") & "").Trim() = "modifica" Then
                        tmp = ControllaDatiReferenza()
                        If tmp = "" Then
                            ModificaReferenza()
                        Else
                            GeneraWindowOperazioniReferenze()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    ElseIf (Request("confermato") & "").Trim() = "elimina" Then
                        ' A reference is deleted with no check once confermato reads elimina.
                        EliminaReferenza()
                    Else
                        GeneraWindowOperazioniReferenze()
                    End If
                Case "modificapesicolli"
                    If Request("confermato") & "" = "true" Then
                        Dim tmp As String
                        tmp = ControllaDatiModificaPesiColli()
                        If (tmp & "").Trim() = "" Then
                            ' ModificaPesiColli runs after ControllaDatiModificaPesiColli trims to
                            ' empty.
                            ModificaPesiColli()
                        Else
                            GeneraWindowModificaPesiColli()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        GeneraWindowModificaPesiColli()
                    End If
                Case "inseriscipromozione"
                    If (Request("confermato") & "") = "true" Then
                        Dim msg As String
                        msg = ControllaDatiInserisciPromozione()
                        If msg = "" Then
                            Dim dcBlocchi As New Hashtable
                            ' For saved invoices, locks are checked before InserisciPromozione.
                            ' The transit variant below has no lock check.
                            Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                            If strBlocchi = "controlla" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                            ElseIf strBlocchi <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                            Else
                                InserisciPromozione()
                            End If
                        Else
                            GeneraWindowInserisciPromozione()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowInserisciPromozione()
                    End If
                Case "inseriscipromozioneintransito"
                    If (Request("confermato") & "") = "true" Then
                        Dim msg As String
                        msg = ControllaDatiInserisciPromozione()
                        If msg = "" Then
                            InserisciPromozioneInTransito()
                        Else
                            GeneraWindowInserisciPromozione()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowInserisciPromozione()
                    End If
                Case "applicapromozione"
                    If (Request("confermato") & "") = "true" Then
                        Dim msg As String
                        msg = ControllaDatiApplicaPromozione()
                        If msg = "" Then
                            ' Applying a promotion has no lock check, for saved or transit
                            ' invoices.
                            ApplicaPromozione()
                        Else
                            GeneraWindowApplicaPromozione()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowApplicaPromozione()
                    End If
                Case "applicapromozioneintransito"
                    If (Request("confermato") & "") = "true" Then
                        Dim msg As String
                        msg = ControllaDatiApplicaPromozione()
                        If msg = "" Then
                            ApplicaPromozioneInTransito()
                        Else
                            GeneraWindowApplicaPromozione()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowApplicaPromozione()
                    End If
                Case "elencoscaglioni"
                    ' GeneraWindowElencoScaglioni is built directly.
                    GeneraWindowElencoScaglioni()
                Case "slegapromozioneriga"
                    If (Request("confermato") & "").Trim() = "true" Then
                        ' Unlinking shows dm_slegapromozione unless confermato trims to "true".
                        SlegaPromozioneRiga()
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_slegapromozione", Request))
                    End If
                Case "slegapromozionerigaintransito"
                    If (Request("confermato") & "").Trim() = "true" Then
                        SlegaPromozioneRigaInTransito()
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_slegapromozione", Request))
                    End If
                Case "eliminapromozioneintransito"
                    ' Promotion line deletion runs directly, in both variants.
                    EliminaRigheOrdineInTransitoDaPromozione()
                Case "eliminapromozione"
                    EliminaRigheOrdineDaPromozione()
                Case "fatturazionecentralizzata"
                    ' confermato selects the step. "windowelenco" checks the filters and lists.
                    ' "windowdati" runs the lock check and opens the header (singola) or mass data
                    ' (multipla) dialog. "true" checks and invoices. Any other value opens the
                    ' filter window.
                    If Request("confermato") & "" = "windowelenco" Then
                        Dim messaggio As String
                        Dim elemento As String
                        messaggio = ControllaDatiFattCentr()
                        If messaggio = "" Then
                            GeneraWindowFatturazione_Elenco()
                        Else
                            GeneraWindowFattCentr()
                            elemento = (Request("elemento") & "").Trim
                            ' elemento is trimmed and passed with the filter message.
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, elemento))
                        End If
                    ElseIf Request("confermato") & "" = "true" Then
                        Dim messaggio As String
                        Dim scontoDefault As String
                        messaggio = ControllaDatiModificaTestata()
                        If messaggio.Trim() = "" Then
                            scontoDefault = ControllaScontoPagamentoDefault()
                            ' The header and discount checks apply to both tipoconferma values.
                            If scontoDefault = "" Then
                                ' A tipoconferma other than singola or multipla does nothing on
                                ' this step.
                                If (Request("tipoconferma") & "").Trim() = "singola" Then
                                    FatturazioneSingola()
                                ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                    LanciaConfermaFatture()
                                End If
                            Else
                                If (Request("confermatoscpag") & "").Trim() = "true" Then
                                    If (Request("tipoconferma") & "").Trim() = "singola" Then
                                        FatturazioneSingola()
                                    ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                        LanciaConfermaFatture()
                                    End If
                                Else
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false"))
                                End If
                            End If
                        Else
                            ' On a header failure, tipoconferma picks which dialog is rebuilt. Any
                            ' other value adds the message with no dialog.
                            If (Request("tipoconferma") & "").Trim() = "singola" Then
                                GeneraWindowDatiTestata()
                            ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                GeneraWindowDati_FattDiMassa()
                            End If
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                        End If
                    ElseIf Request("confermato") & "" = "windowdati" Then
                        Dim strBlocchi As String = ""
                        Dim blocchi As New Hashtable
                        strBlocchi = ControllaBlocchi(blocchi)
                        If strBlocchi = "controlla" Then
                            ' Here Request("confermato") is exactly windowdati, so the fragment
                            ' becomes "&confermato=windowdati&confermato2=true".
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request, , , , "&confermato=" & Request("confermato") & "&confermato2=true"))
                        ElseIf strBlocchi <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request, , , , "&confermato=" & Request("confermato") & "&confermato2=true"))
                        Else
                            If (Request("tipoconferma") & "").Trim() = "singola" Then
                                GeneraWindowDatiTestata()
                            ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                GeneraWindowDati_FattDiMassa()
                            End If
                        End If
                    Else
                        GeneraWindowFattCentr()
                    End If
                ' Same steps as fatturazionecentralizzata, with ControllaDatiFattDiMassa and
                ' GeneraWindowFattDiMassa for the filter stage.
                Case "fatturazionedimassa"
                    If Request("confermato") & "" = "windowelenco" Then
                        Dim messaggio As String
                        Dim elemento As String
                        ' ControllaDatiFattDiMassa replaces ControllaDatiFattCentr for the filter
                        ' check.
                        messaggio = ControllaDatiFattDiMassa()
                        If messaggio = "" Then
                            GeneraWindowFatturazione_Elenco()
                        Else
                            GeneraWindowFattDiMassa()
                            elemento = (Request("elemento") & "").Trim
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request, elemento))
                        End If
                    ElseIf Request("confermato") & "" = "true" Then
                        Dim messaggio As String
                        Dim scontoDefault As String
                        messaggio = ControllaDatiModificaTestata()
                        If messaggio.Trim() = "" Then
                            scontoDefault = ControllaScontoPagamentoDefault()
                            If scontoDefault = "" Then
                                If (Request("tipoconferma") & "").Trim() = "singola" Then
                                    FatturazioneSingola()
                                ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                    LanciaConfermaFatture()
                                End If
                            Else
                                If (Request("confermatoscpag") & "").Trim() = "true" Then
                                    If (Request("tipoconferma") & "").Trim() = "singola" Then
                                        FatturazioneSingola()
                                    ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                        LanciaConfermaFatture()
                                    End If
                                Else
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false"))
                                End If
                            End If
                        Else
                            If (Request("tipoconferma") & "").Trim() = "singola" Then
                                GeneraWindowDatiTestata()
                            ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                GeneraWindowDati_FattDiMassa()
                            End If
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, messaggio, Request))
                        End If
                    ElseIf Request("confermato") & "" = "windowdati" Then
                        Dim strBlocchi As String = ""
                        Dim blocchi As New Hashtable
                        strBlocchi = ControllaBlocchi(blocchi)
                        If strBlocchi = "controlla" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request, , , , "&confermato=" & Request("confermato") & "&confermato2=true"))
                        ElseIf strBlocchi <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request, , , , "&confermato=" & Request("confermato") & "&confermato2=true"))
                        Else
                            If (Request("tipoconferma") & "").Trim() = "singola" Then
                                GeneraWindowDatiTestata()
                            ElseIf (Request("tipoconferma") & "").Trim() = "multipla" Then
                                GeneraWindowDati_FattDiMassa()
                            End If
                        End If
                    Else
                        GeneraWindowFattDiMassa()
                    End If
                Case "aggiornaavanzamento"
                    Dim chiavejob As Integer = 0
                    ' chiavejob stays 0 when the parameter is absent. Non-numeric text makes
                    ' Integer.Parse throw, and the exception is logged.
                    If (Request("chiavejob") & "").Trim() <> "" Then
                        ' Integer.Parse accepts surrounding spaces, so " 42 " gives 42. A value
                        ' too large for Integer throws and is logged.
                        chiavejob = Integer.Parse(Request("chiavejob"))
                    End If
                    GeneraWindowAvanzamento(chiavejob)
                Case "modificaprezziprodotto"
                    If Request("confermato") & "" = "true" Then
                        Dim msg As String
                        Dim blocchi As Hashtable
                        ' Price changes check the data, then locks, then call
                        ' ModificaPrezziProdotto. A data failure rebuilds
                        ' GeneraWindowModificaPrezziProdotto.
                        msg = ControllaDatiModificaPrezziProdotto()
                        If (msg & "").Trim() = "" Then
                            msg = ""
                            blocchi = New Hashtable
                            msg = ControllaBlocchi(blocchi)
                            If msg = "controlla" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                            ElseIf msg <> "" Then
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                            Else
                                ModificaPrezziProdotto()
                            End If
                        Else
                            GeneraWindowModificaPrezziProdotto()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowModificaPrezziProdotto()
                    End If
                Case "ricalcolaprezzilistino"
                    If Request("confermato") & "" = "true" Then
                        Dim dcBlocchi As New Hashtable
                        ' The list recalculation needs confermato=true and an empty lock result.
                        ' The per-line variant below needs only the lock result.
                        Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                        If strBlocchi = "controlla" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                        ElseIf strBlocchi <> "" Then
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                        Else
                            RicalcolaPrezziListino()
                        End If
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_ricalcolaprezzilistino", Request))
                    End If
                Case "ricalcolaprezzilistinoriga"
                    Dim dcBlocchi As New Hashtable
                    Dim strBlocchi As String = ControllaBlocchi(dcBlocchi)
                    If strBlocchi = "controlla" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, dcBlocchi, Request))
                    ElseIf strBlocchi <> "" Then
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, strBlocchi, Request))
                    Else
                        RicalcolaPrezziListinoRiga()
                    End If
                Case "modificadescrizioneriga"
                    If Request("confermato") & "" = "true" Then
                        ' Description changes have no check. A confirmed post saves, and any other
                        ' value shows the description window, which is shared with the transit
                        ' variant.
                        ModificaDescrizioneRigaFattureVendita()
                    Else
                        GeneraWindowModificaDescrizioneRigaFattureVendita()
                    End If
                Case "modificadescrizionerigaintransito"
                    If Request("confermato") & "" = "true" Then
                        ModificaDescrizioneRigaFattureVenditaInTransito()
                    Else
                        GeneraWindowModificaDescrizioneRigaFattureVendita()
                    End If
                Case "generastamparighefatture"
                    ' GeneraStampaRigheFatture runs directly, as does GeneraStampaTestataFatture
                    ' further below.
                    GeneraStampaRigheFatture()
                Case "copiafattura"
                    If (Request("confermato") & "") = "true" Then
                        Dim msg As String
                        Dim blocchi As Hashtable
                        msg = ControllaDatiCopiaFatt()
                        If (msg & "").Trim() = "" Then
                            ' Here the payment discount check comes before the lock check. Both
                            ' discount outcomes run ControllaBlocchi before CopiaFatt.
                            msg = ControllaScontoPagamentoDefault()
                            If msg = "" Then
                                blocchi = New Hashtable
                                msg = ControllaBlocchi(blocchi)
                                If msg = "controlla" Then
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                                ElseIf msg <> "" Then
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                                Else
                                    CopiaFatt()
                                End If
                            Else
                                If (Request("confermatoscpag") & "").Trim() = "true" Then
                                    blocchi = New Hashtable
                                    msg = ControllaBlocchi(blocchi)
                                    If msg = "controlla" Then
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                                    ElseIf msg <> "" Then
                                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                                    Else
                                        CopiaFatt()
                                    End If
                                Else
                                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_scontopagamento", Request, "", "", "", "&confermatoscpag=true", "confermatoscpag=false"))
                                End If
                            End If
                        Else
                            ' A failing copy check rebuilds GeneraWindowCopiaFatt before adding
                            ' the message.
                            GeneraWindowCopiaFatt()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowCopiaFatt()
                    End If
                Case "exportxlstestata"
                    GeneraStampaTestataFatture()
                Case "dettaglifattele"
                    GeneraWindowDettagliFattEle()
                Case "codainvio"
                    ' The queue window and AggiornaInCoda run directly.
                    GeneraWindowCodaInvioFattEle()
                Case "aggiornaincoda"
                    AggiornaInCoda()
                Case "eliminaincoda"
                    If (Request("confermato") & "") = "true" Then
                        Dim param As String
                        param = ControllaDatiEliminaInCoda()
                        ' ControllaDatiEliminaInCoda must trim to empty before EliminaInCoda runs.
                        If (param & "").Trim() = "" Then
                            EliminaInCoda()
                        Else
                            GeneraWindowCodaInvioFattEle()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, param, Request))
                        End If
                    Else
                        GeneraWindowCodaInvioFattEle()
                        ' The confirmation is added after the queue window, with
                        ' windowcodainviofattele as its target.
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_eliminadacoda", Request, , , "windowcodainviofattele"))
                    End If
                Case "anteprimaxml"
                    ' XML preview and simplified XML skip locks and confirmation. confermato3=true
                    ' bypasses the stamp check, and Errore shows er_anteprimaxml in both.
                    If Request("confermato3") & "" = "true" Then
                        AnteprimaXmlFattura()
                    Else
                        Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                            Case stResult.Vero
                                AnteprimaXmlFattura()
                            Case stResult.Falso
                                GeneraWindowAppBolloVirt()
                            Case stResult.Errore
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_anteprimaxml", Request))
                        End Select
                    End If
                Case "docarchiviatofattele"
                    ' DocArchiviatoXmlFattura runs directly.
                    DocArchiviatoXmlFattura()
                Case "xmlsemplificato"
                    If Request("confermato3") & "" = "true" Then
                        XmlSemplificato()
                    Else
                        Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim(), (Request("chiavefattura") & "").Trim())
                            Case stResult.Vero
                                XmlSemplificato()
                            Case stResult.Falso
                                GeneraWindowAppBolloVirt()
                            Case stResult.Errore
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_anteprimaxml", Request))
                        End Select
                    End If
                Case "escludifattele"
                    If (Request("confermato") & "") = "true" Then
                        ' Exclusion and inclusion each show their own dm_ question until
                        ' confermato is exactly "true".
                        EscludiFattEle()
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_escludifattele", Request))
                    End If
                Case "includifattele"
                    If (Request("confermato") & "") = "true" Then
                        IncludiFattEle()
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_includifattele", Request))
                    End If
                Case "generazip"
                    If (Request("confermato") & "") = "true" Then
                        GeneraZip()
                    Else
                        GeneraWindowZip()
                    End If
                Case "gestionefornautofatt"
                    If (Request("confermato") & "") = "true" Then
                        Dim msg As String
                        msg = ControllaDatiFornitoreAutofattura()
                        If (msg & "").Trim() = "" Then
                            ' ModificaFornitoreAutofattura runs after
                            ' ControllaDatiFornitoreAutofattura trims to empty.
                            ModificaFornitoreAutofattura()
                        Else
                            GeneraWindowFornitoreAutofattura()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowFornitoreAutofattura()
                    End If
                Case "impostaesenzconai"
                    ' Any confermato other than "true" only returns to the invoice card.
                    If (Request("confermato") & "") = "true" Then
                        ImpostaEsenzioneConai()
                    ElseIf (Request("confermato") & "") = "false" Then
                        VaiSchedaFattura()
                    Else
                        VaiSchedaFattura()
                    End If
                Case "applicaesenzione"
                    If (Request("confermato") & "") = "true" Then
                        'Applica l'esenzione alla fattura
                        ApplicaEsenzioneAFattura()
                    Else
                        ' The exemption, the bollo and the header refresh each need confermato to
                        ' be exactly "true". Otherwise their own dm_ question is shown.
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_applicaesenzione", Request))
                    End If
                Case "applicabollo"
                    If (Request("confermato") & "") = "true" Then
                        'Applica il bollo 
                        ApplicaBolloAFattura()
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_applicabollo", Request))
                    End If
                Case "aggiornatestatafattura"
                    If (Request("confermato") & "") = "true" Then
                        'Aggiorna la testata della fattura in base ai dati in testata del cliente
                        AggiornaTestataFatturaVendita()
                    Else
                        Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "dm_aggiornaredatifattura", Request))
                    End If
                Case "gestionelegamiordine"
                    ' GeneraWindowLegamiOrdini is built directly, and EliminaLegameOrdine below
                    ' runs with no confirmation.
                    GeneraWindowLegamiOrdini()
                Case "eliminalegameordine"
                    EliminaLegameOrdine()
                Case "inseriscilegameordine"
                    If (Request("confermato") & "") = "true" Then
                        Dim msg As String
                        msg = ControllaDatiLegameOrdine()
                        If (msg & "").Trim() = "" Then
                            InserisciLegame()
                        Else
                            GeneraWindowInserisciLegameOrdine()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, msg, Request))
                        End If
                    Else
                        GeneraWindowInserisciLegameOrdine()
                    End If
                Case "creafatturaaccontodaordinevendita"
                    If (Request("confermato") & "") = "true" Then
                        ' This action reuses ControllaDatiTrasformaRigheFatturaInTransito, then
                        ' checks locks. It has no header or discount check.
                        Dim tmp As String = ControllaDatiTrasformaRigheFatturaInTransito()
                        If tmp.Trim() = "" Then
                            Dim blocchi As New Hashtable
                            tmp = ControllaBlocchi(blocchi)
                            If tmp = "controlla" Then
                                GeneraWindowDatiTestata()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, blocchi, Request, , , "windowtestata"))
                            ElseIf tmp <> "" Then
                                GeneraWindowDatiTestata()
                                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request, , , "windowtestata"))
                            Else
                                TrasformaOrdinevenditaInFattuaAcconto()
                            End If
                        Else
                            GeneraWindowDatiTestata()
                            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, tmp, Request))
                        End If
                    Else
                        ' A cancelled dialog renders nothing.
                        If (Request("confermato") & "") = "false" Then

                        Else
                            GeneraWindowDatiTestata()
                        End If
                    End If

            End Select

            ' This runs after every action. An informazioni parameter adds its window after
            ' whatever the branch rendered. It is skipped when the branch threw.
            If (Request("informazioni") & "").Trim <> "" Then
                ' The value is passed untrimmed, although the test above trims it, so surrounding
                ' spaces reach the window.
                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request))
            End If
        Catch ex As Exception
            ' Every exception ends here and is only logged. Controls added before the exception
            ' stay on the page, and nothing is added for the error.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
