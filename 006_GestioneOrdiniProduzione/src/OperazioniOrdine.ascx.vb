' Routes one request of a production-order user control to exactly one operation, chosen by the
' azione parameter. Login from the session, the Utility helper and the Language dictionary are
' prepared first, and every branch then uses them. InizializzaValori runs after the dictionary
' load and before the dispatch. Most operations take two rounds. A first request builds an input
' or confirmation window; a later request with confermato set runs a ControllaDati check, then
' either performs the change or rebuilds the window with the returned message added after it.
' Exceptions from any branch are logged, not raised.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.UI.WebControls
Imports OnBarcode.Barcode
Imports OnBarcode.Barcode.WinForms
Partial Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' This is the only entry point of the control. Each request carries azione, the operation
    ''' name, and usually confermato, the confirmation state, and runs exactly one branch. That
    ''' branch either performs the operation or adds windows to Me.Controls.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Login and Utility are set before the Try because the Catch below uses both. If the
        ' session has no PWLOGIN entry, or it is not the type Login expects, the failure happens
        ' here, outside the Try, so Utility.LogRecord never records it.
        Login = Session("PWLOGIN") : Utility = New TelnoVan.TelnoVan(Login)
        ' The Try starts only once Login and Utility exist, so the Catch can always call
        ' Utility.LogRecord with Login.Utente. A failure anywhere from the dictionary load to the
        ' end of the chosen branch is caught here.
        Try
            'SETTAGGIO DIZIONARIO
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")
            ' InizializzaValori is called once per request, after Language is loaded and before
            ' azione is read, so it runs before any branch. If it throws, the dispatch is skipped
            ' altogether and only the log entry remains.
            InizializzaValori()
            ' The action name is made null-safe with & "", trimmed and lowercased, so
            ' "RilasciaOrdine " matches "rilasciaordine". An empty or unknown action falls through
            ' every Case and adds nothing to the page.
            Select Case (Request("azione") & "").Trim.ToLower
                'STAMPE E VISUALIZZAZIONI
                Case "stampadistintaprz"
                    ' This is the common shape of the cases below. A request without
                    ' confermato=true only builds the input window. The window posts back with
                    ' confermato=true. The ControllaDati* check returns "" on success, otherwise a
                    ' message key such as those starting at_ or dm_. On failure the window is
                    ' rebuilt and the message is added after it.
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Validation happens only on the confirmed round. The first round never
                        ' calls ControllaDatiStampaDistinta, so the print window opens even when
                        ' the request carries no usable data yet.
                        Dim ret As String = ControllaDatiStampaDistinta()
                        If (ret & "").Trim = "" Then
                            ' Because ret is passed through & "", a check that returns Nothing
                            ' counts as success just like one that returns "", and
                            ' StampaDistintaPrz runs.
                            StampaDistintaPrz()
                        Else
                            GeneraWindowStampaDistintaPrz()
                            ' The message window is added after the form, so it comes later in
                            ' Controls and renders after it. The form is rebuilt from the same
                            ' Request, so the submitted request stays available to it.
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        ' The first round builds the input window alone, with no check and no
                        ' message.
                        GeneraWindowStampaDistintaPrz()
                    End If
                Case "stampapdf"
                    ' This case does not read confermato at all; StampaPDFOrdine runs on the first
                    ' request.
                    StampaPDFOrdine()
                Case "stampatavole"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' The table print keeps the same two-round shape, with
                        ' ControllaDatiStampaTavola as its gate. A failed check rebuilds
                        ' GeneraWindowStampaTavole, followed by the message window.
                        Dim ret As String = ControllaDatiStampaTavola()
                        If (ret & "").Trim = "" Then
                            StampaTavola()
                        Else
                            GeneraWindowStampaTavole()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowStampaTavole()
                    End If
                ' RimuoviOrdineAMaga and InviaOrdineAMaga run on the first request. This dispatch
                ' gives neither a confirmation nor a validation round, so any check happens inside
                ' those methods or not at all.
                Case "rimuovidacoda" : RimuoviOrdineAMaga()
                Case "inviaordineamaga" : InviaOrdineAMaga()
                Case "gestiscivariantivers"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Version variants follow the two-round shape, gated by
                        ' ControllaDatiVariantiVers; GeneraWindowVariantiVers is rebuilt when the
                        ' check refuses.
                        Dim ret As String = ControllaDatiVariantiVers()
                        ' Unlike the other cases, the return is not passed through & "" before
                        ' Trim. A Nothing return would throw and end in the Catch with no window
                        ' shown.
                        If ret.Trim = "" Then
                            GestisciVariantiVers()
                        Else
                            GeneraWindowVariantiVers()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowVariantiVers()
                    End If
                Case "gestiscivariantifase"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaDatiVariantiFase()
                        ' As above, ret.Trim requires ControllaDatiVariantiFase to return a
                        ' non-Nothing string.
                        If ret.Trim = "" Then
                            ' The phase variant mirrors the version variant with its own check,
                            ' window and action method; the two cases share none of them.
                            GestisciVariantiFase()
                        Else
                            GeneraWindowVariantiFase()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowVariantiFase()
                    End If
                Case "slegacommessa"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Unlinking runs with no ControllaDati step; the confirmed request goes
                        ' straight to GestisciSlegaCommessa.
                        GestisciSlegaCommessa()
                    Else
                        ' The first round shows only the fixed dm_slegacommessa dialog; no form
                        ' window is built for this action.
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_slegacommessa", Request))
                    End If
                ' stampaetichette only opens a window and has no confirmed branch. The separate
                ' stampaetichetta action, with its own check, is the one that calls
                ' StampaEtichetta.
                Case "stampaetichette" : GeneraWindowStampaEtichette()
                Case "impostapriorita"
                    ' Priority setting has no ControllaDati step. A trimmed confermato of "true"
                    ' calls SettaPriorita directly, and any other value shows the priority window.
                    If (Request("confermato") & "").Trim = "true" Then SettaPriorita() Else GeneraWindowSettaPriorita()
                ' confermaversamenti acts on the first request and versamentitemporanei only shows
                ' a window; neither reads confermato.
                Case "confermaversamenti" : ConfermaVersamentiTemp()
                Case "versamentitemporanei" : GeneraWindowVersTemp()
                Case "stampaetichetta"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaDatiStampaEtichetta()
                        If (ret & "").Trim = "" Then
                            StampaEtichetta()
                        Else
                            GeneraWindowStampaEtichetta()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowStampaEtichetta()
                    End If
                Case "richiestapassaggioascheda"
                    ' Without confermato="true" this case adds nothing; there is no dialog branch.
                    ' The value is compared without Trim, so a padded " true" does not match.
                    If (Request("confermato") & "") = "true" Then
                        ApriSchedaListaMovimentazione()
                    End If
                ' Release from the list runs immediately. rilasciaordine below instead has a
                ' window, a check and a separate delete-program branch.
                Case "rilasciaordinedaelenco" : RilasciaOrdineDaElenco()
                Case "rilasciaordine"
                    ' As with richiestapassaggioascheda, confermato is compared here without Trim,
                    ' so only the exact text "true" confirms. The earlier cases that call Trim
                    ' also accept surrounding spaces.
                    If (Request("confermato") & "") = "true" Then
                        ' ControllaDatiRilasciaOrdine decides between releasing and reopening the
                        ' release window. The mass release case below shares the same check.
                        Dim ret As String = ControllaDatiRilasciaOrdine()
                        If (ret & "").Trim = "" Then
                            RilasciaOrdine()
                        Else
                            ' Here the error is passed both to the release window itself and to
                            ' the message window stacked on it.
                            GeneraWindowRilasciaOrdine(ret)
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "") = "eliminaprogramma" Then
                        ' The eliminaprogramma value bypasses ControllaDatiRilasciaOrdine, so
                        ' deleting the program is never blocked by the release checks.
                        EliminaProgrammaOrdine()
                    Else
                        ' Any value other than "true" or "eliminaprogramma", including none, opens
                        ' the release window through the call without an error argument.
                        GeneraWindowRilasciaOrdine()
                    End If
                Case "rilasciaordinemassivo"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiRilasciaOrdine()
                        If (ret & "").Trim = "" Then
                            ' Mass release reuses the single-release check and window; only
                            ' RilasciaOrdineMassivo and EliminaProgrammaOrdineMassivo differ. A
                            ' change to ControllaDatiRilasciaOrdine therefore affects both
                            ' actions.
                            RilasciaOrdineMassivo()
                        Else
                            GeneraWindowRilasciaOrdine(ret)
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "") = "eliminaprogramma" Then
                        EliminaProgrammaOrdineMassivo()
                    Else
                        GeneraWindowRilasciaOrdine()
                    End If

                Case "saldaordineproduzione"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiSaldaOrdineProduzione()
                        If (ret & "").Trim = "" Then
                            SaldaOrdineProduzione()
                        Else
                            ' For closing, deleting and reopening an order, a failed check shows
                            ' only the message. The confirmation window is not rebuilt.
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        ' The first round builds the closing confirmation window.
                        ' ControllaDatiSaldaOrdineProduzione is not run until the user confirms.
                        GeneraWindowSaldaOrdineProduzione()
                    End If
                Case "eliminaordineproduzione"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiEliminaOrdineProduzione()
                        If (ret & "").Trim = "" Then
                            ' Deletion runs only when ControllaDatiEliminaOrdineProduzione returns
                            ' an empty or Nothing result.
                            EliminaOrdineProduzione()
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        ' The first round builds the delete confirmation window, with no check.
                        GeneraWindowEliminaOrdineProduzione()
                    End If

                Case "riapriordineproduzione"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiRiapriOrdineProduzione()
                        If (ret & "").Trim = "" Then
                            ' Reopening runs only after ControllaDatiRiapriOrdineProduzione
                            ' returns empty; the first round shows
                            ' GeneraWindowRiapriOrdineProduzione.
                            RiapriOrdineProduzione()
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowRiapriOrdineProduzione()
                    End If
                ' These four view actions build their window or view on the first request and
                ' never read confermato.
                Case "visualizzadifettosita" : GeneraWindowVisualizzaDifettosita()
                Case "visualizzatavolaprodotto" : VisualizzaTavolaProdotto()
                Case "distintaetavola" : VisualizzaTavolaDistinta()
                Case "visualizzapause" : GeneraWindowVisualizzaPause()

                Case "modificarilevazione"
                    If (Request("confermato") & "") = "true" Then
                        ' Editing a reading is validated by ControllaDatiModificaRilevazione only
                        ' on "true"; the pause and defect deletions below skip that check.
                        Dim ret As String = ControllaDatiModificaRilevazione()
                        If (ret & "").Trim = "" Then
                            ModificaRilevazione()
                        Else
                            GeneraWindowModificaRilevazione()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "") = "eliminapausa" Then
                        ' eliminapausa and eliminadifettosita call the same
                        ' EliminaPausaRilevazione and EliminaDifettositaRilevazione here and in
                        ' versamentomanuale, so both windows share these sub-commands.
                        EliminaPausaRilevazione()
                    ElseIf (Request("confermato") & "") = "eliminadifettosita" Then
                        EliminaDifettositaRilevazione()
                    Else
                        GeneraWindowModificaRilevazione()
                    End If

                ' Inserting a reading and closing that insertion are separate actions, each
                ' running on the first request with no check in this dispatch.
                Case "inseriscirilevazione" : InserisciRilevazione()
                Case "chiusurainseriscirilevazione" : ChiusuraInserisciRilevazione()
                Case "versamentomanuale"
                    If (Request("confermato") & "") = "true" Then
                        ' Manual posting has the same four-way split on confermato as
                        ' modificarilevazione, with ControllaDatiVersamentoManuale gating only
                        ' "true".
                        Dim ret As String = ControllaDatiVersamentoManuale()
                        If (ret & "").Trim = "" Then
                            VersamentoManuale()
                        Else
                            GeneraWindowVersamentoManuale()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "") = "eliminapausa" Then
                        EliminaPausaRilevazione()
                    ElseIf (Request("confermato") & "") = "eliminadifettosita" Then
                        EliminaDifettositaRilevazione()
                    Else
                        GeneraWindowVersamentoManuale()
                    End If
                Case "modificafaseproduzione"
                    If (Request("confermato") & "") = "true" Then
                        ' ControllaDatiModificaFase gates the edit. The window is
                        ' GeneraWindowFaseProduzione, the same one used for adding a phase, so
                        ' that window serves both actions.
                        Dim ret As String = ControllaDatiModificaFase()
                        If (ret & "").Trim = "" Then
                            ModificaFase()
                        Else
                            GeneraWindowFaseProduzione()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowFaseProduzione()
                    End If
                Case "aggiungifaseproduzione"
                    If (Request("confermato") & "") = "true" Then
                        ' Adding a phase uses its own check, ControllaDatiAggiungiFaseProduzione,
                        ' but rebuilds the shared phase window on failure.
                        Dim ret As String = ControllaDatiAggiungiFaseProduzione()
                        If (ret & "").Trim = "" Then
                            AggiungiFaseProduzione()
                        Else
                            GeneraWindowFaseProduzione()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowFaseProduzione()
                    End If
                Case "eliminafaseproduzione"
                    ' "true" deletes the phase. "false" means the user declined, so nothing is
                    ' added. Any other value, including a missing one, asks for confirmation.
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Deleting a phase has no ControllaDati step; confirmation alone is the
                        ' gate.
                        EliminaFaseProduzione()
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowEliminaFaseProduzione()
                    End If
                Case "generareportrilevazioniprod"
                    If (Request("confermato") & "") = "true" Then
                        ' Both reading reports open GeneraWindowReportRilevazioniProd. Which
                        ' generator runs on confirmation depends only on the azione of the
                        ' confirming request.
                        GeneraReportRilevazioniProd()
                    Else
                        GeneraWindowReportRilevazioniProd()
                    End If
                Case "generareportrilevazioniprodraggr"
                    If (Request("confermato") & "") = "true" Then
                        GeneraReportRilevazioniProdRaggr()
                    Else
                        GeneraWindowReportRilevazioniProd()
                    End If
                Case "generareportscartiprodimpianto"
                    ' For scrap reports, confermato selects the output format. "pdf" and "excel"
                    ' generate the report directly, and any other value shows the options window.
                    If (Request("confermato") & "") = "pdf" Then
                        ' The match is exact and case sensitive, so "PDF" or " pdf" falls through
                        ' to the options window.
                        GeneraReportPDFScartiProdImpianto()
                    ElseIf (Request("confermato") & "") = "excel" Then
                        GeneraReportExcelScartiProdImpianto()
                    Else
                        GeneraWindowReportScartiProd()
                    End If
                Case "generareportscartiprodlinea"
                    If (Request("confermato") & "") = "pdf" Then
                        ' The line variant keeps the same pdf/excel split and shares
                        ' GeneraWindowReportScartiProd with the plant variant.
                        GeneraReportPDFScartiProdLinea()
                    ElseIf (Request("confermato") & "") = "excel" Then
                        GeneraReportExcelScartiProdLinea()
                    Else
                        GeneraWindowReportScartiProd()
                    End If
                Case "velvoro_generareportscartiprodlinea"
                    If (Request("confermato") & "") = "pdf" Then
                        ' The VELVORO_ variants keep the same split and window. Only the generator
                        ' methods differ, so all four scrap actions share one options window.
                        VELVORO_GeneraReportPDFScartiProdLinea()
                    ElseIf (Request("confermato") & "") = "excel" Then
                        VELVORO_GeneraReportExcelScartiProdLinea()
                    Else
                        GeneraWindowReportScartiProd()
                    End If
                Case "velvoro_generareportscartiprodimpianto"
                    If (Request("confermato") & "") = "pdf" Then
                        VELVORO_GeneraReportPDFScartiProdImpianto()
                    ElseIf (Request("confermato") & "") = "excel" Then
                        VELVORO_GeneraReportExcelScartiProdImpianto()
                    Else
                        GeneraWindowReportScartiProd()
                    End If
                Case "eliminarilevazione"
                    If (Request("confermato") & "") = "true" Then
                        ' Deleting a reading has no check; the first round only builds its
                        ' confirmation window.
                        EliminaRilevazione()
                    Else
                        GeneraWindowEliminaRilevazione()
                    End If
                Case "distribuisciqprod"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiDistribuisciQuantitaProd()
                        If (ret & "").Trim = "" Then
                            ' DistribuisciQuantitaProd runs only after
                            ' ControllaDatiDistribuisciQuantitaProd returns empty; a refusal
                            ' rebuilds the distribution form with the message.
                            DistribuisciQuantitaProd()
                        Else
                            GeneraWindowDistribuisciQuantitaProd()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowDistribuisciQuantitaProd()
                    End If
                ' The result of ControllaDatiVersamenti has four outcomes. Empty means post the
                ' quantities. at_quantitaversataprecedente means the previous phase's quantity is
                ' involved, and posting goes ahead only when forzaversafaseprec=true was sent
                ' back. azione_chiediscarti means ask for the real scrap first. Any other value is
                ' an error shown over the form.
                Case "versaquantita"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiVersamenti()
                        If (ret & "").Trim = "" Then
                            ' Versamenti is reached three ways in this case: a clean check, the
                            ' forced previous-phase branch and the true2 round. Any change to it
                            ' affects all three.
                            Versamenti()
                        ElseIf (ret & "").Trim = "at_quantitaversataprecedente" Then
                            ' In VB, & binds tighter than =, so this compares
                            ' (Request("forzaversafaseprec") & "") with "true". A missing
                            ' parameter becomes "" and selects the force prompt.
                            If Request("forzaversafaseprec") & "" = "true" Then
                                Versamenti()
                            Else
                                GeneraWindowForzaVersaQtaFasePrecedente()
                            End If
                        ElseIf (ret & "").Trim = "azione_chiediscarti" Then
                            ' The real-scrap window takes the place of the posting form. The true2
                            ' branch below is where a request confirming real scrap is handled.
                            GeneraWindowScartiReali()
                        Else
                            GeneraWindowVersamenti()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "") = "true2" Then
                        ' On the true2 round only ControllaDatiScartiReali runs.
                        ' ControllaDatiVersamenti and its at_quantitaversataprecedente outcome are
                        ' not checked again before Versamenti.
                        Dim ret As String = ControllaDatiScartiReali()
                        If (ret & "").Trim = "" Then
                            Versamenti()
                        Else
                            GeneraWindowScartiReali()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        ' The first request checks pickings before showing the form.
                        ' at_quantitaversataprecedente is only a warning, so the form is shown
                        ' with the message on top. Any other non-empty result replaces the form
                        ' with the message alone.
                        Dim ret As String = ControllaPrelieviPerVersamento()
                        If (ret & "").Trim = "" Then
                            GeneraWindowVersamenti()
                        ElseIf (ret & "").Trim = "at_quantitaversataprecedente" Then
                            GeneraWindowVersamenti()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    End If
                Case "richiediqtaagg"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaPrelieviPerVersamento()
                        If (ret & "").Trim = "" Then
                            ' On confirmation the picking check runs again. Here any non-empty
                            ' result, at_quantitaversataprecedente included, rebuilds the
                            ' extra-quantity window with the message instead of continuing.
                            ContinuaInserimentoVersamento()
                        Else
                            GeneraWindowQuantitaAggiuntive()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowQuantitaAggiuntive()
                    End If
                ' modificaversamenti opens the same posting window as versaquantita but skips
                ' ControllaPrelieviPerVersamento.
                Case "modificaversamenti" : GeneraWindowVersamenti()
                Case "eliminaversamento"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Deleting a posting needs only a trimmed "true". Any other value shows
                        ' the posting window again, not a dedicated dialog.
                        EliminaVersamento()
                    Else
                        GeneraWindowVersamenti()
                    End If
                Case "visualizzacaricoprod" : GeneraWindowVisualizzaCaricoProd()
                ' The load report comes in two output forms, one per action, and both run on the
                ' first request.
                Case "stampacaricoprod" : GeneraReportCaricoProduzione()
                Case "stampacaricoprodxls" : GeneraReportCaricoProduzioneXLS()
                Case "inseriscinotatestata"
                    If (Request("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiNotaTestata()
                        ' errore is compared with "" directly. In VB a Nothing string equals ""
                        ' under =, so a Nothing result also counts as valid and
                        ' InserisciNotaTestata runs.
                        If errore = "" Then
                            InserisciNotaTestata()
                        Else
                            GeneraWindowOperazioniNoteTestata()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    Else
                        GeneraWindowOperazioniNoteTestata()
                    End If
                Case "modificanotatestata"
                    If (Request("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiNotaTestata()
                        If errore = "" Then
                            ' Editing a header note shares ControllaDatiNotaTestata and the note
                            ' window with insertion; only the final call differs.
                            ModificaNotaTestata()
                        Else
                            GeneraWindowOperazioniNoteTestata()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    Else
                        GeneraWindowOperazioniNoteTestata()
                    End If
                Case "eliminanotatestata"
                    If (Request("confermato") & "") = "true" Then
                        ' Deleting the header note has no check beyond the exact "true".
                        EliminaNotaTestata()
                    ElseIf (Request("confermato") & "") = "false" Then
                        ' "false" means the delete was declined, so the user is sent back to the
                        ' order card instead of getting an empty page.
                        VaiSchedaOrdine()
                    Else
                        GeneraWindowEliminaNotaTestata()
                    End If
                Case "prelievoperproduzione"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiPrelievoPerProduzione()
                        If (ret & "").Trim = "" Then
                            PrelievoPerProduzione()
                        Else
                            ' A failed picking check only rebuilds the picking window; no separate
                            ' message window is added in this case.
                            GeneraWindowPrelievoPerProduzione()
                        End If
                    Else
                        GeneraWindowPrelievoPerProduzione()
                    End If
                    'PRELIEVO CON BARCODE
                Case "prelievoperproduzioneconbarcode"
                    ' With barcode picking, confermato is a sub-command. "true" confirms the
                    ' collected pickings; "aggiungiprelievo", "eliminaprelievo" and
                    ' "chiusuraprelievi" act on single lines or close the session. Any other value
                    ' shows the barcode window.
                    If (Request("confermato") & "") = "true" Then
                        ' Each sub-command is an exact, case sensitive match without Trim.
                        ' Confirming, adding, deleting and closing all run without a ControllaDati
                        ' step in this dispatch.
                        ConfermaPrelieviConBarcode()
                    ElseIf (Request("confermato") & "") = "aggiungiprelievo" Then
                        AggiungiPrelievoConBarCode()
                    ElseIf (Request("confermato") & "") = "eliminaprelievo" Then
                        EliminaPrelievoConBarcode()
                    ElseIf (Request("confermato") & "") = "chiusuraprelievi" Then
                        ChiusuraPrelieviConBarCode()
                    Else
                        GeneraWindowPrelievoPerProduzioneConBarCode()
                    End If
                ' Opening the component picking window needs no parameters checked here.
                Case "gestioneprelievocomponente" : GeneraWindowGestionePrelievoComponente()
                Case "inserisciprelievocomponente"
                    ' There is no confirmation round here. The insert is validated straight away
                    ' and, on failure, the management window is rebuilt.
                    Dim ret As String = ControllaDatiInserisciPrelievoComponente()
                    If (ret & "").Trim = "" Then
                        ' InserisciPrelievoComponente runs only when
                        ' ControllaDatiInserisciPrelievoComponente returns empty.
                        InserisciPrelievoComponente()
                    Else
                        GeneraWindowGestionePrelievoComponente()
                    End If
                ' Removing a component picking runs at once, with no confirmation.
                Case "eliminaprelievocomponente" : EliminaPrelievoComponente()
                ' Shows the subcontract orders for a phase; creation is the separate
                ' creacontolavorodafase action.
                Case "visualizzaordinicontolavoro" : GeneraWindowOrdiniContoLavoroDaFase()
                Case "creacontolavorodafase"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim errore As String = ControllaDatiCreaContoLavoroDaFase()
                        If (errore & "").Trim = "" Then
                            ' ControllaBlocchi fills blocchi and returns one of three results.
                            ' "controlla" means the entries in blocchi must be shown through the
                            ' PWWindow overload that takes a Hashtable. Any other non-empty text
                            ' is a single message. Empty means nothing blocks the operation.
                            Dim blocchi As New Hashtable
                            errore = ControllaBlocchi(blocchi)
                            If errore = "controlla" Then
                                GeneraWindowCreaContoLavoroDaFase()
                                ' The trailing "windowcreacontolavorodafase" is passed to the
                                ' message window together with the blocchi table. The same pattern
                                ' with "windowdatitestataordine" is used for inserting and copying
                                ' an order.
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, blocchi, Request, "", "", "windowcreacontolavorodafase"))
                            ElseIf errore <> "" Then
                                GeneraWindowCreaContoLavoroDaFase()
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowcreacontolavorodafase"))
                            Else
                                ' CreaContoLavoroDaFase runs only when both checks return empty.
                                ' If ControllaDatiCreaContoLavoroDaFase passes but
                                ' ControllaBlocchi returns "controlla", the request stops at the
                                ' window that lists the blocchi entries.
                                CreaContoLavoroDaFase()
                            End If
                        Else
                            GeneraWindowCreaContoLavoroDaFase()
                            ' A failed data check uses the plain overload, without the target
                            ' window name, and ControllaBlocchi is never called in that case.
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    Else
                        GeneraWindowCreaContoLavoroDaFase()
                    End If
                    'distinta produzione
                    'inserisci combinazione distinta
                Case "inseriscicombinazione"
                    ' azione2 selects the sub-operation. The two insert variants need
                    ' chiavedettaglio and all three of risposta1, risposta2 and risposta3 to be
                    ' non-empty. Otherwise the combination window is shown again so the missing
                    ' answers can be given.
                    If (Request("azione2") & "") = "inseriscicombinazione" Then
                        ' & binds before <>, so this reads (Request("chiavedettaglio") & "") <>
                        ' "", null-safe like the other tests.
                        If Request("chiavedettaglio") & "" <> "" Then
                            If (Request("risposta1") & "") <> "" AndAlso (Request("risposta2") & "") <> "" AndAlso (Request("risposta3") & "") <> "" Then
                                ' With chiavedettaglio present and all three answers given, the
                                ' combination is inserted. A single empty answer, for example
                                ' risposta3="", sends the request back to
                                ' GeneraWindowNuovaCombinazione.
                                InserisciCombinazionePresseStampiMescoleSuOrdine()
                            Else
                                GeneraWindowNuovaCombinazione()
                            End If
                        Else
                            GeneraWindowNuovaCombinazione()
                        End If
                    ElseIf (Request("azione2") & "") = "inseriscicombinazionedaordine" Then
                        If Request("chiavedettaglio") & "" <> "" Then
                            If (Request("risposta1") & "") <> "" AndAlso (Request("risposta2") & "") <> "" AndAlso (Request("risposta3") & "") <> "" Then
                                ' The _DaOrdine variant needs the same key and answers; only the
                                ' insert method differs.
                                InserisciCombinazionePresseStampiMescoleSuOrdine_DaOrdine()
                            Else
                                GeneraWindowNuovaCombinazione()
                            End If
                        Else
                            GeneraWindowNuovaCombinazione()
                        End If
                    ElseIf (Request("azione2") & "") = "inseriscipressacombinazione" Then
                        ' Adding a press to a combination needs neither chiavedettaglio nor the
                        ' answer parameters in this dispatch.
                        InserisciPressaCombinazione()
                    Else
                        ' An unknown or missing azione2 shows the combination window.
                        GeneraWindowNuovaCombinazione()
                    End If
                Case "gestionenotecombinazione"
                    ' Here azione2 drives the note sub-operation, and only editing a note uses a
                    ' confirmation flag, confermato2.
                    Select Case Request("azione2") & ""
                        ' azione2 is matched exactly, without Trim or ToLower, so "InserisciNota"
                        ' or a padded value falls to Case Else and only shows the notes window.
                        Case "inseriscinota" : InserisciNotaCombinazione()
                        Case "modificanota"
                            If (Request("confermato2") & "") = "true" Then
                                ' Only "true" in confermato2 saves the edit; the plain confermato
                                ' parameter plays no part in note handling.
                                ModificaNotaCombinazione()
                            Else
                                GeneraWindowNoteCombinazione()
                            End If
                        Case "eliminanota" : EliminaNotaCombinazione()
                        Case Else
                            GeneraWindowNoteCombinazione()
                    End Select
                    'cartellino
                Case "htpwindowcartellinostampaggio"
                    ' A non-empty numcartellini means the count has been entered, so the tag is
                    ' printed. Without it the input window is shown.
                    If (Request("numcartellini") & "") <> "" Then
                        ' The print runs as soon as numcartellini is non-empty. Its value is not
                        ' checked in this dispatch, so any parsing happens inside the print
                        ' method.
                        GALDANEXCartellinoStampaggio_GeneraStampa()
                    Else
                        GALDANEXCartellinoStampaggio_GeneraWindow()
                    End If
                    'schedaproduzione
                Case "htpschedaproduzione" : GALDANEXShedaProduzione_GeneraStampa()
                    'parametri macchinari
                Case "htpparametrimacchina" : GALDANEXParametriMacchina_GeneraStampa()
                ' These GALDANEX prints run on the first request with no window or check.
                Case "htpcartelloproduzione" : GALDANEXCartelloProduzione_GeneraStampa()


                Case "informazioni"
                    ' The informazioni value from the request is handed as is to the message
                    ' window as its message.
                    Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request))
                Case "informazionirecordlock"
                    ' usercode goes through Utility.SessionDecryptData with the current
                    ' Session.SessionID, and the window receives that result, not the raw
                    ' parameter.
                    GeneraWindowInformazioniRecordLock(Utility.SessionDecryptData(Session.SessionID, Request("usercode")))
                Case "informazionirecordlocksincronizza"
                    ' The sync variant decrypts usercode the same way before building its window.
                    GeneraWindowInformazioniRecordLockSincronizza(Utility.SessionDecryptData(Session.SessionID, Request("usercode")))
                Case "confermaordineproduzione"
                    ' Order confirmation runs on the first request with no window or check in this
                    ' dispatch.
                    ConfermaOrdineProduzione()
                Case "inserisciordine"
                    If (Request("confermato") & "") = "true" Then
                        ' Insertion runs two checks in order. ControllaDatiInserisciOrdine comes
                        ' first, and ControllaBlocchi is reached only when it returns empty.
                        Dim errore As String = ControllaDatiInserisciOrdine()
                        If (errore & "").Trim = "" Then
                            Dim blocchi As New Hashtable
                            errore = ControllaBlocchi(blocchi)
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataOrdine()
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, blocchi, Request, "", "", "windowdatitestataordine"))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataOrdine()
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowdatitestataordine"))
                            Else
                                ' InserisciOrdine runs only when both the data check and
                                ' ControllaBlocchi return empty.
                                InserisciOrdine()
                            End If
                        Else
                            GeneraWindowDatiTestataOrdine()
                            ' A failed data check uses the plain overload, so the
                            ' windowdatitestataordine argument is passed only for results coming
                            ' from ControllaBlocchi.
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    Else
                        GeneraWindowDatiTestataOrdine()
                    End If
                Case "copiaordine"
                    If (Request("confermato") & "") = "true" Then
                        ' Copying runs the insert-order checks first and the copy-specific checks
                        ' only if those pass. A non-empty insert error therefore never reaches
                        ' ControllaDatiCopiaOrdine.
                        Dim errore As String = ControllaDatiInserisciOrdine()
                        If (errore & "").Trim = "" Then
                            errore = ControllaDatiCopiaOrdine()
                        End If
                        ' dm_imballi is handled before the blocchi check. It opens a dialog that
                        ' carries the extra query text "&confermaimballi=true", so
                        ' ControllaBlocchi and CopiaOrdine do not run on this round.
                        If (errore & "").Trim = "dm_imballi" Then
                            GeneraWindowDatiTestataOrdine()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "windowdatitestataordine", "", "&confermaimballi=true"))
                        ElseIf (errore & "").Trim = "" Then
                            Dim blocchi As New Hashtable
                            errore = ControllaBlocchi(blocchi)
                            If errore = "controlla" Then
                                GeneraWindowDatiTestataOrdine()
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, blocchi, Request, "", "", "windowdatitestataordine"))
                            ElseIf errore <> "" Then
                                GeneraWindowDatiTestataOrdine()
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request, "", "", "windowdatitestataordine"))
                            Else
                                ' CopiaOrdine runs only after the insert checks, the copy checks
                                ' and ControllaBlocchi have all returned empty.
                                CopiaOrdine()
                            End If
                        Else
                            GeneraWindowDatiTestataOrdine()
                            ' Any other failure, from either ControllaDatiInserisciOrdine or
                            ' ControllaDatiCopiaOrdine, is shown through the plain overload after
                            ' the header window.
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    Else
                        GeneraWindowDatiTestataOrdine()
                    End If
                Case "modificaordine"

                    If (Request("confermato") & "") = "true" Then
                        ' Editing an order runs only ControllaDatiModificaOrdine. ControllaBlocchi
                        ' is used when inserting and copying, not when editing.
                        Dim ret As String = ControllaDatiModificaOrdine()
                        If (ret & "").Trim = "" Then
                            ModificaOrdine()
                        Else
                            GeneraWindowDatiTestataOrdine()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowDatiTestataOrdine()
                    End If
                Case "sbloccacontatoreordine"
                    ' Unlocking the order counter runs on the first request with no confirmation.
                    SbloccaContatoreOrdine()

                    'MOVIMENTA QUANTITA'
                Case "movimentaquantita"
                    ' These are the same picking checks as the first round of versaquantita.
                    ' at_quantitaversataprecedente still shows the form with the warning, and any
                    ' other message replaces it.
                    Dim ret As String = ControllaPrelieviPerVersamento()
                    If (ret & "").Trim = "" Then
                        ' A clean picking check and the previous-phase warning both show the
                        ' movement form; the only difference is the message added after it.
                        GeneraWindowMovimentaQuantita()
                    ElseIf (ret & "").Trim = "at_quantitaversataprecedente" Then
                        GeneraWindowMovimentaQuantita()
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                    End If
                Case "inseriscimovimentaquantita"
                    ' This is the same outcome rule as confirmed versaquantita, but without the
                    ' scrap step. at_quantitaversataprecedente needs forzaversafaseprec=true to
                    ' insert.
                    Dim ret As String = ControllaDatiMovimentaQuantita()
                    If (ret & "").Trim = "" Then
                        ' Insertion runs directly when ControllaDatiMovimentaQuantita returns
                        ' empty; this action has no confermato round of its own.
                        InserisciMovimentazioneQuantita()
                    ElseIf (ret & "").Trim = "at_quantitaversataprecedente" Then
                        If Request("forzaversafaseprec") & "" = "true" Then
                            InserisciMovimentazioneQuantita()
                        Else
                            GeneraWindowForzaVersaQtaFasePrecedente()
                        End If

                    Else
                        ' Any other message replaces the form entirely; the movement window is not
                        ' rebuilt.
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                    End If
                Case "eliminamovimentaquantita"
                    ' Deleting a movement has no confirmation or check in this dispatch.
                    EliminaMovimentazioneQuantita()
                Case "modificamovimentaquantita"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Editing a movement needs a trimmed "true" and no ControllaDati step.
                        ModificaMovimentazioneQuantita()
                    Else
                        GeneraWindowModificaMovimentaQuantita()
                    End If
                    'COMPONENTI DISTINTA
                Case "modificacomponentedistintaordine"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Editing a component reuses the add-component check and window, so
                        ' ControllaDatiAggiungiComponenteDistintaOrdine validates both actions.
                        Dim ret As String = ControllaDatiAggiungiComponenteDistintaOrdine()
                        If (ret & "").Trim = "" Then
                            ModificaComponenteDistintaOrdine()
                        Else
                            GeneraWindowAggiungiComponenteDistintaOrdine()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowAggiungiComponenteDistintaOrdine()
                    End If
                Case "aggiungicomponentedistintaordine"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaDatiAggiungiComponenteDistintaOrdine()
                        If (ret & "").Trim = "" Then
                            AggiungiComponenteDistintaOrdine()
                        Else
                            GeneraWindowAggiungiComponenteDistintaOrdine()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowAggiungiComponenteDistintaOrdine()
                    End If
                Case "eliminacomponentedistinta"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' A "false" value leaves the page empty. The close and reopen cases for
                        ' components, programs and phases below handle it the same way.
                        EliminaComponenteDistinta()
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowEliminaComponenteDistinta()
                    End If
                Case "eliminacomponentidistintamassivo"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' The mass delete does not test chiavicomponenti again; the
                        ' empty-selection guard applies only on the first round.
                        EliminaComponentiDistintaMassivo()
                    Else
                        ' If no component keys are selected, a warning replaces the confirmation
                        ' dialog, so the mass delete cannot be confirmed on an empty selection.
                        If (Request("chiavicomponenti") & "").Trim = "" Then
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_nessuncomponenteselezionato", Request))
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminacomponentidistintamassivo", Request))
                        End If
                    End If
                Case "saldacomponentedistinta"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Closing and reopening a component follow the phase-delete shape: "true"
                        ' acts, "false" adds nothing, and anything else asks for confirmation.
                        SaldaComponenteDistinta()
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowSaldaComponenteDistinta()
                    End If
                Case "riapricomponentedistinta"
                    If (Request("confermato") & "").Trim = "true" Then
                        RiapriComponenteDistinta()
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowRiapriComponenteDistinta()
                    End If
                ' Lot changes for components are spread over three actions: one shows the window,
                ' and the other two delete or add a reading at once.
                Case "gestionecambiolottocomponentihtp" : GeneraWindowCambioLottoComponentiGALDANEX()

                Case "eliminarilevazionecambiolottocomponentihtp" : EliminaRilevazioneCambioLottoComponentiGALDANEX()
                Case "aggiungirilevazionecambiolottocomponentihtp" : AggiungiRilevazioneCambioLottoComponentiGALDANEX()
                Case "versaquantitaprogramma"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' On confirmation VersaQuantitaProgramma runs without repeating
                        ' ControllaPrelieviPerVersamento.
                        VersaQuantitaProgramma()
                    Else
                        ' Confirmed posts skip the picking check. It runs only before the form is
                        ' shown.
                        Dim ret As String = ControllaPrelieviPerVersamento()
                        If (ret & "").Trim = "" Then
                            ' Unlike versaquantita, any non-empty picking result here,
                            ' at_quantitaversataprecedente included, replaces the form with the
                            ' message alone.
                            GeneraWindowVersaQuantitaProgramma()
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    End If
                Case "selezionalottirecupero"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim blocchi As String = ""
                        If blocchi.Trim = "" Then

                        Else
                            GeneraWindowRecuperoLotti()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, blocchi, Request))
                        End If
                    Else
                        ' Without a trimmed "true" the lot recovery window is shown.
                        GeneraWindowRecuperoLotti()
                    End If
                Case "saldaprogramma"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Closing and reopening a program have no ControllaDati step; "false" adds
                        ' nothing.
                        SaldaProgramma()
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowSaldaProgramma()
                    End If
                Case "riapriprogramma"
                    If (Request("confermato") & "").Trim = "true" Then
                        RiapriProgramma()
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowRiapriProgramma()
                    End If
                Case "saldafase"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Closing a phase is validated by ControllaDatiSaldaFaseProduzione. A
                        ' refusal shows only the message, not the phase window.
                        Dim ret As String = ControllaDatiSaldaFaseProduzione()
                        If (ret & "").Trim = "" Then
                            SaldaFaseProduzione()
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowSaldaFaseproduzione()
                    End If
                Case "riaprifase"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Reopening a phase, unlike closing it, has no check before
                        ' RiapriFaseProduzione.
                        RiapriFaseProduzione()
                    ElseIf (Request("confermato") & "").Trim = "false" Then
                        'do nothing
                    Else
                        GeneraWindowRiapriFaseProduzione()
                    End If
                Case "saldafasimassivo"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim param As String = ""
                        ' param is read as it stands after the check. If the check returns a
                        ' message and param is empty, the key is shown as is. Otherwise "_param"
                        ' is appended to the key and param goes to the window as an extra
                        ' argument, for example ret "at_x" with param "3" shows "at_x_param".
                        Dim ret As String = ControllaDatiSaldaFasiProduzioneMassivo(param)
                        ' IsEmpty is the string extension imported from TelnoVan.Extensions.
                        If ret.IsEmpty() Then
                            ' SaldaFasiProduzioneMassivo runs only when ret is empty; param is
                            ' ignored in that case.
                            SaldaFasiProduzioneMassivo()
                        ElseIf param.IsEmpty() Then
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret & "_param", Request, param))
                        End If
                    Else
                        ' There is no "false" branch here, so confermato=false also opens the mass
                        ' close window.
                        GeneraWindowSaldaFasiMassivo()
                    End If
                ' These three actions run on the first request with no window or check.
                Case "ricalcolaimballidarichiestavendita" : RicalcolaImballiDaRichiestaVendita()
                Case "elcostampadocumentocarichiterzista"
                    VelvoroStampaDocumentoCarichiTerzista()
                Case "elcoreportxlsdocumentocarichiterzista"
                    VelvoroReportXlsDocumentoCarichiTerzista()

                Case "generareportlineaprod"
                    ' Same precedence as the forzaversafaseprec test: the request value is joined
                    ' with "" before the comparison with "true".
                    If Request("confermato") & "" = "true" Then
                        Dim errore As String = ControllaDatiLineaProd()
                        ' errore is compared directly with "", which in VB is also true for
                        ' Nothing.
                        If errore = "" Then
                            GeneraReportLineaProduzione()
                        Else
                            GeneraWindowReportLineaProduzione()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    Else
                        GeneraWindowReportLineaProduzione()
                    End If
                Case "inseriscidettreportsb"
                    ' Adding and removing a report detail run immediately, with no confirmation.
                    InserisciDettaglioReportLineaProduzioneSB()
                Case "eliminadettreportsb"
                    EliminaDettaglioReportLineaProduzioneSB()
                Case "htpmodulocontrolloresponsabile"
                    ' The three control forms run on the first request without a check.
                    GALDANEXModuloControlloResponsabile()
                Case "htpmodulocontrollooperatore"
                    GALDANEXModuloControlloOperatore()
                Case "htpmodulocontrollocontrollo"
                    GALDANEXModuloControlloControllo()
                ' GeneraReportDistinta runs at once. The xls reports that follow each need the
                ' exact "true" and otherwise show their options window.
                Case "reportdistinta" : GeneraReportDistinta()
                Case "reportxlsrilevazioniproduzione"
                    If (Request("confermato") & "") = "true" Then
                        ReportXlsRilevazioniProduzione()
                    Else
                        GeneraWindowReportXlsRilevazioniProduzione()
                    End If
                Case "velvoro_reportxlsefficienzeproduzione"
                    If (Request("confermato") & "") = "true" Then
                        ' The VELVORO_ and plain efficiency reports share
                        ' GeneraWindowReportXlsEfficienzeProduzione; only the confirming azione
                        ' selects the generator.
                        VELVORO_ReportXlsEfficienzeProduzione()
                    Else
                        GeneraWindowReportXlsEfficienzeProduzione()
                    End If
                Case "reportxlsefficienzeproduzione"
                    If (Request("confermato") & "") = "true" Then
                        ReportXlsEfficienzeProduzione()
                    Else
                        GeneraWindowReportXlsEfficienzeProduzione()
                    End If
                Case "reportxlsordniproduzione"
                    If (Request("confermato") & "") = "true" Then
                        ReportXlsOrdniProduzione()
                    Else
                        GeneraWindowReportXlsOrdniProduzione()
                    End If

                    'inserisci allegato
                Case "inserisciallegato"
                    If (Request("confermato") & "") = "true" Then
                        ' Attachment insertion has two gates. ControllaAllegaDocumento validates
                        ' the input, then InserisciAllegato itself returns error text, and either
                        ' message rebuilds the attachment window.
                        Dim errore As String = ControllaAllegaDocumento()
                        If (errore & "") <> "" Then
                            GeneraWindowOperazioniAllegati()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        Else
                            errore = InserisciAllegato()
                            If (errore & "") <> "" Then
                                GeneraWindowOperazioniAllegati()
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                            Else
                                ' Only a fully successful insert ends in VaiSchedaOrdine; any
                                ' error keeps the attachment window on the page.
                                VaiSchedaOrdine()
                            End If
                        End If
                    Else
                        GeneraWindowOperazioniAllegati()
                    End If
                Case "modificaallegato"
                    If (Request("confermato") & "") = "true" Then
                        Dim errore As String = ControllaAllegaDocumento()
                        If (errore & "") <> "" Then
                            GeneraWindowOperazioniAllegati()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        Else
                            ' Editing passes the same two gates, with ModificaAllegato returning
                            ' the error text.
                            errore = ModificaAllegato()
                            If (errore & "") <> "" Then
                                GeneraWindowOperazioniAllegati()
                                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                            Else
                                VaiSchedaOrdine()
                            End If
                        End If
                    Else
                        GeneraWindowOperazioniAllegati()
                    End If
                Case "eliminaallegato"
                    ' Deleting and viewing an attachment run immediately.
                    EliminaAllegato()
                Case "visualizzaallegato"
                    VisualizzaAllegato()
                Case "sostituisciparametridefault"
                    If (Request("confermato") & "") = "true" Then
                        ' Replacing default parameters needs only the exact "true", with no check.
                        SostituisciParametriDefault()
                    Else
                        GeneraWindowSostituisciParametriDefault()
                    End If
                Case "crealistaprelievo"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' The check runs in both the confirmed and the preview rounds. A confirmed
                        ' request that fails it shows the preview window with the message; a
                        ' preview request that fails shows the create window instead.
                        Dim errore As String = ControllaDatiCreaListaPrelievo()
                        If (errore & "") = "" Then
                            ' CreaListaDaProgrammiProd runs only on a confirmed request whose
                            ' check returns empty; the preview round never creates the list.
                            CreaListaDaProgrammiProd()
                        Else
                            GeneraWindowAnteprimaListaPrelievo()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    ElseIf (Request("confermato") & "").Trim = "preview" Then
                        Dim errore As String = ControllaDatiCreaListaPrelievo()
                        If (errore & "") = "" Then
                            GeneraWindowAnteprimaListaPrelievo()
                        Else
                            GeneraWindowCreaListaPrelievo()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If

                    Else
                        GeneraWindowCreaListaPrelievo()
                    End If
                Case "distintaprelievopdf"
                    ' The picking sheet PDF is produced on the first request.
                    GeneraPDF_DistintaPrelievo()

                Case "cambiamodoperqueue"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' On a trimmed "true", ChangeQueueState runs without this dispatch reading
                        ' newmodoper.
                        ChangeQueueState()
                    Else
                        ' newmodoper only picks which confirmation text is shown. A value other
                        ' than the five listed adds nothing.
                        Select Case (Request("newmodoper") & "").Trim.ToLower
                            ' newmodoper is trimmed and lowercased, so "Play" and " play" both
                            ' select dm_playqueue.
                            Case "play" : Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_playqueue", Request))
                            Case "stop" : Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_stopqueue", Request))
                            Case "pause" : Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_pausequeue", Request))
                            Case "poweron" : Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_poweronqueue", Request))
                            Case "poweroff" : Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_poweroffqueue", Request))
                        End Select
                    End If
                Case "gestiscicoda"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Queue editing is gated by ControllaDatiModificaCoda and rebuilds the
                        ' queue window on failure.
                        Dim ret As String = ControllaDatiModificaCoda()
                        If (ret & "").Trim = "" Then
                            ModificaCoda()
                        Else
                            GeneraWindowGestioneCoda()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowGestioneCoda()
                    End If
                Case "eliminacompletati"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaDatiEliminaCompletati()
                        If (ret & "").Trim = "" Then
                            ' EliminaCompletati runs only when ControllaDatiEliminaCompletati
                            ' returns empty, whatever fromwindow holds.
                            EliminaCompletati()
                        Else
                            ' fromwindow=true means the request came from the queue management
                            ' window. On error that window is rebuilt under the message; otherwise
                            ' only the message is shown.
                            If (Request("fromwindow") & "").Trim = "true" Then
                                GeneraWindowGestioneCoda()
                            End If
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        ' The confirmation key depends on the origin: the queue window gets
                        ' dm_eliminacompletati, and any other origin gets
                        ' dm_eliminacompletatidallecode.
                        If (Request("fromwindow") & "").Trim = "true" Then
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminacompletati", Request))
                        Else
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminacompletatidallecode", Request))
                        End If
                    End If
                Case "playmanuale"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Manual play has no check; the first round shows only the dm_playmanuale
                        ' dialog.
                        PlayManuale()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_playmanuale", Request))
                    End If
                Case "reportpalletid"
                    If (Request("confermato") & "") = "true" Then
                        ' The pallet report needs the exact "true"; any other value shows its
                        ' options window.
                        ReportXlsPalletID()
                    Else
                        GeneraWindowReportXlsPalletID()
                    End If
                Case "reportproduzionefase"
                    If (Request("confermato") & "") = "true" Then
                        Dim errore As String = ControllaDatiReportProduzioneFase()
                        If (errore & "").Trim = "" Then
                            ' Like the line report, the phase report is validated by its own
                            ' ControllaDati method before generation, and a refusal rebuilds its
                            ' options window.
                            GeneraReportProduzioneFase()
                        Else
                            GeneraWindowReportProduzioneFase()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, errore, Request))
                        End If
                    Else
                        GeneraWindowReportProduzioneFase()
                    End If
                Case "generareportpianificazione"
                    If (Request("confermato") & "") = "true" Then
                        ' The planning report has no check; confirmation goes straight to
                        ' ReportXLSPianificazione.
                        ReportXLSPianificazione()
                    Else

                        GeneraWindowReportPianificazione()
                    End If
                Case "elaborapianificazioneproduzione"
                    ' Planning runs at once, with no confirmation round in this dispatch.
                    Me.RALVONOR_PianificazioneProduzione()
                Case "airp_resetprogrammazioneproduzione", "ralvonor_resetprogrammazioneproduzione"
                    ' Both action names reach the same reset method, so they behave identically
                    ' here.
                    Me.RALVONOR_ResetPianificazioneProduzione()
                Case "aggiornaavanzamento"
                    Dim chiavejob As Integer = 0
                    ' A missing chiavejob leaves 0. A non-numeric value makes Integer.Parse throw,
                    ' which is logged by the Catch, and no progress window is shown.
                    If (Request("chiavejob") & "").Trim <> "" Then chiavejob = Integer.Parse(Request("chiavejob"))
                    ' With no chiavejob the window receives 0; with chiavejob=42 it receives 42.
                    GeneraWindowAvanzamento(chiavejob)
                Case "gestiscireferenze"
                    ' For references, confermato names the operation: "inserisci" and "modifica"
                    ' share ControllaDatiReferenza, "elimina" deletes without a check, and
                    ' anything else shows the window.
                    If (Request("confermato") & "").Trim = "inserisci" Then
                        Dim ret As String = ControllaDatiReferenza()
                        ' ret is compared with "" directly, so a Nothing result is also accepted
                        ' in VB.
                        If ret = "" Then
                            InserisciReferenza()
                        Else
                            GeneraWindowOperazioniReferenze()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "").Trim = "modifica" Then
                        Dim ret As String = ControllaDatiReferenza()
                        If ret = "" Then
                            ModificaReferenza()
                        Else
                            GeneraWindowOperazioniReferenze()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    ElseIf (Request("confermato") & "").Trim = "elimina" Then
                        ' Deletion skips ControllaDatiReferenza.
                        EliminaReferenza()
                    Else
                        GeneraWindowOperazioniReferenze()
                    End If
                ' Changing and assigning a plant use the same check, window and CambiaImpianto.
                Case "cambiaimpianto", "assegnaimpianto"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiCambiaImpianto()
                        If (ret & "").Trim = "" Then
                            CambiaImpianto()
                        Else
                            GeneraWindowCambiaImpianto()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowCambiaImpianto()
                    End If
                Case "ordinisenzaimpianto"
                    ' Orders without a plant are listed on the first request.
                    GeneraWindowOrdiniSenzaImpianto()
                Case "inserisciimballo"

                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiImballo()
                        If (ret & "").Trim = "" Then
                            ' Insertion and component editing share ControllaDatiImballo and
                            ' GeneraWindowComponenti; only the final call differs.
                            InserisciImballo()
                        Else
                            GeneraWindowComponenti()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowComponenti()
                    End If
                Case "modificacomponenteimballo"

                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiImballo()
                        If (ret & "").Trim = "" Then
                            ModificaImballo()
                        Else
                            GeneraWindowComponenti()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowComponenti()
                    End If
                Case "eliminacomponenteimballo"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' The three packaging deletions need only confirmation; each first round
                        ' shows its own dm_ dialog and no form.
                        EliminaImballo()
                    Else

                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminaimballo", Request))
                    End If
                Case "eliminaimballi"
                    If (Request("confermato") & "").Trim = "true" Then
                        EliminaImballi()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminaimballi", Request))
                    End If
                Case "eliminagruppoimballo"
                    If (Request("confermato") & "").Trim = "true" Then
                        EliminaGruppoImballo()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminagruppoimballo", Request))
                    End If
                Case "riallineadescrizioni"
                    ' Description realignment runs at once, with no confirmation.
                    RiallineaDescrizioni()
                Case "impostaorelavorazione"
                    If (Request("confermato") & "") = "true" Then
                        Dim ret As String = ControllaDatiImpostaOre()
                        If (ret & "").Trim = "" Then
                            ' ImpostaOreProgramma runs only after ControllaDatiImpostaOre returns
                            ' empty.
                            ImpostaOreProgramma()
                        Else
                            GeneraWindowImpostaOreProgramma()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowImpostaOreProgramma()
                    End If
                Case "listemovimentazione"
                    ' Shows the movement lists; creation is the separate crealistemovimentazione
                    ' action, confirmed through dm_crealistamovimetazione.
                    GeneraWindowListePrelievo()
                Case "crealistemovimentazione"
                    If (Request("confermato") & "").Trim = "true" Then
                        CreaListaMovimentazione()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_crealistamovimetazione", Request))
                    End If
                Case "eliminaordini"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' The three mass order actions have no ControllaDati step; the
                        ' confirmation dialog on the first round is their only gate.
                        EliminaOrdiniMassivo()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminamassivoordiniproduzione", Request))
                    End If
                Case "versaordini"
                    If (Request("confermato") & "").Trim = "true" Then
                        VersaPrelieviMassivo()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_versamassivoordiniproduzione", Request))
                    End If
                Case "chiudiordini"
                    If (Request("confermato") & "").Trim = "true" Then
                        ChiudiOrdiniMassivo()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_chiudimassivoordiniproduzione", Request))
                    End If
                Case "erroriopmassive"
                    ' These four actions only open windows and never read confermato.
                    GeneraWindowErroriOpMassive()
                Case "mancantiordine"
                    GeneraWindowVisualizzaMancantiOrdine()
                Case "infoattrinpianto"
                    GeneraWindowVisualizzaInfoAttrezzatureImpianto()
                Case "legendaschedulazione"
                    GeneraWindowLegendaSchedulazione()
                Case "aggiungispecifica"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaDatiSpecifiche()
                        If ret.Trim = "" Then
                            ' Adding and editing a specification share ControllaDatiSpecifiche and
                            ' GeneraWindowDatiSpecifiche; only the final call differs.
                            InserisciSpecificaFase()
                        Else
                            GeneraWindowDatiSpecifiche()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowDatiSpecifiche()
                        ' On the first display an informazioni message from the request is shown
                        ' over the form. This lets a redirect bring a notice back to this window.
                        If (Request("informazioni") & "").Trim <> "" Then
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request))
                        End If
                    End If
                Case "modificaspecifica"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaDatiSpecifiche()
                        If ret.Trim = "" Then
                            ModificaSpecifica()
                        Else
                            GeneraWindowDatiSpecifiche()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowDatiSpecifiche()
                        If (Request("informazioni") & "").Trim <> "" Then
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request))
                        End If
                    End If
                Case "eliminaspecifica"
                    If (Request("confermato") & "").Trim = "true" Then
                        ' Deleting a specification needs only confirmation.
                        EliminaSpecifica()
                    Else
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminaspecifica", Request))
                    End If
                Case "creaordinecambiocodice"

                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = ControllaDatiCambioCodice()
                        If ret.Trim = "" Then
                            ' The code-change order is created only when ControllaDatiCambioCodice
                            ' returns empty. As with specifications, the first round also shows an
                            ' informazioni notice when one is sent.
                            CreaOrdineCambioCodice()
                        Else
                            GeneraWindowCreaOrdineCambioCodice()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowCreaOrdineCambioCodice()
                        If (Request("informazioni") & "").Trim <> "" Then
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request))
                        End If
                    End If
                Case "modificadescrizioneprodotto"
                    If (Request("confermato") & "").Trim = "true" Then
                        Dim ret As String = Me.ControllaDatiModificaDescProdotto()
                        ' ModificaDescrizioneProdotto runs only when ret.IsEmpty is true;
                        ' otherwise the description window is rebuilt with the message.
                        If ret.IsEmpty Then
                            ModificaDescrizioneProdotto()
                        Else
                            GeneraWindowModificaDescrizioneProdotto()

                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ret, Request))
                        End If
                    Else
                        GeneraWindowModificaDescrizioneProdotto()
                    End If
                Case "visualizzaprenotazioni"
                    ' The reading reservations window opens on the first request, with no
                    ' confirmation round.
                    Me.GeneraWindowPrenotazioniRilevazione()

            End Select
        Catch ex As Exception
            ' Every exception in the dispatch ends here. It is logged with the user code and not
            ' rethrown, so the page renders whatever controls were added before the failure. If
            ' the failure came before anything was added, it renders nothing.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
