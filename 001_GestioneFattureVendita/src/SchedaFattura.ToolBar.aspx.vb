' Builds the action toolbar for the sales invoice card and adds it to the user control. The single
' routine reads the invoice header (TestataFatturaVendita), the card mode, the record lock and the
' user's parameter, function and module dictionaries to decide which buttons to add. It first
' splits on the header state: sent to accounting, with a payment outcome, or neither. It then adds
' the mode-dependent accounting actions, a copy button, a PDF/print drop-down, an optional
' electronic-invoice drop-down and a return drop-down. Each button's click script comes from
' ScriptAjaxExecute, which wraps an action query string built as "app=…&page=…&azione=…" and
' passed through GeneraUrl before use.
Imports System.Web
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniElementi.PWEdit
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniSchedaFatture
Imports PWKernel.BackEndScripts
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports ControlliGrafici.KeyboardManager
Imports System.Web.UI.HtmlControls
Imports Siberix.ReportWriter
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports SelezionaData
Imports System.Drawing
Imports System.Collections.Specialized

Partial Class SchedaFattura
    Inherits UserControl

#Region "Proprietà"
#End Region

#Region "Funzioni private"

    ''' =======================================================================
    ''' <summary>
    ''' Visualizzazione della toolbar per la scheda fatture di vendita
    ''' </summary>
    ''' <param name="DBData">Database aperto in lettura</param>
    ''' =======================================================================
    Private Sub StampaTabella_ToolBar(ByRef DBData As OdbcConnection, ByVal RecordLock As RecordLock, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        ' The whole build runs inside one Try. Any exception is caught below and only logged, and
        ' that includes Boolean.Parse failing on a flag value that is not "True" or "False", or
        ' the thrown lookup errors. Because the toolbar is added to Controls only as the last
        ' step, a failure anywhere leaves the card with no toolbar at all rather than a partial
        ' one.
        Try

            ' Buttons are appended to TBNav in call order, so the order of the AddButton calls
            ' below is the left-to-right order the user sees.
            Dim TBNav As New ToolBar(Login, "toolschedafattura", False)
            Dim Titolo As String = ""
            Dim Informazioni As String = ""
            Dim ListaCausaliContabili As String = ""
            Dim AnagraficaElemento As AnagraficaElementi

            ' The holder's master record is needed only for its country, which feeds the print
            ' configuration lookup. A blank Codice is taken to mean "not found" and aborts the
            ' build with an error key that carries the holder code.
            AnagraficaElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaVendita.IntestatarioOriginale)
            If CStr(AnagraficaElemento.Codice).Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFatturaVendita.IntestatarioOriginale)
            End If

            ' This list is not used to build individual print entries. It only decides whether a
            ' "stampadocumento" item is offered: no item is added when it is Nothing or empty.
            Dim ArrStampe As ArrayList = FunzioniStampe.RecuperaConfigurazioni(DBData, 9, TestataFatturaVendita.Causale, "", AnagraficaElemento.Nazione, TestataFatturaVendita.IntestatarioOriginale, Login.Utente)

            ' Edit permission for view mode. Each view-mode branch below recomputes it from
            ' scratch, so a value left over from one branch never leaks into another.
            Dim GestisciFatture As Boolean = False


            ' Computed once and reused by every "settafattsentcontabil" and "transfercontabilita"
            ' button, which appear only when the causal's code is found in this list.
            ListaCausaliContabili = FunzioniContabilita.RecuperaCausaliTrasferibili(DBData, TipoCausale.Vendita, ObjCausale.TipoCausale, "")


            ' Exactly one of three header states applies, checked in this order: sent to
            ' accounting first, then any payment outcome other than InZucca, then InZucca. An
            ' invoice that is both sent and has an outcome is therefore handled only as "sent".
            If TestataFatturaVendita.SentContabilita = True Then

                '*** CASO 1: FATTURA INVIATA CONTABILITA
                If Language.ContainsKey("at_inviatacontabilita") Then
                    Titolo = Language("at_inviatacontabilita")
                Else
                    Titolo = "at_inviatacontabilita"
                End If
                ' An empty script makes this a label-only button that signals the sent state and
                ' does nothing when clicked.
                TBNav.AddButton("", "ButtonError", Titolo)

                '*** SBLOCCA
                '*** SE IL PARAMETRO ESISTE ED E' SETTATA LA POSSIBILITA' DI SBLOCCARE LA FATTURA
                If ListaFunzioni.ContainsKey("NOSBLOCCOFATTURE") AndAlso ListaFunzioni("NOSBLOCCOFATTURE") <> "" AndAlso Boolean.Parse(ListaFunzioni("NOSBLOCCOFATTURE")) = True Then
                    '*** NO NOSBLOCCOFATTURE
                Else
                    ' The unlock action is hidden only when NOSBLOCCOFATTURE is present, non-empty
                    ' and parses to True. A missing or empty flag leaves the unlock button
                    ' available.
                    Informazioni = "app=" & Request("app")
                    Informazioni &= "&page=3"
                    Informazioni &= "&azione=sbloccafattsentcontabil"

                    GeneraUrl(Informazioni, True, True, True)

                    If Language.ContainsKey("sbloccafattsentcontabil") Then
                        Titolo = Language("sbloccafattsentcontabil")
                    Else
                        Titolo = "sbloccafattsentcontabil"
                    End If

                    ' F3 is the shortcut only for this unlock button. The modify, lock-info and
                    ' back-to-view buttons in the other branches share F2, but only one of them is
                    ' ever added per render.
                    TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonUnlock", Titolo, KeyboardButtonsFunction.F3Key)
                End If

            ElseIf TestataFatturaVendita.EsitoPagamento <> FunzioniFattureVendita.EsitoPagamentoFattura.InZucca Then

                '*** CASO 2: FATTURA CON ESITO
                If ModalitaScheda = ModalitaScheda.Visualizza Then
                    ' Case 2 view mode, which grants editing in up to three steps. The
                    ' invoice-management flag comes first, then the pre-invoice override, then the
                    ' agent authorisation, and each later step can overwrite the earlier result.
                    GestisciFatture = False
                    Dim Func As Boolean

                    ' Func is True only when GESTISCIFATTURE is enabled both as a parameter and as
                    ' a user function. For example, parameter "True" with the function missing
                    ' gives False, and parameter "True" with function "True" gives True.
                    If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso CStr(ListaParametri("GESTISCIFATTURE")) <> "" AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE")) = True Then
                        If ListaFunzioni.ContainsKey("GESTISCIFATTURE") = True Then
                            Func = Boolean.Parse(ListaFunzioni("GESTISCIFATTURE"))
                        Else
                            Func = False
                        End If
                    Else
                        Func = False
                    End If

                    If Func = True Then
                        GestisciFatture = True

                    End If

                    ' Only consulted when the general flag did not already grant editing, so
                    ' GESTISCIPREFATTURE can add permission for pre-invoices but never remove it.
                    If GestisciFatture = False Then
                        '*** VERIFICO SE LA FATTURA E' UNA PREFATTURA ED IN QUESTO CASO VERIFICO SE GLI AGENTI 
                        '*** POSSONO MODIFICARLE
                        If TestataFatturaVendita.PreFattura = True Then
                            If ListaFunzioni.ContainsKey("GESTISCIPREFATTURE") = True AndAlso CStr(ListaFunzioni("GESTISCIPREFATTURE")) <> "" AndAlso Boolean.Parse(ListaFunzioni("GESTISCIPREFATTURE")) = True Then
                                GestisciFatture = True
                            End If
                        End If
                    End If

                    Dim StringaAgentiAutorizzati As String = ""

                    'Verifico se l'utente è autorizzato per la modifica del documento
                    If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
                        'Autorizzati tutti gli agenti
                        GestisciFatture = True
                    Else
                        ' With a non-blank agent list, the billing customer's agent is checked
                        ' against it. This check can only revoke permission; it never grants it.
                        If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso CStr(ListaFunzioni("AGENTIAUTORIZZATI")).Trim <> "" Then
                            'Se c'è almeno un agente autorizzato
                            StringaAgentiAutorizzati = ListaFunzioni("AGENTIAUTORIZZATI")

                            Dim ListaFiltri As New StringCollection
                            ListaFiltri.Add("TIPO='CLIENTE'")
                            ' The agent is read from the billing customer's row in an_enti,
                            ' filtered to TIPO='CLIENTE'. Appending "" before CStr turns a missing
                            ' value into an empty string, so AgenteCliente is never Nothing.
                            Dim AgenteCliente As String = CStr(Utility.GetCodeValue(DBData, "an_enti", TestataFatturaVendita.ClienteFatturazione, "CODICE", "AGENTE", True, ListaFiltri) & "").Trim

                            ' Commas are wrapped around both sides so only whole entries match.
                            ' With list "A1,B2", agent "B2" tests ",B2," inside ",A1,B2," and
                            ' keeps permission, while agent "B" tests ",B," and revokes it. Spaces
                            ' are not trimmed inside the list, so "A1, B2" would not match "B2".
                            If Not (("," & StringaAgentiAutorizzati & ",").Contains("," & AgenteCliente & ",")) Then
                                GestisciFatture = False
                            End If
                        End If
                    End If

                    If GestisciFatture = True Then
                        ' Editing is offered when the record is unlocked or the lock belongs to
                        ' the current session, compared through Login.SessionID. Otherwise the
                        ' button becomes a red "in use" indicator that opens the lock information.
                        If RecordLock.isLock = False OrElse (RecordLock.isLock = True AndAlso RecordLock.UserCode = Login.SessionID) Then
                            ' The mode switch posts back to the current page into container1,
                            ' which reloads the card itself. Most other actions post to page 3
                            ' into container2.
                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=" & Request("page")
                            Informazioni &= "&azione=passamodalitamodifica"

                            GeneraUrl(Informazioni, True, True, True)

                            If Language.ContainsKey("passaamodalitamodifica") Then
                                Titolo = Language("passaamodalitamodifica")
                            Else
                                Titolo = "passaamodalitamodifica"
                            End If

                            TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container1")), "ButtonModify", Titolo, KeyboardButtonsFunction.F2Key)
                        Else
                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=3"
                            Informazioni &= "&azione=informazionirecordlock"
                            ' The lock owner's code is passed, sealed to this session, so the info action can report who
                            ' holds the record.
                            Informazioni &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RecordLock.UserCode & ""))

                            GeneraUrl(Informazioni, True, True, True)

                            If Language.ContainsKey("elementoinuso") Then
                                Titolo = Language("elementoinuso")
                            Else
                                Titolo = "elementoinuso"
                            End If

                            ' The title is wrapped in markup so the RedCell class styles it. It
                            ' still uses F2, so the same key opens the lock information instead of
                            ' editing.
                            TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonError", "<font class='RedCell'>" & Titolo & "</font>", KeyboardButtonsFunction.F2Key)
                        End If
                    End If

                End If

                ' This outcome-information button is added in case 2 for both view and edit mode,
                ' after any modify or lock button.
                Informazioni = "app=" & Request("app")
                Informazioni &= "&page=3"
                Informazioni &= "&azione=informazioni"
                Informazioni &= "&informazioni=info_scadesito"

                GeneraUrl(Informazioni, True, True, True)

                If Language.ContainsKey("at_scadenzeconesito") Then
                    Titolo = Language("at_scadenzeconesito")
                Else
                    Titolo = "at_scadenzeconesito"
                End If

                TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonError", Titolo)

                'Pulsante blocco modifiche
                If ModalitaScheda = ModalitaScheda.Modifica Then

                    'SE FATTURA NON e' SENT CONTABIL E NON E' UNA PREFATTURA SI PROPONGONO PULSANTI PER BLOCCO IN CONTABILITA
                    If TestataFatturaVendita.SentContabilita = False AndAlso TestataFatturaVendita.PreFattura = False Then

                        ' In edit mode the lock-in-accounting button needs four things: the
                        ' CONTABILITA module enabled, a non-blank causal code, the code's presence
                        ' in ListaCausaliContabili, and an invoice that is not a pre-invoice.
                        If ListaModuli.ContainsKey("CONTABILITA") = True AndAlso Boolean.Parse(ListaModuli("CONTABILITA")) = True AndAlso CStr(ObjCausale.Codice).Trim <> "" Then
                            ' The code must appear in the string returned by
                            ' RecuperaCausaliTrasferibili (comma-separated) as a whole entry, not as part of a longer code.
                            If OperazioniFatture.ListaContieneCodice(ListaCausaliContabili, CStr(ObjCausale.Codice).Trim) Then
                                Informazioni = "app=" & Request("app")
                                Informazioni &= "&page=3"
                                Informazioni &= "&azione=settafattsentcontabil"

                                GeneraUrl(Informazioni, True, True, True)

                                If Language.ContainsKey("settafattsentcontabil") Then
                                    Titolo = Language("settafattsentcontabil")
                                Else
                                    Titolo = "settafattsentcontabil"
                                End If

                                TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonLock", Titolo)
                            End If
                        End If
                    End If

                End If

            Else

                '*** CASO 3: FATTURA IN ZUCCA NESSUN ESITO NESSUNA FIRMA
                If ModalitaScheda = ModalitaScheda.Visualizza Then
                    ' Case 3 view mode uses the same three-step permission logic and lock check as
                    ' case 2. The difference is that no outcome-information button follows.
                    GestisciFatture = False
                    Dim Func As Boolean

                    ' Same two-level GESTISCIFATTURE requirement as in case 2: both the parameter
                    ' and the user function must parse to True.
                    If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso CStr(ListaParametri("GESTISCIFATTURE")) <> "" AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE")) = True Then
                        If ListaFunzioni.ContainsKey("GESTISCIFATTURE") = True Then
                            Func = Boolean.Parse(ListaFunzioni("GESTISCIFATTURE"))
                        Else
                            Func = False
                        End If
                    Else
                        Func = False
                    End If

                    If Func = True Then
                        GestisciFatture = True

                    End If

                    If GestisciFatture = False Then
                        '*** VERIFICO SE LA FATTURA E' UNA PREFATTURA ED IN QUESTO CASO VERIFICO SE GLI AGENTI 
                        '*** POSSONO MODIFICARLE
                        If TestataFatturaVendita.PreFattura = True Then
                            If ListaFunzioni.ContainsKey("GESTISCIPREFATTURE") = True AndAlso CStr(ListaFunzioni("GESTISCIPREFATTURE")) <> "" AndAlso Boolean.Parse(ListaFunzioni("GESTISCIPREFATTURE")) = True Then
                                GestisciFatture = True
                            End If
                        End If
                    End If

                    Dim StringaAgentiAutorizzati As String = ""

                    'Verifico se l'utente è autorizzato per la modifica del documento
                    If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
                        'Autorizzati tutti gli agenti
                        GestisciFatture = True
                    Else
                        ' Same whole-entry agent filter as in case 2; it can only clear
                        ' GestisciFatture.
                        If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso CStr(ListaFunzioni("AGENTIAUTORIZZATI")).Trim <> "" Then
                            'Se c'è almeno un agente autorizzato
                            StringaAgentiAutorizzati = ListaFunzioni("AGENTIAUTORIZZATI")

                            Dim ListaFiltri As New StringCollection
                            ListaFiltri.Add("TIPO='CLIENTE'")
                            Dim AgenteCliente As String = CStr(Utility.GetCodeValue(DBData, "an_enti", TestataFatturaVendita.ClienteFatturazione, "CODICE", "AGENTE", True, ListaFiltri) & "").Trim

                            If Not (("," & StringaAgentiAutorizzati & ",").Contains("," & AgenteCliente & ",")) Then
                                GestisciFatture = False
                            End If
                        End If
                    End If

                    If GestisciFatture = True Then
                        ' Same ownership test: the current session may edit its own locked record,
                        ' while any other holder yields the red "in use" button.
                        If RecordLock.isLock = False OrElse (RecordLock.isLock = True AndAlso RecordLock.UserCode = Login.SessionID) Then
                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=" & Request("page")
                            Informazioni &= "&azione=passamodalitamodifica"

                            GeneraUrl(Informazioni, True, True, True)

                            If Language.ContainsKey("passaamodalitamodifica") Then
                                Titolo = Language("passaamodalitamodifica")
                            Else
                                Titolo = "passaamodalitamodifica"
                            End If

                            TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container1")), "ButtonModify", Titolo, KeyboardButtonsFunction.F2Key)
                        Else
                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=3"
                            Informazioni &= "&azione=informazionirecordlock"
                            Informazioni &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RecordLock.UserCode & ""))

                            GeneraUrl(Informazioni, True, True, True)

                            If Language.ContainsKey("elementoinuso") Then
                                Titolo = Language("elementoinuso")
                            Else
                                Titolo = "elementoinuso"
                            End If

                            TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonError", "<font class='RedCell'>" & Titolo & "</font>", KeyboardButtonsFunction.F2Key)
                        End If
                    End If

                Else
                    '*** IN MODALITA' MODIFICA SI PUO' TORNARE IN VISUALIZZA SENZA CONFERMARE I DATI
                    Informazioni = "app=" & Request("app")
                    ' Uses the current page and container1, like the switch into edit mode, so the
                    ' card reloads in view mode.
                    Informazioni &= "&page=" & Request("page")
                    Informazioni &= "&azione=passamodalitavisualizza"

                    GeneraUrl(Informazioni, True, True, True)

                    If Language.ContainsKey("passaamodalitavisualizza") Then
                        Titolo = Language("passaamodalitavisualizza")
                    Else
                        Titolo = "passaamodalitavisualizza"
                    End If

                    TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container1")), "ButtonRefresh", Titolo, KeyboardButtonsFunction.F2Key)

                End If


            End If


            ' These edit actions apply only to InZucca invoices, so they follow the case 3 edit
            ' branch above, after its back-to-view button. Pre-invoices get only a confirm button,
            ' and other invoices get the accounting and cancel buttons when not yet sent.
            If ModalitaScheda = ModalitaScheda.Modifica AndAlso TestataFatturaVendita.EsitoPagamento = FunzioniFattureVendita.EsitoPagamentoFattura.InZucca Then

                If TestataFatturaVendita.PreFattura = True Then
                    Dim Func As Boolean

                    ' Confirming a pre-invoice needs the same two-level GESTISCIFATTURE enablement
                    ' as editing. GESTISCIPREFATTURE plays no part here.
                    If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso CStr(ListaParametri("GESTISCIFATTURE")) <> "" AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE")) = True Then
                        If ListaFunzioni.ContainsKey("GESTISCIFATTURE") = True Then
                            Func = Boolean.Parse(ListaFunzioni("GESTISCIFATTURE"))
                        Else
                            Func = False
                        End If
                    Else
                        Func = False
                    End If

                    If Func = True Then

                        Informazioni = "app=" & Request("app")
                        Informazioni = Informazioni & "&page=3"
                        Informazioni = Informazioni & "&azione=confermaprefatture"

                        GeneraUrl(Informazioni, True, True, True)
                        ' The invoice key is appended after the GeneraUrl call, so that call
                        ' receives the string without it. The "fattelettronica" action further
                        ' down adds the key before calling GeneraUrl.
                        Informazioni = Informazioni & "&listachiavifatt=" & TestataFatturaVendita.Chiave

                        If Language.ContainsKey("confermaprefattura") Then
                            Titolo = Language("confermaprefattura")
                        Else
                            Titolo = "confermaprefattura"
                        End If

                        TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonAccept", Titolo)

                    End If

                ElseIf TestataFatturaVendita.SentContabilita = False Then
                    'SE FATTURA NON e' SENT CONTABIL E NON E' UNA PREFATTURA SI PROPONGONO PULSANTI PER TRASFERIMENTO LOTTO IN CONTABILITA

                    If ListaModuli.ContainsKey("CONTABILITA") = True AndAlso Boolean.Parse(ListaModuli("CONTABILITA")) = True AndAlso CStr(ObjCausale.Codice).Trim <> "" Then
                        ' The transfer and lock buttons are added together and only when the
                        ' causal passes the same module and causal-list checks used for the case 2
                        ' lock button.
                        If OperazioniFatture.ListaContieneCodice(ListaCausaliContabili, CStr(ObjCausale.Codice).Trim) Then
                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=3"
                            Informazioni &= "&azione=transfercontabilita"


                            GeneraUrl(Informazioni, True, True, True)
                            ' As with pre-invoice confirmation, the key is added after GeneraUrl
                            ' has been called with the string.
                            Informazioni &= "&listachiavifatt=" & TestataFatturaVendita.Chiave


                            If Language.ContainsKey("transfercontabilita") Then
                                Titolo = Language("transfercontabilita")
                            Else
                                Titolo = "transfercontabilita"
                            End If

                            TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonRelease", Titolo)

                            ' The second button marks the invoice as sent without transferring it.
                            ' It reuses the same action and icon as the case 2 lock button.
                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=3"
                            Informazioni &= "&azione=settafattsentcontabil"

                            GeneraUrl(Informazioni, True, True, True)

                            If Language.ContainsKey("settafattsentcontabil") Then
                                Titolo = Language("settafattsentcontabil")
                            Else
                                Titolo = "settafattsentcontabil"
                            End If

                            TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonLock", Titolo)

                        End If
                    End If

                    'Pulsante annulla fattura
                    If AbilitaModifica = stResult.OK Then
                        'Procedura eliminazione documento
                        Informazioni = "app=" & Request("app")
                        ' The cancel button is added only when AbilitaModifica returns
                        ' stResult.OK, and only on this non-pre-invoice, not-sent path.
                        Informazioni &= "&page=3"
                        Informazioni &= "&azione=annullafattura"

                        GeneraUrl(Informazioni, True, True, False)

                        If Language.ContainsKey("annullafattura") Then
                            Titolo = Language("annullafattura")
                        Else
                            Titolo = "annullafattura"
                        End If

                        TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonDelete", Titolo)

                    End If

                End If

            End If

            'nuovo tasto copia fattura
            Informazioni = "app=" & Request("app")
            ' Copy is offered for every invoice in every mode. It carries the current causal so
            ' the copy can start from the same one.
            Informazioni &= "&page=3"
            Informazioni &= "&azione=copiafattura"
            Informazioni &= "&causale=" & TestataFatturaVendita.Causale

            GeneraUrl(Informazioni, True, True, False)

            If Language.ContainsKey("copiafattura") Then
                Titolo = Language("copiafattura")
            Else
                Titolo = "copiafattura"
            End If
            TBNav.AddButton(ScriptAjaxExecute(Informazioni, Request("container2")), "ButtonCopy", Titolo)


            'Inserisco i bottoni nel menu stampa
            Dim MenuBottoni As New ArrayList
            ' MenuBottoni gathers the drop-down items for the PDF button added after the menu is
            ' built. Items appear in the order they are added.
            Dim NuovoBottone As ToolBar.OpzioniToolItem

            ' A printed document offers its archived PDF and a regenerate action. An unprinted one
            ' offers only a preview. Both offer a print item when print configurations exist.
            If TestataFatturaVendita.Stampato Then
                '** Caso documento skin serve archiviare, inviare mail, rigenerare stampare
                '*** BOTTONE DOCUMENTO ARCHIVIATO PDF

                NuovoBottone = New ToolBar.OpzioniToolItem
                If Language.ContainsKey("docarchiviatopdf") Then
                    NuovoBottone.Descrizione = Language("docarchiviatopdf")
                Else
                    NuovoBottone.Descrizione = "docarchiviatopdf"
                End If
                NuovoBottone.Icona = "Pdf"
                Informazioni = "app=" & Request("app")
                Informazioni &= "&page=3"
                Informazioni &= "&azione=docarchiviatopdf"
                GeneraUrl(Informazioni, True, True, False)
                NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                MenuBottoni.Add(NuovoBottone)

                '*** BOTTONE RIGENERA DOCUMENTO

                NuovoBottone = New ToolBar.OpzioniToolItem
                If Language.ContainsKey("rigeneradoc") Then
                    NuovoBottone.Descrizione = Language("rigeneradoc")
                Else
                    NuovoBottone.Descrizione = "rigeneradoc"
                End If
                NuovoBottone.Icona = "Refresh"
                Informazioni = "app=" & Request("app")
                Informazioni &= "&page=3"
                Informazioni &= "&azione=rigeneradoc"
                GeneraUrl(Informazioni, True, True, False)
                NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                MenuBottoni.Add(NuovoBottone)

                ' The print entry depends only on ArrStampe having at least one configuration, as
                ' it does in the unprinted branch.
                If ArrStampe IsNot Nothing AndAlso ArrStampe.Count > 0 Then
                    NuovoBottone = New ToolBar.OpzioniToolItem
                    If Language.ContainsKey("stampadocumento") Then
                        NuovoBottone.Descrizione = Language("stampadocumento")
                    Else
                        NuovoBottone.Descrizione = "stampadocumento"
                    End If
                    NuovoBottone.Icona = "Stampante"
                    Informazioni = "app=" & Request("app")
                    Informazioni &= "&page=3"
                    Informazioni &= "&azione=stampadocumento"
                    GeneraUrl(Informazioni, True, True, False)
                    NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                    MenuBottoni.Add(NuovoBottone)
                End If

            Else
                ' Unprinted documents get a PDF preview in place of the archived copy, so this
                ' branch always adds exactly one item before the optional print entry.
                NuovoBottone = New ToolBar.OpzioniToolItem
                If Language.ContainsKey("anteprimapdf") Then
                    NuovoBottone.Descrizione = Language("anteprimapdf")
                Else
                    NuovoBottone.Descrizione = "anteprimapdf"
                End If
                NuovoBottone.Icona = "Pdf"

                Informazioni = "app=" & Request("app")
                Informazioni &= "&page=3"
                Informazioni &= "&azione=anteprimapdf"

                GeneraUrl(Informazioni, True, True, False)

                NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                MenuBottoni.Add(NuovoBottone)

                If ArrStampe IsNot Nothing AndAlso ArrStampe.Count > 0 Then

                    NuovoBottone = New ToolBar.OpzioniToolItem
                    If Language.ContainsKey("stampadocumento") Then
                        NuovoBottone.Descrizione = Language("stampadocumento")
                    Else
                        NuovoBottone.Descrizione = "stampadocumento"
                    End If
                    NuovoBottone.Icona = "Stampante"

                    Informazioni = "app=" & Request("app")
                    Informazioni &= "&page=3"
                    Informazioni &= "&azione=stampadocumento"

                    GeneraUrl(Informazioni, True, True, False)

                    NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                    MenuBottoni.Add(NuovoBottone)
                End If
            End If

            ' Archive and mail items are offered in edit mode, or in view mode when the outcome is
            ' OK or ConEsito. Plain Or evaluates all three comparisons, which have no side effects
            ' here.
            If (ModalitaScheda = ModalitaScheda.Modifica) Or (TestataFatturaVendita.EsitoPagamento = FunzioniFattureVendita.EsitoPagamentoFattura.OK) Or (TestataFatturaVendita.EsitoPagamento = FunzioniFattureVendita.EsitoPagamentoFattura.ConEsito) Then

                ' Archiving to PDF is offered only for documents not yet printed and not
                ' pre-invoices.
                If TestataFatturaVendita.Stampato = False AndAlso TestataFatturaVendita.PreFattura = False Then
                    '*** BOTTONE ARCHIVIAPDF
                    NuovoBottone = New ToolBar.OpzioniToolItem
                    NuovoBottone.Icona = "Pdf"
                    If Language.ContainsKey("archiviapdf") Then
                        NuovoBottone.Descrizione = Language("archiviapdf")
                    Else
                        NuovoBottone.Descrizione = "archiviapdf"
                    End If

                    Informazioni = "app=" & Request("app")
                    Informazioni &= "&page=3"
                    Informazioni &= "&azione=archiviapdf"

                    GeneraUrl(Informazioni, True, True, True)

                    NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))

                    MenuBottoni.Add(NuovoBottone)
                End If

                '*** ARCHIVIAPDF E INVIO MAIL
                Dim Documentale As New PWKernel.FunzioniDocumentale(Login)
                ' The document-management module flags decide whether any mail item appears.
                ' Without INVIODOCUMENTI set to True, neither mail item is added.
                Dim ListaModuleDocumentale As Generic.Dictionary(Of String, String) = Utility.GetUserModules("GestioneDocumentale")


                ' Archiving and mailing in one step is offered under the same not-printed,
                ' not-pre-invoice condition as plain archiving. Otherwise a mail-only item is
                ' offered.
                If ListaModuleDocumentale.ContainsKey("INVIODOCUMENTI") AndAlso Boolean.Parse(ListaModuleDocumentale("INVIODOCUMENTI")) Then
                    If TestataFatturaVendita.Stampato = False AndAlso TestataFatturaVendita.PreFattura = False Then
                        'APRO POPUP PER INVIO
                        NuovoBottone = New ToolBar.OpzioniToolItem

                        NuovoBottone.Icona = "Mail"

                        If Language.ContainsKey("archiviapdfinviamail") Then
                            NuovoBottone.Descrizione = Language("archiviapdfinviamail")
                        Else
                            NuovoBottone.Descrizione = "archiviapdfinviamail"
                        End If

                        Informazioni = "app=" & Request("app")
                        Informazioni &= "&page=3"
                        Informazioni &= "&azione=archiviapdfinviamail"

                        GeneraUrl(Informazioni, True, True, True)

                        NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                        MenuBottoni.Add(NuovoBottone)
                    Else

                        ' Reached for printed documents or pre-invoices, which get a plain mail
                        ' action with no archiving.
                        NuovoBottone = New ToolBar.OpzioniToolItem
                        NuovoBottone.Icona = "Mail"

                        If Language.ContainsKey("inviamail") Then
                            NuovoBottone.Descrizione = Language("inviamail")
                        Else
                            NuovoBottone.Descrizione = "inviamail"
                        End If

                        Informazioni = "app=" & Request("app")
                        Informazioni &= "&page=3"
                        Informazioni &= "&azione=inviamail"

                        GeneraUrl(Informazioni, True, True, True)

                        NuovoBottone.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                        MenuBottoni.Add(NuovoBottone)

                    End If
                End If

            End If

            If Language.ContainsKey("documentopdf") Then
                Titolo = Language("documentopdf")
            Else
                Titolo = "documentopdf"
            End If

            ' The PDF button always has a non-empty menu, because both print branches above add at
            ' least one item. The button's own script is empty, and F10 is its shortcut.
            TBNav.AddButton("", "ButtonFilePdf", Titolo, KeyboardButtonsFunction.F10Key, MenuBottoni)

            '************************************************************************************************************************ 

            'SE PARAMETRO GESTIFATTURE = .T. VALUTO SE PROPORRE LO STATO ELETTRONICO DELLA FATTURA


            '*** Gestione pulsante menu stato elettronico 

            If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso CStr(ListaParametri("GESTISCIFATTURE")) <> "" AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE")) = True AndAlso (ListaFunzioni.ContainsKey("GESTISCIFATTURE") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIFATTURE")) = True) Then

                ' The electronic-invoice menu is built only when GESTISCIFATTURE is enabled both
                ' as a parameter and as a user function. Unlike the earlier checks, the function
                ' value is parsed here without first testing for an empty string.
                Dim MenuFattEleButton As New ArrayList
                Dim NuovoBottoneFattEle As New ToolBar.OpzioniToolItem

                Dim AnagraficaElementoFE As AnagraficaElementi

                ' A second lookup of the holder with an extra True argument. Its result is used
                ' only for the PaPr attribute, and a blank Codice aborts the whole build as
                ' before.
                AnagraficaElementoFE = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaVendita.IntestatarioOriginale, , , True)
                If CStr(AnagraficaElementoFE.Codice).Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFatturaVendita.IntestatarioOriginale)
                End If

                ' Holders classed as PubblicaAmministrazione get no electronic-invoice button at
                ' all. The menu is built and added only for other PaPr values.
                If AnagraficaElementoFE.AttributiFinanziari.PaPr <> FunzioniElementi.PaPr.PubblicaAmministrazione Then

                    ' NonGestita invoices can only be included. Every other state gets the preview
                    ' items plus state-dependent actions.
                    If TestataFatturaVendita.StatoFattElettronica <> FunzioniFattureVendita.StatoFatturazioneElettronica.NonGestita Then
                        If ModalitaScheda = ModalitaScheda.Modifica Then
                            ' Exclusion is possible only in edit mode and only while the invoice
                            ' is still NonInviata.
                            If TestataFatturaVendita.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.NonInviata Then

                                NuovoBottoneFattEle = New ToolBar.OpzioniToolItem

                                If Language.ContainsKey("escludifattele") Then
                                    NuovoBottoneFattEle.Descrizione = Language("escludifattele")
                                Else
                                    NuovoBottoneFattEle.Descrizione = "escludifattele"
                                End If
                                NuovoBottoneFattEle.Icona = "actDelete"

                                Informazioni = "app=" & Request("app")
                                Informazioni &= "&page=3"
                                Informazioni &= "&azione=escludifattele"
                                GeneraUrl(Informazioni, True, True, False)

                                NuovoBottoneFattEle.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                                MenuFattEleButton.Add(NuovoBottoneFattEle)

                            End If
                        End If

                        '*** gestione delle azioni per statoelettronico =! NonGestito 
                        NuovoBottoneFattEle = New ToolBar.OpzioniToolItem

                        ' The XML preview is added for every managed state, in both modes.
                        If Language.ContainsKey("anteprimaxml") Then
                            NuovoBottoneFattEle.Descrizione = Language("anteprimaxml")
                        Else
                            NuovoBottoneFattEle.Descrizione = "anteprimaxml"
                        End If
                        NuovoBottoneFattEle.Icona = "xml"

                        Informazioni = "app=" & Request("app")
                        Informazioni &= "&page=3"
                        Informazioni &= "&azione=anteprimaxml"
                        GeneraUrl(Informazioni, True, True, False)

                        NuovoBottoneFattEle.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                        MenuFattEleButton.Add(NuovoBottoneFattEle)

                        ' The archived XML is offered only once the invoice has moved past
                        ' NonInviabile and NonInviata. For example, DaInviare and InErrore both
                        ' show it.
                        If TestataFatturaVendita.StatoFattElettronica <> FunzioniFattureVendita.StatoFatturazioneElettronica.NonInviabile AndAlso TestataFatturaVendita.StatoFattElettronica <> FunzioniFattureVendita.StatoFatturazioneElettronica.NonInviata Then

                            NuovoBottoneFattEle = New ToolBar.OpzioniToolItem

                            If Language.ContainsKey("docarchiviatofattele") Then
                                NuovoBottoneFattEle.Descrizione = Language("docarchiviatofattele")
                            Else
                                NuovoBottoneFattEle.Descrizione = "docarchiviatofattele"
                            End If
                            NuovoBottoneFattEle.Icona = "xml"

                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=3"
                            Informazioni &= "&azione=docarchiviatofattele"
                            GeneraUrl(Informazioni, True, True, False)

                            NuovoBottoneFattEle.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                            MenuFattEleButton.Add(NuovoBottoneFattEle)
                        End If

                        NuovoBottoneFattEle = New ToolBar.OpzioniToolItem

                        ' The simplified rendering uses the PDF icon and, like the XML preview, is
                        ' added for every managed state.
                        If Language.ContainsKey("xmlsemplificato") Then
                            NuovoBottoneFattEle.Descrizione = Language("xmlsemplificato")
                        Else
                            NuovoBottoneFattEle.Descrizione = "xmlsemplificato"
                        End If
                        NuovoBottoneFattEle.Icona = "Pdf"

                        Informazioni = "app=" & Request("app")
                        Informazioni &= "&page=3"
                        Informazioni &= "&azione=xmlsemplificato"
                        GeneraUrl(Informazioni, True, True, False)

                        NuovoBottoneFattEle.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                        MenuFattEleButton.Add(NuovoBottoneFattEle)



                        ' Entering the send code needs edit mode, a state of NonInviata, InErrore
                        ' or DaInviare, and a causal whose NoFattEle is False. The invoice key is
                        ' included in the action string.
                        If ModalitaScheda = ModalitaScheda.Modifica Then
                            'PROPONI PULSANTE INSERISCI CODICE D INVIO SE LA CAUSALE NON ESCLUDE LA FATTURA ELETTRONICA
                            If TestataFatturaVendita.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.NonInviata OrElse TestataFatturaVendita.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.InErrore OrElse TestataFatturaVendita.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.DaInviare Then

                                If ObjCausale.NoFattEle = False Then
                                    NuovoBottoneFattEle = New ToolBar.OpzioniToolItem

                                    If Language.ContainsKey("inseriscicodainvio") Then
                                        NuovoBottoneFattEle.Descrizione = Language("inseriscicodainvio")
                                    Else
                                        NuovoBottoneFattEle.Descrizione = "inseriscicodainvio"
                                    End If
                                    NuovoBottoneFattEle.Icona = "ReturnSelection"

                                    Informazioni = "app=" & Request("app")
                                    Informazioni &= "&page=3"
                                    Informazioni &= "&azione=fattelettronica"
                                    Informazioni &= "&listachiavifatt=" & TestataFatturaVendita.Chiave

                                    GeneraUrl(Informazioni, True, True, False)

                                    NuovoBottoneFattEle.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                                    MenuFattEleButton.Add(NuovoBottoneFattEle)
                                End If

                            End If
                        End If


                    Else
                        '*** gestione delle azioni per statoelettronico =NonGestita
                        If ModalitaScheda = ModalitaScheda.Modifica Then

                            ' For NonGestita, view mode adds no items. The electronic-invoice
                            ' button below is then added with an empty menu.
                            NuovoBottoneFattEle = New ToolBar.OpzioniToolItem

                            If Language.ContainsKey("includifattele") Then
                                NuovoBottoneFattEle.Descrizione = Language("includifattele")
                            Else
                                NuovoBottoneFattEle.Descrizione = "includifattele"
                            End If
                            NuovoBottoneFattEle.Icona = "Conferma"

                            Informazioni = "app=" & Request("app")
                            Informazioni &= "&page=3"
                            Informazioni &= "&azione=includifattele"
                            GeneraUrl(Informazioni, True, True, False)

                            NuovoBottoneFattEle.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container2"))
                            MenuFattEleButton.Add(NuovoBottoneFattEle)
                        End If


                    End If

                    If Language.ContainsKey("fatturaele") Then
                        Titolo = Language("fatturaele")
                    Else
                        Titolo = "fatturaele"
                    End If
                    ' No keyboard shortcut is passed for this button. It appears between the PDF
                    ' menu and the return menu.
                    TBNav.AddButton("", "ButtonFEBlack", Titolo, , MenuFattEleButton)
                End If
            End If


            'TORNA
            Dim TornaMenuButtons As New ArrayList
            ' The return menu always holds exactly two items, selection first and desktop second.
            ' Both post to the current page into container1.
            Dim NuovoBottoneTorna As New ToolBar.OpzioniToolItem

            If Language.ContainsKey("tornaaselezione") Then
                NuovoBottoneTorna.Descrizione = Language("tornaaselezione")
            Else
                NuovoBottoneTorna.Descrizione = "tornaaselezione"
            End If
            NuovoBottoneTorna.Icona = "ReturnSelection"

            Informazioni = "app=" & Request("app")
            Informazioni &= "&page=" & Request("page")
            Informazioni &= "&azione=tornaaselezione"
            GeneraUrl(Informazioni, True, True, False)

            ' Container1 is the same target used by the mode-switch buttons, so leaving the card
            ' replaces the card's own area.
            NuovoBottoneTorna.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container1"))


            TornaMenuButtons.Add(NuovoBottoneTorna)
            NuovoBottoneTorna = New ToolBar.OpzioniToolItem

            If Language.ContainsKey("tornaadesktop") Then
                NuovoBottoneTorna.Descrizione = Language("tornaadesktop")
            Else
                NuovoBottoneTorna.Descrizione = "tornaadesktop"
            End If
            NuovoBottoneTorna.Icona = "ReturnDesktop"

            Informazioni = "app=" & Request("app")
            Informazioni &= "&page=" & Request("page")
            Informazioni &= "&azione=tornaadesktop"
            GeneraUrl(Informazioni, True, True, False)

            NuovoBottoneTorna.JavaScripts = ScriptAjaxExecute(Informazioni, Request("container1"))


            TornaMenuButtons.Add(NuovoBottoneTorna)

            If Language.ContainsKey("torna") Then
                Titolo = Language("torna")
            Else
                Titolo = "torna"
            End If
            ' F11 opens the return menu. Like the PDF button, its main script is empty and its
            ' actions live in the drop-down.
            TBNav.AddButton("", "ButtonDesktop", Titolo, KeyboardButtonsFunction.F11Key, TornaMenuButtons)

            ' Adding the finished toolbar is the only effect on the page. Nothing is added if any
            ' earlier step threw.
            Me.Controls.Add(TBNav)

        Catch ex As Exception
            ' Errors are logged with the current user and otherwise swallowed, so the caller
            ' continues rendering the rest of the card.
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Builds the click handler text. With Url "app=x&amp;page=3&amp;azione=torna" and Container
    ''' "c2", the result is AjaxExecute('app=x&amp;page=3&amp;azione=torna','c2','POST');. Container
    ''' goes through JavaScriptStringEncode, while Url is inserted as given between single quotes.
    ''' </summary>
    Private Shared Function ScriptAjaxExecute(ByVal Url As String, ByVal Container As String) As String
        Return "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Container) & "','POST');"
    End Function

#End Region


End Class
