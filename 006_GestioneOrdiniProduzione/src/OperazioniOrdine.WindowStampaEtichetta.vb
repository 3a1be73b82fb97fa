' Builds the production label printing window for the OperazioniOrdine user control. The main
' routine opens an ODBC connection and reads from the request which records to label: one
' production deposit, a weekly programme, or a comma-separated list of production order keys. It
' collects the matching print configurations to learn the label formats, the printers and whether
' pallet IDs apply, then assembles a postback query string. The header builder renders the order
' or programme details and the filter dropdowns, and appends its filter fragments to that string
' by reference. The body builders therefore receive the string with those fragments, and the
' connection is closed whatever happens.
Imports System.Web.HttpServerUtility

Imports System.Xml.XPath

Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Data.Odbc

Imports TelnoVan.TelnoVan
Imports ControlliGrafici
Imports WebWindow
Imports PopUpRicerca
Imports PWKernel
Imports PWKernel.FunzioniStampe
Imports System.Web.UI

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Shares its name with the PWKernel.FunzioniStampe type, so `Me.FunzioniStampe.` calls go to
    ''' this instance while unqualified `FunzioniStampe.Tipologia` and
    ''' `FunzioniStampe.ConfigurazioneStampa` resolve to nested types; nothing in this file assigns
    ''' it, so it must already be set when the window is generated.
    ''' </summary>
    Private FunzioniStampe As PWKernel.FunzioniStampe

    '######################################################
    '### Creazione Finestra per Stampa Etichetta
    '### Output dell'etichetta configurato e configurabile
    '######################################################
    Private Sub GeneraWindowStampaEtichetta()
        ' One connection serves every lookup in this routine and is handed to all the helper
        ' builders, so it must stay open until the body has been generated; the Finally block
        ' closes it even when a lookup throws.
        Dim DBData As New OdbcConnection
        ' Any exception, including the lookup failures thrown below, jumps to the Catch, is logged
        ' and swallowed; because the first Controls.Add comes only after all lookups, a failed
        ' lookup leaves nothing rendered.
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            ''############# Creo Window principale ###############
            Dim ObjMyWindow As New WebWindow.WebWindow(Me.Login, "windowlistastamp", True, Request.Item("container2"))
            ' The title falls back to the literal resource key when the language dictionary lacks
            ' a translation, the same pattern used for every label in this file.
            With ObjMyWindow
                .Width = 900
                .Height = 500
                If Me.Language.ContainsKey("etichette") Then
                    .Title = Me.Language.Item("etichette")
                Else
                    .Title = "etichette"
                End If
            End With

            ' These three start as empty instances so later code can read their Chiave and other
            ' properties even on paths that never load them, for example the keyordini path, which
            ' leaves ObjVers and ObjProgramma untouched.
            Dim ObjVers As New PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione
            Dim ObjOrdPrz As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim ObjProgramma As New PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione

            ' Lookups happen only in versamenti mode. With vaia=CaricoSettimanale the weekly
            ' programme is loaded by chiaveprogramma; otherwise a deposit key takes precedence
            ' over a direct order key, and the order is reached through the deposit's
            ' ChiaveOrdine.
            If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                If If(Request.Item("vaia"), "").Trim <> "" AndAlso If(Request.Item("vaia"), "").Trim = "CaricoSettimanale" Then
                    If If(Request.Item("chiaveprogramma"), "").Trim <> "" Then
                        ObjProgramma = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBData, If(Request.Item("chiaveprogramma"), "").Trim)
                        ' A Chiave of zero or less means the record was not found; the thrown
                        ' message carries the requested key so the logged error identifies it.
                        If ObjProgramma.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaProgrammaProduzione_" & Request.Item("chiaveprogramma"))
                        End If
                    End If
                Else
                    If If(Request.Item("kversamento"), "").Trim <> "" Then
                        ObjVers = Me.FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBData, If(Request.Item("kversamento"), "").Trim)
                        If ObjVers.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaVersamentoProduzione_" & If(Request.Item("kversamento"), "").Trim)
                        Else
                            ObjOrdPrz = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ObjVers.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                            If ObjOrdPrz.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ObjVers.ChiaveOrdine)
                            End If
                        End If
                    ElseIf If(Request.Item("chiaveordine"), "").Trim <> "" Then
                        ObjOrdPrz = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, If(Request.Item("chiaveordine"), "").Trim, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        If ObjOrdPrz.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request.Item("chiaveordine"))
                        End If
                    End If
                End If

            End If

            ' Accumulators filled by the configuration scan below: distinct formats, configured
            ' printer names mapped to their original printer, the pallet ID flag, and in order
            ' mode the loaded order rows keyed by Chiave together with their element registry
            ' data.
            Dim RigaInEvasione As New PWKernel.FunzioniElementi.AnagraficaElementi
            Dim ArrayFormatiDispProdotto As New ArrayList
            Dim HashStampanteOriginali As New Hashtable
            Dim ArrayConfigurazioni As ArrayList = Nothing
            Dim ProduzioneApplicaPalletID As Boolean = False
            Dim ArrayRigheOrdineProduzione As New ArrayList
            Dim ArrayElementoOrdine As New Hashtable
            ' ConfigN is later reused as the For Each control variable, so the instance created
            ' here is overwritten by each configuration in turn.
            Dim ConfigN As New FunzioniStampe.ConfigurazioneStampa

            ' Versamenti mode scans one order's configurations of type EtichettatraceProduzione,
            ' while order mode scans each listed order with type EtichettatricePrimaria; both feed
            ' the same format list, printer table and pallet flag.
            If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                '##########################################################
                ' ###  Devo considerare 
                ' #--->  Formati per ogni nazione-> Lingua
                ' #--->  elenco stampanti possibili
                ' #--->  configurazione scheda prodotto
                '##########################################################
                If ObjOrdPrz.Chiave > 0 Then
                    ' Registry data (nation and code) is read only when an order was actually
                    ' loaded; in the CaricoSettimanale path it stays the empty instance, yet
                    ' configurations are still requested with whatever product code ObjOrdPrz
                    ' holds.
                    RigaInEvasione = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(DBData, Nothing, ObjOrdPrz, FunzioniElementi.ModalitaRecuperoindirizzi.TipoOrdine, False, False, False, False, False, False)
                End If
                ArrayConfigurazioni = Me.FunzioniStampe.RecuperaConfigurazioni(DBData, FunzioniStampe.Tipologia.EtichettatraceProduzione, "", ObjOrdPrz.CodiceProdotto,
                                                                               RigaInEvasione.Nazione, If(RigaInEvasione.Codice, "").Trim, Login.Utente, "", "")
                ' A Nothing or empty result leaves the format list and printer table empty, so the
                ' dropdowns will offer only their blank entry.
                If Not ArrayConfigurazioni Is Nothing Then
                    If ArrayConfigurazioni.Count > 0 Then
                        For Each ConfigN In ArrayConfigurazioni
                            ' The flag becomes True as soon as any one configuration uses a pallet
                            ' ID and is never reset, so one such configuration is enough to turn
                            ' it on for the whole window.
                            If ConfigN.UtilizzaPalletID Then
                                ProduzioneApplicaPalletID = True
                            End If
                            ' Formats are kept in first-seen order without duplicates; for example
                            ' configurations with formats "A", "B", "A" give the list A, B.
                            If Not ArrayFormatiDispProdotto.Contains(If(ConfigN.Formato, "").Trim) Then ArrayFormatiDispProdotto.Add(If(ConfigN.Formato, "").Trim)
                            ' Each configured printer is resolved once. If RecuperaStampanteOri
                            ' returns blank, the printer maps to itself; otherwise it maps to the
                            ' returned original name, which becomes the option value in the
                            ' printer dropdown.
                            If Not HashStampanteOriginali.ContainsKey(If(ConfigN.Stampante, "").Trim) Then
                                Dim StampanteOriginale As String = Me.FunzioniStampe.RecuperaStampanteOri(DBData, Me.Login.Utente, If(ConfigN.Stampante, "").Trim)
                                If If(StampanteOriginale, "").Trim = "" Then
                                    HashStampanteOriginali.Add(If(ConfigN.Stampante, "").Trim, If(ConfigN.Stampante, "").Trim)
                                Else
                                    HashStampanteOriginali.Add(If(ConfigN.Stampante, "").Trim, If(StampanteOriginale, "").Trim)
                                End If
                            End If
                        Next
                    End If
                End If
            Else
                ' Order mode: keyordini is a comma-separated list of order keys. Blank entries and
                ' the literal text "null" are skipped, so "12,,null,15" loads orders 12 and 15.
                If If(Request.Item("keyordini"), "").Trim <> "" Then
                    ' ###### Recupero chiave ordini
                    Dim KeyOrdini As String = If(Request.Item("keyordini"), "").Trim
                    For Each KeyOrd As String In KeyOrdini.Split(","c)
                        If If(KeyOrd, "").Trim <> "" AndAlso If(KeyOrd, "").Trim <> "null" Then
                            ' ObjOrdPrz is overwritten on every pass, so after the loop it holds
                            ' the last attempted order; the header builder uses it only in
                            ' versamenti mode, so this does not affect the header in order mode.
                            ObjOrdPrz = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, KeyOrd, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                            ' Orders that are not found are skipped silently here, unlike
                            ' versamenti mode, which throws.
                            If ObjOrdPrz.Chiave > 0 Then
                                RigaInEvasione = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(DBData, Nothing, ObjOrdPrz, FunzioniElementi.ModalitaRecuperoindirizzi.TipoOrdine, False, False, False, False, False, False)
                                '################ Riga di ordine
                                ArrayConfigurazioni = Me.FunzioniStampe.RecuperaConfigurazioni(DBData, FunzioniStampe.Tipologia.EtichettatricePrimaria, "", ObjOrdPrz.CodiceProdotto,
                                                                                                       RigaInEvasione.Nazione, If(RigaInEvasione.Codice, "").Trim, Login.Utente, "", "")
                                If Not ArrayConfigurazioni Is Nothing Then
                                    If ArrayConfigurazioni.Count > 0 Then
                                        For Each ConfigN In ArrayConfigurazioni
                                            If ConfigN.UtilizzaPalletID Then
                                                ProduzioneApplicaPalletID = True
                                            End If
                                            If Not ArrayFormatiDispProdotto.Contains(If(ConfigN.Formato, "").Trim) Then ArrayFormatiDispProdotto.Add(If(ConfigN.Formato, "").Trim)
                                            If Not HashStampanteOriginali.ContainsKey(If(ConfigN.Stampante, "").Trim) Then
                                                Dim StampanteOriginale As String = Me.FunzioniStampe.RecuperaStampanteOri(DBData, Me.Login.Utente, If(ConfigN.Stampante, "").Trim)
                                                If If(StampanteOriginale, "").Trim = "" Then
                                                    HashStampanteOriginali.Add(If(ConfigN.Stampante, "").Trim, If(ConfigN.Stampante, "").Trim)
                                                Else
                                                    HashStampanteOriginali.Add(If(ConfigN.Stampante, "").Trim, If(StampanteOriginale, "").Trim)
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                                ' Hashtable.Add throws on a duplicate key. A key repeated in
                                ' keyordini is therefore added only once.
                                If Not ArrayElementoOrdine.ContainsKey(ObjOrdPrz.Chiave) Then
                                    ArrayElementoOrdine.Add(ObjOrdPrz.Chiave, RigaInEvasione)
                                    ArrayRigheOrdineProduzione.Add(ObjOrdPrz)
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' The postback query identifies the page and action and preserves the caller's search
            ' criteria, so the window can be rebuilt with the same context when a filter changes.
            Dim StringaPostBack As String = ""
            StringaPostBack = "app=" & Request.Item("app")
            StringaPostBack += "&page=" & Request.Item("page")
            StringaPostBack += "&azione=" & Request.Item("azione")

            ' ##### Se arrivo da ricerca versamenti devo mantenere le chiavi degli stessi
            If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                If If(Request.Item("vaia"), "").Trim <> "" AndAlso If(Request.Item("vaia"), "").Trim = "CaricoSettimanale" Then
                    StringaPostBack += "&cercaimpianto=" & Request.Item("cercaimpianto")
                    StringaPostBack += "&cercasettimana=" & Request.Item("cercasettimana")
                    StringaPostBack += "&cercagiorno=" & Request.Item("cercagiorno")
                    StringaPostBack += "&chiaveprogramma=" & Request.Item("chiaveprogramma")
                Else
                    StringaPostBack += "&chiaveordine=" & Request.Item("chiaveordine")
                End If
                StringaPostBack += "&vaia=" & Request.Item("vaia")
            Else
                StringaPostBack += "&keyordini=" & Request.Item("keyordini")
            End If

            StringaPostBack += "&windowprov=" & Request.Item("windowprov")
            StringaPostBack += "&cercalineaprod=" & If(Request.Item("cercalineaprod"), "").Trim
            StringaPostBack += "&cercasettimana=" & If(Request.Item("cercasettimana"), "").Trim
            StringaPostBack += "&cercagiorno=" & If(Request.Item("cercagiorno"), "").Trim
            ' Only the order number and product search texts pass through JavaScriptStringEncode;
            ' the other values are appended trimmed or as received.
            StringaPostBack += "&findnumeroordine=" & System.Web.HttpUtility.JavaScriptStringEncode(If(Request.Item("findnumeroordine"), "").Trim)
            StringaPostBack += "&findprodotto=" & System.Web.HttpUtility.JavaScriptStringEncode(If(Request.Item("findprodotto"), "").Trim)
            StringaPostBack += "&findlotto=" & If(Request.Item("findlotto"), "").Trim
            StringaPostBack += "&kversamento=" & If(Request.Item("kversamento"), "").Trim
            ' Called with the assembled query before the header builder appends its own filter
            ' fragments to the same string.
            Me.GeneraUrl(StringaPostBack, True, True, False)

            ' StringaPostBack is passed ByRef; the header adds the stampatoetich, findformato and
            ' findstampante script fragments to it, and the body builders called below receive the
            ' extended string.
            Me.GeneraWindowStampaEtichetta_Intestazione(DBData, ObjOrdPrz, ObjProgramma, StringaPostBack, ArrayFormatiDispProdotto, HashStampanteOriginali)

            ' The scrolling table is tied to the window through ObjMyWindow.ID and is added to
            ' this control's tree before the window itself.
            Dim ObjScrollTable As New ControlliGrafici.ScrollTable(Me.Login, Me.ClientID, ObjMyWindow.ID, 360, True, 650, True, True)
            Me.Controls.Add(ObjScrollTable)

            ' The same pallet ID flag goes to the header row and, in versamenti mode, to the body,
            ' so the column layout and the rows are built from one decision.
            ObjScrollTable.Header = Me.GeneraWindowStampaEtichetta_HeaderRow(ProduzioneApplicaPalletID)

            ' Deposit mode builds rows from the single order, programme and deposit; order mode
            ' builds them from the deduplicated list of loaded orders and their registry data
            ' keyed by Chiave.
            If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                ObjScrollTable.Body = Me.GeneraWindowStampaEtichetta_DatiVers(DBData, ObjOrdPrz, ObjProgramma, ObjVers, StringaPostBack, ProduzioneApplicaPalletID, RigaInEvasione)
            Else
                ObjScrollTable.Body = Me.GeneraWindowStampaEtichetta_Dati(DBData, StringaPostBack, ArrayRigheOrdineProduzione, ArrayElementoOrdine)
            End If

            ' ##### Permette di catturare eventuale chiusura window
            ObjMyWindow.OnCloseWindow = "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');  "

            ' The window is added after its scroll table, and its close handler clears the action
            ' and function key lists registered for windowlistastamp.
            Me.Controls.Add(ObjMyWindow)

            Dim ActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client id made of this control's ClientID followed by
            ' _ButtonCerca.
            ActionList.EnterKey = Me.ClientID & "_ButtonCerca"

            Dim KeyMngr As New ControlliGrafici.KeyboardManager(Login, ActionList, "etichette")
            Me.Controls.Add(KeyMngr)

            ' Two empty divs with the fixed ids Container4 and Container5 are added after the
            ' window.
            Dim ObjCntCaricoSettimanale As New HtmlGenericControl("DIV")
            ObjCntCaricoSettimanale.ID = "Container4"
            Me.Controls.Add(ObjCntCaricoSettimanale)

            Dim ObjCntElementiSelezionati As New HtmlGenericControl("DIV")
            ObjCntElementiSelezionati.ID = "Container5"
            Me.Controls.Add(ObjCntElementiSelezionati)

        Catch ex As Exception
            ' The exception is only logged with the current user; nothing is rethrown, so the page
            ' continues with whatever controls were already added.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        Finally
            DBData.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Renders the header row: an icon cell, a 40% cell describing the programme or order, and a
    ''' cell holding a nested table of filter dropdowns. Url is ByRef, so the fragments appended
    ''' here also change the caller's postback string.
    ''' </summary>
    Private Sub GeneraWindowStampaEtichetta_Intestazione(ByRef DBData As OdbcConnection, ByVal ObjOrdPrz As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal ObjProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione, ByRef Url As String, ByVal ArrayFormati As ArrayList, ByVal HashStampanti As Hashtable)
        Try
            '############## Creo Label
            Dim Objlbl As Label = Nothing
            Dim Dropd As DropDownList = Nothing
            Dim Litm As ListItem = Nothing
            Dim Stringa As String = ""
            ' The query goes as it is into the single-quoted literals of the onchange attributes,
            ' where its GeneraUrl fragments and those appended later run; the container is escaped.
            Dim UrlScript As String = Url
            ' The container id is escaped because it lands inside a single-quoted argument of the
            ' AjaxExecute calls built below.
            Dim Container2Script As String = System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2"))
            Dim ObjTable As New Table
            ObjTable.CssClass = "WhiteTable"
            ObjTable.Width = Unit.Percentage(100)
            ObjTable.CellPadding = 5
            ObjTable.CellSpacing = 0
            Dim ObjRow As New TableRow
            Dim ObjCell As New TableCell
            ObjCell.Width = Unit.Percentage(10)

            Dim ObjIconDiv As New HtmlControls.HtmlGenericControl("DIV")
            ObjIconDiv.Attributes.Add("Class", "IconDiv Barcode")
            ObjCell.Controls.Add(ObjIconDiv)

            ObjRow.Cells.Add(ObjCell)

            ObjCell = New TableCell
            ObjCell.CssClass = "BlueCell"
            ObjCell.Width = Unit.Percentage(40)

            ' The description cell is filled only in versamenti mode: the production line with its
            ' description and the product for the weekly programme, or the order number, date and
            ' product otherwise. In order mode Stringa stays empty.
            If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                If If(Request.Item("vaia"), "").Trim <> "" AndAlso If(Request.Item("vaia"), "").Trim = "CaricoSettimanale" Then
                    If Language.ContainsKey("lineaproduzione") Then
                        Stringa = Me.Language.Item("lineaproduzione")
                    Else
                        Stringa = "lineaproduzione"
                    End If
                    ' The line description comes from GetCodeValue, which looks up the
                    ' an_prz_linee table by CODICE and returns DESCRIZIONE.
                    Stringa &= " " & ObjProgramma.LineaProduzione & " - " & Me.Utility.GetCodeValue(DBData, "an_prz_linee", ObjProgramma.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & " " & Environment.NewLine
                    If Language.ContainsKey("prodotto") Then
                        Stringa &= Language.Item("prodotto") & " "
                    Else
                        Stringa &= "prodotto "
                    End If
                    Stringa &= ObjProgramma.CodiceProdotto
                Else
                    If Language.ContainsKey("nordine") Then
                        Stringa = Me.Language.Item("nordine")
                    Else
                        Stringa = "nordine"
                    End If
                    Stringa &= " " & ObjOrdPrz.NumeroOrdine & " "
                    If Language.ContainsKey("del") Then
                        Stringa &= Me.Language.Item("del") & " "
                    Else
                        Stringa &= "del "
                    End If
                    ' DataOrdine is stored as an eight-digit year-month-day string and is
                    ' reformatted to day/month/year; when IsDate rejects it, no date follows the
                    ' "del" word.
                    If Me.Utility.IsDate(ObjOrdPrz.DataOrdine) Then
                        Stringa &= Date.ParseExact(ObjOrdPrz.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    ' Cell Text is rendered as HTML, so this br tag breaks the order line from the
                    ' product line.
                    Stringa &= " <br> "
                    If Language.ContainsKey("prodotto") Then
                        Stringa &= Language.Item("prodotto") & " "
                    Else
                        Stringa &= "prodotto "
                    End If
                    Stringa &= ObjOrdPrz.CodiceProdotto & " - " & ObjOrdPrz.DescProd
                End If
            Else
                ObjCell.Text = " "
            End If
            ObjCell.Text = Stringa
            ObjRow.Cells.Add(ObjCell)
            ObjCell = New TableCell
            Dim ObjTabella As New Table
            ObjTabella.CssClass = "WhiteTable"
            ObjTabella.Width = Unit.Percentage(100)
            Dim ObjR As New TableRow
            Dim ObjC As TableCell = Nothing
            ' The printed-state dropdown appears only when the window was opened from
            ' stampaetichette in versamenti mode; otherwise an empty cell keeps the nested table
            ' at three rows.
            If If(Request.Item("windowprov"), "").Trim = "stampaetichette" Then
                If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                    ObjC = New TableCell
                    ObjC.Width = Unit.Percentage(40)
                    Objlbl = New Label
                    Objlbl.CssClass = "BlueCell"
                    If Language.ContainsKey("tiporicercaetich") Then
                        Objlbl.Text = Language.Item("tiporicercaetich")
                    Else
                        Objlbl.Text = "tiporicercaetich"
                    End If
                    ObjC.Controls.Add(Objlbl)
                    Dropd = New DropDownList
                    Dropd.ID = "DropTipoRicerca"
                    Dropd.CssClass = "InputWhite"
                    Dropd.Width = Unit.Percentage(50)
                    Litm = New ListItem
                    ' Option values are -1 for all, 0 for not printed and 1 for printed; the
                    ' numbers convert implicitly to strings.
                    Litm.Value = -1
                    If Language.ContainsKey("all") Then
                        Litm.Text = Language.Item("all")
                    Else
                        Litm.Text = "all"
                    End If
                    Dropd.Items.Add(Litm)
                    Litm = New ListItem
                    Litm.Value = 0
                    If Language.ContainsKey("notprint") Then
                        Litm.Text = Language.Item("notprint")
                    Else
                        Litm.Text = "notprint"
                    End If
                    Dropd.Items.Add(Litm)
                    Litm = New ListItem
                    Litm.Value = 1
                    If Language.ContainsKey("print") Then
                        Litm.Text = Language.Item("print")
                    Else
                        Litm.Text = "print"
                    End If
                    Dropd.Items.Add(Litm)
                    ' Without a stampatoetich request value, the not printed option is
                    ' preselected. A value that matches no option makes the SelectedValue setter
                    ' throw, and the Catch below then logs it before the header table is added.
                    If If(Request.Item("stampatoetich"), "").Trim <> "" Then
                        Dropd.SelectedValue = If(Request.Item("stampatoetich"), "").Trim
                    Else
                        Dropd.SelectedValue = 0
                    End If
                    ' Each dropdown appends a fragment that closes the JavaScript literal,
                    ' concatenates the live dropdown value and reopens it; Url and UrlScript
                    ' receive identical appends, so Url ends up carrying all the filter fragments
                    ' back to the caller.
                    Url &= "&stampatoetich='+ encodeURIComponent($('" & Me.ClientID & "_DropTipoRicerca').value) +'"
                    UrlScript &= "&stampatoetich='+ encodeURIComponent($('" & Me.ClientID & "_DropTipoRicerca').value) +'"
                    ' Each onchange captures UrlScript as it is at that moment, so fragments
                    ' accumulate: this one sends stampatoetich, the format dropdown sends
                    ' stampatoetich and findformato, and the printer dropdown sends all three.
                    ' Before reloading the window, it also deactivates the window's key lists.
                    Dropd.Attributes.Add("onchange", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & UrlScript & "','" & Container2Script & "','POST','windowlistastamp');")
                    ObjC.Controls.Add(Dropd)
                    ObjR.Cells.Add(ObjC)
                Else
                    ObjC = New TableCell
                    ObjC.Text = ""
                    ObjR.Cells.Add(ObjC)
                End If
            Else
                ObjC = New TableCell
                ObjC.Text = ""
                ObjR.Cells.Add(ObjC)
            End If

            ObjTabella.Rows.Add(ObjR)
            ObjR = New TableRow
            ObjC = New TableCell
            ObjC.Width = Unit.Percentage(40)
            Objlbl = New Label
            Objlbl.CssClass = "BlueCell"
            If Language.ContainsKey("formato") Then
                Objlbl.Text = Language.Item("formato")
            Else
                Objlbl.Text = "formato"
            End If
            ObjC.Controls.Add(Objlbl)
            Dropd = New DropDownList
            Dropd.ID = "DropFormato"
            Dropd.CssClass = "InputWhite"
            ' The blank first option lets the user pick no format; the options that follow come
            ' from the deduplicated format list in first-seen order.
            Dropd.Width = Unit.Percentage(67)
            Litm = New ListItem
            Litm.Value = ""
            Litm.Text = ""
            Dropd.Items.Add(Litm)
            For Each Formato As String In ArrayFormati
                Litm = New ListItem
                Litm.Value = Formato
                Litm.Text = Formato
                Dropd.Items.Add(Litm)
            Next
            ' A findformato from the request reselects the previous choice after a reload; it must
            ' match one of the listed formats or the empty value.
            If If(Request.Item("findformato"), "").Trim <> "" Then
                Dropd.SelectedValue = If(Request.Item("findformato"), "").Trim
            End If
            Url &= "&findformato='+ encodeURIComponent($('" & Me.ClientID & "_DropFormato').value) +'"
            UrlScript &= "&findformato='+ encodeURIComponent($('" & Me.ClientID & "_DropFormato').value) +'"
            Dropd.Attributes.Add("onchange", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & UrlScript & "','" & Container2Script & "','POST','windowlistastamp');")
            ObjC.Controls.Add(Dropd)
            ObjR.Cells.Add(ObjC)

            ObjTabella.Rows.Add(ObjR)
            ObjR = New TableRow
            ObjC = New TableCell
            ObjC.Width = Unit.Percentage(40)
            Objlbl = New Label
            Objlbl.CssClass = "BlueCell"
            If Language.ContainsKey("stampante") Then
                Objlbl.Text = Language.Item("stampante")
            Else
                Objlbl.Text = "stampante"
            End If
            ObjC.Controls.Add(Objlbl)
            Dropd = New DropDownList
            Dropd.ID = "DropStampante"
            Dropd.CssClass = "InputWhite"
            Dropd.Width = Unit.Percentage(63)
            Litm = New ListItem
            Litm.Value = ""
            Litm.Text = ""
            Dropd.Items.Add(Litm)
            ' Each option shows the configured printer name and submits its original printer name.
            ' Hashtable enumeration order is unspecified, so the printer options may appear in any
            ' order.
            For Each entry As DictionaryEntry In HashStampanti
                Litm = New ListItem
                Litm.Value = entry.Value
                Litm.Text = entry.Key
                Dropd.Items.Add(Litm)
            Next
            ' findstampante is matched against option values, which are the original printer
            ' names, not the displayed configured names.
            If If(Request.Item("findstampante"), "").Trim <> "" Then
                Dropd.SelectedValue = If(Request.Item("findstampante"), "").Trim
            End If
            Url &= "&findstampante='+ encodeURIComponent($('" & Me.ClientID & "_DropStampante').value) +'"
            UrlScript &= "&findstampante='+ encodeURIComponent($('" & Me.ClientID & "_DropStampante').value) +'"
            Dropd.Attributes.Add("onchange", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & UrlScript & "','" & Container2Script & "','POST','windowlistastamp');")
            ObjC.Controls.Add(Dropd)
            ObjR.Cells.Add(ObjC)
            ObjTabella.Rows.Add(ObjR)
            ' The nested filter table becomes the third cell, and only then is the whole header
            ' table added to this control, so any failure above leaves no header at all.
            ObjCell.Controls.Add(ObjTabella)
            ObjRow.Cells.Add(ObjCell)
            ObjTable.Rows.Add(ObjRow)
            Me.Controls.Add(ObjTable)

        Catch ex As Exception
            ' The exception is logged and swallowed, so the caller goes on to build the scroll
            ' table even when the header failed.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub


End Class
