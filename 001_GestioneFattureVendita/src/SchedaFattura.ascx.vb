' Builds the parts of a sales invoice card as a user control. It produces a tab bar where each tab
' posts back through AjaxExecute into container1 with its own tab value. It also produces an empty
' data DIV that an injected script fills from an action chosen by the current tab, and scripts
' that unlock the record and then redirect to the desktop or to the originating list. It can also
' open a lock-information window. GeneraUrl appends the invoice key, section, containers, list
' search state and tab search fields to every address, so the next request can restore the same
' list and card state. ValoreUrl and ValoreScript encode request values for URLs and for script
' literals respectively.
Imports System.Web
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVan
Imports PWKernel
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports System.Data.Odbc
Imports PopUpRicerca.RicercaClientiFornitori
Imports System.Collections.Specialized

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

    
    ''' <summary>
    ''' Configuration flags keyed by name, holding text parsed as Boolean. They are read either
    ''' through ContainsKey then Boolean.Parse, where a missing key counts as off, or through
    ''' GetFlag. Here they decide whether the attachments and notes tabs appear and which optional
    ''' search filters GeneraUrl forwards.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Module switches read the same way as ListaParametri. The only key read here is
    ''' GESTIONEETICHETTE, which decides whether the labels tab is built.
    ''' </summary>
    Private ListaModuli As Dictionary(Of String, String)

#Region "Stampe"

    ''' <summary>
    ''' Stampa la tabella dei Tabs della scheda 
    ''' </summary>
    ''' <returns>ritorna l'oggetto Tabs da stampare nella pagina web</returns>
    Private Function StampaTabella_Tabs(ByRef DBData As OdbcConnection) As Tabs
        ' Builds one tab per section in a fixed order. Title and Selected are reused and
        ' reassigned for each tab. Any exception, including a FormatException from Boolean.Parse
        ' on a flag value that isn't "True" or "False", is logged and returns Nothing for the
        ' whole bar.
        Try
            'Dichiarazione variabili
            Dim Stampa As New Tabs(Login)
            Dim Title As String = ""
            Dim Selected As Boolean = False
            ' One base address is shared by every tab, and each Add appends its own &tab= value to
            ' it.
            Dim Url As String
            'Tabs Testata
            Url = "app=" & ValoreUrl("app")
            Url &= "&page=" & ValoreUrl("page")
            Dim NumeroAllegati As Integer
            ' The third argument True makes GeneraUrl append the live search fields of the current
            ' tab, read from the page with $() when the tab is clicked. Those fragments close and
            ' reopen the quoted address, which is why it is embedded inside AjaxExecute('...').
            GeneraUrl(Url, True, True, True, False)
            If Language.ContainsKey("tabtestata") Then
                Title = Language("tabtestata")
            Else
                Title = "tabtestata"
            End If
            ' Only the tab whose name equals the request's tab value is marked selected, so a
            ' missing tab value leaves none selected.
            If (Request("tab") = "testata") Then
                Selected = True
            Else
                Selected = False
            End If
            ' Container names are JavaScript-encoded because they sit inside a single-quoted
            ' script literal, while the values inside Url were already URI-escaped by ValoreUrl.
            Stampa.Add("AjaxExecute('" & Url & "&tab=testata','" & ValoreScript("container1") & "','POST');", Title, Selected)
            'Tabs Dettagli Righe
            If (Language.ContainsKey("tabrighe")) Then
                Title = Language("tabrighe")
            Else
                Title = "tabrighe"
            End If
            If (Request("tab") = "righe") Then
                Selected = True
            Else
                Selected = False
            End If
            Stampa.Add("AjaxExecute('" & Url & "&tab=righe','" & ValoreScript("container1") & "','POST');", Title, Selected)
            'Tab Allegati
            Dim WhereCondizione As New Collections.Specialized.StringCollection
            ' Both the parameter and the function flag must exist and be true. AndAlso stops
            ' before Boolean.Parse when a key is absent, so an absent key just hides the tab.
            If ListaParametri.ContainsKey("VISUALIZZATAB_ALLEGATI") AndAlso Boolean.Parse(ListaParametri("VISUALIZZATAB_ALLEGATI")) _
                               AndAlso ListaFunzioni.ContainsKey("VISUALIZZATAB_ALLEGATI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZATAB_ALLEGATI")) Then
                If (Language.ContainsKey("taballegati")) Then
                    Title = Language("taballegati")
                Else
                    Title = "taballegati"
                End If
                If (Request("tab") = "allegati") Then
                    Selected = True
                Else
                    Selected = False
                End If
                ' Counts the attachment rows linked to the current invoice through CHIAVEFATTURA.
                ' The last Add argument passes whether that count is above zero, for example False
                ' for 0 attachments and True for 2.
                NumeroAllegati = CInt(Utility.GetCodeValue(Login.DBAziendaString, "dt_fatven_all", TestataFatturaVendita.Chiave, "CHIAVEFATTURA", _
                                            "COUNT(CHIAVE)", True))
                Stampa.Add("AjaxExecute('" & Url & "&tab=allegati','" & ValoreScript("container1") & "','POST');", Title, Selected, , , (NumeroAllegati > 0))
            End If
            'Tabs Note
            If ListaParametri.ContainsKey("VISUALIZZATAB_NOTE") AndAlso Boolean.Parse(ListaParametri("VISUALIZZATAB_NOTE")) _
                      AndAlso ListaFunzioni.ContainsKey("VISUALIZZATAB_NOTE") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZATAB_NOTE")) Then
                If (Language.ContainsKey("tabnote")) Then
                    Title = Language("tabnote")
                Else
                    Title = "tabnote"
                End If
                If (Request("tab") = "note") Then
                    Selected = True
                Else
                    Selected = False
                End If
                ' A fresh collection is created for each count so the condition of one query never
                ' carries into the next.
                WhereCondizione = New Collections.Specialized.StringCollection
                ' The ordinary notes count excludes the commercial type and the second count below
                ' includes only that type, so every note falls into exactly one of the two tabs.
                WhereCondizione.Add("TIPONOTA <> " & PWKernel.FunzioniCommenti.TipoNota.Commerciale)
                Dim NumeroNote As Integer = CInt(Utility.GetCodeValue(Login.DBAziendaString, "dt_fatven_head_note", TestataFatturaVendita.Chiave, "CHIAVEFATTURA", _
                                            "COUNT(CHIAVE)", True, WhereCondizione))
                Stampa.Add("AjaxExecute('" & Url & "&tab=note','" & ValoreScript("container1") & "','POST');", Title, Selected, , , (NumeroNote > 0))
                'Tabs Note Commerciali
                Dim ToolTipText As String = ""
                ' Only the commercial notes tab carries a tooltip, with the key itself as fallback
                ' text like the titles.
                If (Language.ContainsKey("tttabnotecomm")) Then
                    ToolTipText = Language("tttabnotecomm")
                Else
                    ToolTipText = "tttabnotecomm"
                End If
                If (Language.ContainsKey("tabnotecomm")) Then
                    Title = Language("tabnotecomm")
                Else
                    Title = "tabnotecomm"
                End If
                If (Request("tab") = "notecomm") Then
                    Selected = True
                Else
                    Selected = False
                End If
                WhereCondizione = New Collections.Specialized.StringCollection
                WhereCondizione.Add("TIPONOTA=" & PWKernel.FunzioniCommenti.TipoNota.Commerciale)
                NumeroNote = CInt(Utility.GetCodeValue(Login.DBAziendaString, "dt_fatven_head_note", TestataFatturaVendita.Chiave, "CHIAVEFATTURA", _
                                            "COUNT(CHIAVE)", True, WhereCondizione))
                ' The fourth argument is left at its default so the tooltip lands in the fifth
                ' position.
                Stampa.Add("AjaxExecute('" & Url & "&tab=notecomm','" & ValoreScript("container1") & "','POST');", Title, Selected, , ToolTipText, (NumeroNote > 0))
            End If 'Visualizza Tab Note
            'Tabs Documenti Legati
            If (Language.ContainsKey("tabdocumentilegati")) Then
                Title = Language("tabdocumentilegati")
            Else
                Title = "tabdocumentilegati"
            End If
            If (Request("tab") = "documentilegati") Then
                Selected = True
            Else
                Selected = False
            End If
            Stampa.Add("AjaxExecute('" & Url & "&tab=documentilegati','" & ValoreScript("container1") & "','POST');", Title, Selected)
            'Tabs Etichette
            If ListaModuli.ContainsKey("GESTIONEETICHETTE") AndAlso Boolean.Parse(ListaModuli("GESTIONEETICHETTE")) Then
                Dim valida As Boolean
                ' Loads the invoice rows to check whether every row has labels that fit its
                ' quantity.
                Dim RigheCol = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFatturaVendita.Chiave)
                valida = False
                For Each Riga As FunzioniFattureVendita.RigaFattura In RigheCol
                    ' Rows with a nonzero ChiaveDDT are skipped, so only rows with ChiaveDDT equal
                    ' to 0 are checked.
                    If Riga.ChiaveDDT <> 0 Then Continue For
                    Dim Sql As String = "SELECT SUM(QUANTITA) as QUANTITA FROM dt_label WHERE TIPORIFERIMENTO=" & PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita & _
                                          " AND CHIAVERIGARIFERIMENTO=" & Riga.Chiave
                    ' Runs on the connection passed in by the caller, which must already be open.
                    Dim cmd As New OdbcCommand(Sql, DBData)
                    Dim oQuantita As Object = cmd.ExecuteScalar
                    Dim Quantita As Decimal = 0 '321008 decimali
                    ' SUM over no matching label rows gives NULL, so both Nothing and DBNull are
                    ' treated as zero labels.
                    If oQuantita Is Nothing OrElse oQuantita Is DBNull.Value Then
                        Quantita = 0
                    Else
                        Quantita = oQuantita
                    End If
                    ' A checked row with no labels at all is enough to flag the tab, and the loop
                    ' stops at the first such row.
                    If Quantita = 0 Then
                        valida = True
                        Exit For
                    End If
                    ' The labels must be a whole multiple of the row quantity: for a row quantity
                    ' of 4, a label total of 8 gives 8 Mod 4 = 0 and passes, while 6 gives 2 and
                    ' flags. A zero row quantity flags at once, and OrElse keeps Mod from running
                    ' with a zero divisor.
                    If Riga.Quantita = 0 OrElse Quantita Mod Riga.Quantita <> 0 Then
                        valida = True
                        Exit For
                    End If
                Next
                If (Language.ContainsKey("tabetichette")) Then
                    Title = Language("tabetichette")
                Else
                    Title = "tabetichette"
                End If
                If (Request("tab") = "etichette") Then
                    Selected = True
                Else
                    Selected = False
                End If
                ' A flagged tab gets the ButtonRedAsteriskBlink style as an extra argument;
                ' otherwise the tab is added plainly.
                If valida Then
                    Stampa.Add("AjaxExecute('" & Url & "&tab=etichette','" & ValoreScript("container1") & "','POST');", Title, Selected, "ButtonRedAsteriskBlink")
                Else
                    Stampa.Add("AjaxExecute('" & Url & "&tab=etichette','" & ValoreScript("container1") & "','POST');", Title, Selected)
                End If
            End If
            'Tabs Fatturazione Elettronica
            If (Language.ContainsKey("tabfatturazioneelettronica")) Then
                Title = Language("tabfatturazioneelettronica")
            Else
                Title = "tabfatturazioneelettronica"
            End If
            If (Request("tab") = "fatturazioneelettronica") Then
                Selected = True
            Else
                Selected = False
            End If
            Stampa.Add("AjaxExecute('" & Url & "&tab=fatturazioneelettronica','" & ValoreScript("container1") & "','POST');", Title, Selected)

            ' The order of the Add calls fixes the display order: header, rows, attachments,
            ' notes, commercial notes, linked documents, labels, electronic invoicing. Tabs that
            ' are switched off are simply skipped.
            Return Stampa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stampa il Container che conterrà la tabella dati che varia in base al Tab cliccato
    ''' </summary>
    ''' <returns>ritorna l'oggetto HtmlGenericControl da stampare nella pagina web</returns>
    Private Function StampaTabella_ContainerDati() As HtmlGenericControl
        ' Returns an empty DIV and adds, to this control's own Controls, a script that loads the
        ' DIV content. The script targets this control's ClientID joined with the DIV ID, so the
        ' action is chosen here but the data arrives in a second request.
        Try
            'Dichiarazione Variabili
            Dim Tabella As New HtmlGenericControl("DIV")
            Tabella.ID = "ContainerTableDati"
            Dim Url As String = ""

            'Crea div interno
            Select Case Request("tab")
                    Case "testata"
                        Url = "app=" & ValoreUrl("app")
                        Url &= "&page=" & ValoreUrl("page")
                        Url &= "&azione=caricatabellatestata"
                        ' The arguments add containers, list search state and card details (tab,
                        ' view mode, row type and view type), but no live tab search fields.
                        GeneraUrl(Url, True, True, False, True)
                    Case "righe"
                        Url = "app=" & ValoreUrl("app")
                        Url &= "&page=" & ValoreUrl("page")
                        Url &= "&azione=caricatabellarighe"
                        GeneraUrl(Url, True, True, False, True)
                    Case "allegati"
                        Url = "app=" & ValoreUrl("app")
                        Url &= "&page=" & ValoreUrl("page")
                        Url &= "&azione=caricatabellaallegati"
                        ' Only the attachments case also forwards the document type and image type
                        ' values.
                        Url &= "&tipodocumento=" & ValoreUrl("tipodocumento")
                        Url &= "&tipoimmagine=" & ValoreUrl("tipoimmagine")
                        GeneraUrl(Url, True, True, False, True)
                    ' Both notes tabs share one action; the &tab= value added through the card
                    ' details tells them apart.
                    Case "note", "notecomm"
                        Url = "app=" & ValoreUrl("app")
                        Url &= "&page=" & ValoreUrl("page")
                        Url &= "&azione=caricatabellanote"
                        GeneraUrl(Url, True, True, False, True)
                    Case "documentilegati"
                        Url = "app=" & ValoreUrl("app")
                        Url &= "&page=" & ValoreUrl("page")
                        Url &= "&azione=caricatabelladocumentilegati"
                        GeneraUrl(Url, True, True, False, True)
                    Case "etichette"
                        ' Labels are served by another application page, given the invoice key and
                        ' reference type directly. Container1 is redirected to this control's data
                        ' DIV and container2 and container3 are added by hand, so GeneraUrl is
                        ' called with containers off to avoid a second container1.
                        Url = "app=GestioneEtichette"
                        Url &= "&page=3"
                        Url &= "&azione=caricatabella"
                        Url &= "&tiporiferimento=" & PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita
                        Url &= "&chiavetestatariferimento=" & TestataFatturaVendita.Chiave
                        Url &= "&container1=" & Me.ClientID & "_ContainerTableDati"
                        Url &= "&container2=" & ValoreUrl("container2")
                        Url &= "&container3=" & ValoreUrl("container3")
                        GeneraUrl(Url, False, True, False, True)
                    Case "fatturazioneelettronica"
                        Url = "app=" & ValoreUrl("app")
                        Url &= "&page=" & ValoreUrl("page")
                        Url &= "&azione=caricatabellafattelettronica"
                        GeneraUrl(Url, True, True, False, True)
                End Select 'Caricamento Contenitore

            'Carica Ajax contenitore
            Dim AjaxCall As New HtmlGenericControl("SCRIPT")
            AjaxCall.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');"
            Me.Controls.Add(AjaxCall)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sblocca il record e reindirizza la pagina alla lista desktop
    ''' </summary>
    Private Sub TornaADesktop()
        ' Unlocking must succeed first. A False result is turned into an exception that the Catch
        ' only logs, so no redirect script is emitted and the card stays open.
        Try
            'Sblocco del record 
            If Not FunzioniFattureVendita.SbloccaRecordFattureVendita() Then
                Throw New Exception("er_SbloccaRecordFattureVendita")
            End If
            Dim init As New HtmlGenericControl("SCRIPT")

            ' Goes to page 1 of the same application, without forwarding any search state.
            init.InnerHtml = "window.location.href = 'default.aspx?app=" & ValoreUrl("app") & "&page=1'"
            Me.Controls.Add(init)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Sblocca il record e reindirizza la pagina alla lista che ha lanciato la visualizzazione della scheda
    ''' </summary>
    Private Sub TornaASelezione()
        Try
            'Sblocco del record 
            If Not FunzioniFattureVendita.SbloccaRecordFattureVendita() Then
                Throw New Exception("er_SbloccaRecordFattureVendita")
            End If
            'Spostamento alla lista che ha lanciato la visualizzazione
            Dim init As New HtmlGenericControl("SCRIPT")
            Dim Url As String = ""

            ' Starting from an empty string, GeneraUrl appends only the key, the section and the
            ' list search state, each beginning with &. That lets it follow the page number
            ' directly, and its quoted encodeURIComponent fragments fit the single-quoted href
            ' literal.
            GeneraUrl(Url, False, True, False, False)
            ' Lists opened from the row search go back to page 7; every other origin goes back to
            ' page 5.
            If (Request("provenienza") = "ricercaxrighe") Then
                init.InnerHtml = "window.location.href='default.aspx?app=" & ValoreUrl("app") & "&page=7" & Url & "'"
            Else
                init.InnerHtml = "window.location.href='default.aspx?app=" & ValoreUrl("app") & "&page=5" & Url & "'"
            End If
            Me.Controls.Add(init)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Asks page 3 for the record-lock information and shows it in container3, identifying the user
    ''' who holds the lock.
    ''' </summary>
    Private Sub LanciaWindowRecordBloccato(ByVal UserInuse As String)
        Try
            Dim ajaxRecLock As New HtmlGenericControl("SCRIPT")
            Dim Url As String

            'Lancia Ajax per la window delle info di blocco record
            Url = "app=" & ValoreUrl("app")
            Url &= "&page=3"
            Url &= "&azione=informazionirecordlock"
            ' The lock owner's session id goes sealed to this browser session (a Nothing one as empty).
            Url &= "&usercode=" & Uri.EscapeDataString(Utility.SessionCryptData(Session.SessionID, If(UserInuse, "")))
            ajaxRecLock.InnerHtml = "AjaxExecute('" & Url & "','" & ValoreScript("container3") & "','POST');"
            Me.Controls.Add(ajaxRecLock)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

#End Region

    ''' <summary>
    ''' Crea la Url con tutti gli elementi necessari
    ''' </summary>
    ''' <param name="Url"> Url da completare</param>
    ''' <param name="IFContainer">Boolean che decide se aggiungere il container alla Url</param>
    ''' <param name="IFDettagliRicerca">Boolean che decide se aggiungere gli elementi di ricerca alla Url</param>
    ''' <param name="IfCercaTab">Boolean che decide se aggiungere gli elemtni di ricerca del Tab alla Url</param>
    ''' <param name="IFDettagliScheda">Boolean che decide se aggiungere gli elementi della Scheda alla Url</param>
    Private Sub GeneraUrl(ByRef Url As String, ByVal IFContainer As Boolean, ByVal IFDettagliRicerca As Boolean, ByVal IfCercaTab As Boolean, ByVal IFDettagliScheda As Boolean)
        ' Appends to the caller's string through ByRef, and every piece starts with &. The key and
        ' section are always added first; if an error is logged, Url keeps whatever was already
        ' appended.
        Try
            Url &= "&chiavefattura=" & ValoreUrl("chiavefattura")
            ' A pre-invoice sets both the prefatture section and the prefattura flag, while an
            ' ordinary invoice sends an empty section.
            If TestataFatturaVendita.PreFattura Then
                Url &= "&sezione=prefatture"
                Url &= "&prefattura=true"
            Else
                Url &= "&sezione="
            End If
            'Container Aggiuntivi per la stampa del dettaglio
            If IFContainer Then
                Url &= "&container1=" & ValoreUrl("container1")
                Url &= "&container2=" & ValoreUrl("container2")
                Url &= "&container3=" & ValoreUrl("container3")
            End If
            'Dettagli Ricerca
            If IFDettagliRicerca Then

                ' Paging, sorting and list filters are copied from the current request so the list
                ' reopens as it was left.
                Url &= "&actualpage=" & ValoreUrl("actualpage")
                Url &= "&totalpage=" & ValoreUrl("totalpage")
                Url &= "&orddettaglio=" & ValoreUrl("orddettaglio")
                Url &= "&ordverso=" & ValoreUrl("ordverso")
                Url &= "&findnumerofattura=" & ValoreUrl("findnumerofattura")
                Url &= "&findcausale=" & ValoreUrl("findcausale")
                Url &= "&findcliefatt=" & ValoreUrl("findcliefatt")
                Url &= "&findcliesped=" & ValoreUrl("findcliesped")
                Url &= "&finddatacreazioneinizio=" & ValoreUrl("finddatacreazioneinizio")
                Url &= "&finddatacreazionefine=" & ValoreUrl("finddatacreazionefine")
                Url &= "&finddataconsegnainizio=" & ValoreUrl("finddataconsegnainizio")
                Url &= "&finddataconsegnafine=" & ValoreUrl("finddataconsegnafine")
                Url &= "&findinviomail=" & ValoreUrl("findinviomail")
                Url &= "&findstatopagamento=" & ValoreUrl("findstatopagamento")
                Url &= "&findesitopagamento=" & ValoreUrl("findesitopagamento")
                Url &= "&provenienza=" & ValoreUrl("provenienza")
                Url &= "&findstatofattele=" & ValoreUrl("findstatofattele")
                Url &= "&cercanumerofattura=" & ValoreUrl("cercanumerofattura")
                Url &= "&cercarifddt=" & ValoreUrl("cercarifddt")
                Url &= "&cercadatafatturada=" & ValoreUrl("cercadatafatturada")
                Url &= "&cercadatafatturaa=" & ValoreUrl("cercadatafatturaa")
                Url &= "&cercaprodotto=" & ValoreUrl("cercaprodotto")
                ' The creation date filter is forwarded when either the header-level or the
                ' row-level creation date option is on.
                If (ListaParametri.ContainsKey("FILTAGGT_DATACREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_DATACREAZIONE"))) OrElse _
                  (ListaParametri.ContainsKey("FILTAGGR_DATACREAZIONERIGA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_DATACREAZIONERIGA"))) Then
                    Url &= "&finddatacreazione=" & ValoreUrl("finddatacreazione")
                End If
                If ListaParametri.ContainsKey("FILTAGGT_USERCREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_USERCREAZIONE")) Then
                    Url &= "&cercautcreazione=" & ValoreUrl("cercautcreazione")
                End If
                ' This flag and the suggested supplier flag are read through the GetFlag extension
                ' with False passed as the fallback, instead of ContainsKey and Boolean.Parse.
                If ListaParametri.GetFlag("FILTAGGT_ASSOCIAZIONE", False) Then
                    Url &= "&cercaassociazione=" & ValoreUrl("cercaassociazione")
                End If
                Url &= "&itaest=" & ValoreUrl("itaest")
                Url &= "&findclieint=" & ValoreUrl("findclieint")
                Url &= "&findindirizzospedizione=" & ValoreUrl("findindirizzospedizione")
                If ListaParametri.ContainsKey("FILTAGGR_ASSOCIAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_ASSOCIAZIONE")) Then
                    Url &= "&findassociazione=" & ValoreUrl("findassociazione")
                End If
                If ListaParametri.ContainsKey("FILTAGGR_MODPAGAMENTO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MODPAGAMENTO")) Then
                    Url &= "&findmodpag=" & ValoreUrl("findmodpag")
                End If
                If ListaParametri.ContainsKey("FILTAGGR_CONSORZIO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CONSORZIO")) Then
                    Url &= "&findconsorzio=" & ValoreUrl("findconsorzio")
                End If
                If ListaParametri.ContainsKey("FILTAGGR_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MAGAZZINO")) Then
                    Url &= "&findmagazzino=" & ValoreUrl("findmagazzino")
                End If
                If ListaParametri.ContainsKey("FILTAGGR_AGENTE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_AGENTE")) Then
                    Url &= "&findagente=" & ValoreUrl("findagente")
                End If
                If ListaParametri.ContainsKey("FILTAGGR_CAPOZONA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CAPOZONA")) Then
                    Url &= "&findcapozona=" & ValoreUrl("findcapozona")
                End If
                If ListaParametri.ContainsKey("FILTAGGR_CODIVA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CODIVA")) Then
                    Url &= "&findassogiva=" & ValoreUrl("findassogiva")
                End If
                If ListaParametri.GetFlag("FILTAGGR_FORNITORESUGGERITO", False) Then
                    Url &= "&findfornitoresuggerito=" & ValoreUrl("findfornitoresuggerito")
                End If

                ' Without live tab fields, the row and attachment search values already in the
                ' request are re-sent as script fragments. The closing quote, encodeURIComponent
                ' call and reopening quote turn each one into concatenation inside whatever
                ' single-quoted literal holds the Url.
                If Not IfCercaTab Then
                    Url &= "&cercaschedaproduct='+encodeURIComponent('" & Utility.ValidateString(Request("cercaschedaproduct"), MatchType.Strong) & "')+'"
                    Url &= "&findnumeroddt='+encodeURIComponent('" & Utility.ValidateString(Request("findnumeroddt"), MatchType.Strong) & "')+'"
                    Url &= "&findnumeroordine='+encodeURIComponent('" & Utility.ValidateString(Request("findnumeroordine"), MatchType.Strong) & "')+'"
                    Url &= "&findnumerodoc='+encodeURIComponent('" & Utility.ValidateString(Request("findnumerodoc"), MatchType.Strong) & "')+'"
                    Url &= "&finddescrizionedoc='+encodeURIComponent('" & Utility.ValidateString(Request("finddescrizionedoc"), MatchType.Strong) & "')+'"
                    Url &= "&findtipodoc='+encodeURIComponent('" & Utility.ValidateString(Request("findtipodoc"), MatchType.Strong) & "')+'"

                End If
            End If
            'Dettagli Ricerca del Relativo Tab
            If (IfCercaTab) Then
                ' Nothing is turned into an empty string before trimming. Only the rows and
                ' attachments tabs add live fields, read by element IDs prefixed with this
                ' control's ClientID; other tabs add none.
                Select Case If(Request("tab"), "").Trim()
                    Case "righe"
                        Url &= "&cercaschedaproduct='+encodeURIComponent($('" & Me.ClientID & "_RicercaSchedaProduct').value)+'"
                        Url &= "&findnumeroddt='+encodeURIComponent($('" & Me.ClientID & "_TextCercaNumeroDDT').value)+'"
                        Url &= "&findnumeroordine='+encodeURIComponent($('" & Me.ClientID & "_TextCercaNumeroOrdine').value)+'"
                    Case "allegati"
                        Url &= "&findnumerodoc='+encodeURIComponent($('" & Me.ClientID & "_TextNumeroDoc').value)+'"
                        Url &= "&finddescrizionedoc='+encodeURIComponent($('" & Me.ClientID & "_TextDescrizioneDoc').value)+'"
                        Url &= "&findtipodoc='+ encodeURIComponent($('" & Me.ClientID & "_FindTipoDoc_Hidden').value)+'"
                End Select
            End If
            'Dettagli della Scheda
            If IFDettagliScheda Then
                ' Card details keep the current tab, view mode, row type filter and view type on
                ' the next request.
                Url &= "&tab=" & ValoreUrl("tab")
                Url &= "&modalitavisualizza=" & ValoreUrl("modalitavisualizza")
                Url &= "&findtiporiga='+encodeURIComponent('" & Utility.ValidateString(Request("findtiporiga"), MatchType.Strong) & "')+'"
                Url &= "&tipovisual='+encodeURIComponent('" & Utility.ValidateString(Request("tipovisual"), MatchType.Strong) & "')+'"
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' The four-argument form never adds live tab search fields, because it always passes False for
    ''' them.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal IFContainer As Boolean, ByVal IFDettagliRicerca As Boolean, ByVal IFDettagliScheda As Boolean)
        GeneraUrl(Url, IFContainer, IFDettagliRicerca, False, IFDettagliScheda)
    End Sub

    Private Function ValoreUrl(ByVal Nome As String) As String
        ' Nothing becomes an empty string, and the value is then URI-escaped, so "a b&c" becomes
        ' "a%20b%26c" and the & stays part of the value instead of starting a new parameter.
        Return Uri.EscapeDataString(If(Request(Nome), ""))
    End Function

    Private Function ValoreScript(ByVal Nome As String) As String
        ' Nothing becomes an empty string, and the value is then encoded for a JavaScript string,
        ' so a quote in O'Neil becomes \' and does not end the single-quoted literal it is placed
        ' in.
        Return HttpUtility.JavaScriptStringEncode(If(Request(Nome), ""))
    End Function


End Class
