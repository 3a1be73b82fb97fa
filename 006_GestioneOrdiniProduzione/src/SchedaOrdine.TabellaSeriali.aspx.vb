' Builds the serial-number section of a production order card: a toolbar, a fixed header and one
' pair of rows per serial code, all inside a scrolling table. StampaTabellaSeriali opens the ODBC
' connection and calls the toolbar, header and body builders in that order, and the body queries
' the order's serial codes. Each serial gets a visible row with an arrow button and a child row
' that stays hidden unless every serial is expanded. Clicking an arrow fires Ajax requests that
' TrasformaArrowDown and TrasformaArrowRight answer with a replacement arrow and a show or hide
' script. The comma-separated list of open serials lives in a hidden field, which AggiungiChiave
' and TogliChiave rewrite by emitting scripts, with ChiaviAperte accumulating it within one
' request.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel
Imports PWKernel.FunzioniOrdiniProduzione

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl


#Region "TabellaSeriali"


    Private Sub StampaTabellaSeriali()
        ' Declared outside the Try so the Finally block can still check its state after a failure.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'ToolBar
            Call StampaTabellaSeriali_ToolBar(DBData)

            'Costruzione del controllo: tabella dati + intestazione
            Dim TabellaSchedaOrdineSeriali As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrolltabledistinta", 90, False, 0, True, True)
            ' The table is attached first and its Header and Body are filled in afterwards.
            Me.Controls.Add(TabellaSchedaOrdineSeriali)

            'Header
            TabellaSchedaOrdineSeriali.Header = CType(StampaTabellaSeriali_Header(), Table)

            'Chiavi aperte
            Dim HiddenContainer As New HtmlControls.HtmlInputHidden
            ' Scripts in this class address the field as "<ClientID>_HiddenContainerAperti", so
            ' this ID must match them.
            HiddenContainer.ID = "HiddenContainerAperti"
            Me.Controls.Add(HiddenContainer)
            ' The rebuilt field starts empty, so a non-blank incoming list is copied back into it
            ' by script and survives the refresh.
            If Trim(Request.Item("hiddencontaineraperti")) <> "" Then
                Dim AggiornaChiavi As New HtmlGenericControl("script")
                AggiornaChiavi.InnerHtml = "$('" & Me.ClientID & "_HiddenContainerAperti" & "').value='" & CodificaJs(Request.Item("hiddencontaineraperti")) & "';"
                Me.Controls.Add(AggiornaChiavi)
            End If

            'Body
            TabellaSchedaOrdineSeriali.Body = StampaTabellaSeriali_Dati(DBData)

            'Chiude la connessione
            DBData.Close()
        Catch ex As Exception
            ' Errors are logged and swallowed, so the control may be left half built.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The connection parameter is not read here.
    ''' </summary>
    Private Sub StampaTabellaSeriali_ToolBar(ByRef DBData As Odbc.OdbcConnection)
        Try

            '********************
            'Costruzione del toolbar
            '********************

            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolschedaordine_seriali", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim TestoTool As String = ""
            Dim Url As String = ""
            'Espandi tutti
            Url = "app=" & CodificaJs(Request.Item("app"))
            Url &= "&page=" & CodificaJs(Request.Item("page"))
            Url &= "&azione=espanditutto"
            Call GeneraUrl(Url, True, True, True, True)
            ' The label comes from the Language dictionary and falls back to the bare key when no
            ' translation exists.
            If Language.ContainsKey("espanditutto") Then
                TestoTool = Language.Item("espanditutto")
            Else
                TestoTool = "espanditutto"
            End If
            ' The reply replaces the contents of "<ClientID>_ContainerTableDati", so the whole
            ' table is redrawn with every serial expanded.
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonHierarchy", TestoTool, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            'Chiudi tutti
            Url = "app=" & CodificaJs(Request.Item("app"))
            Url &= "&page=" & CodificaJs(Request.Item("page"))
            ' Any azione other than espanditutto makes the body draw every serial collapsed, so
            ' this reload works as "close all".
            Url &= "&azione=caricatabellaseriali"
            Call GeneraUrl(Url, True, True, True, True)
            If Language.ContainsKey("chiuditutto") Then
                TestoTool = Language.Item("chiuditutto")
            Else
                TestoTool = "chiuditutto"
            End If
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonHierarchyDown", TestoTool, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            '*******************
            'Controlli del toolbar
            '*******************            

            Me.Controls.Add(ToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' No return type is declared, so this returns Object and the caller casts it.
    ''' </summary>
    Private Function StampaTabellaSeriali_Header()
        Try
            Dim HeaderTable As New System.Web.UI.WebControls.Table

            'Proprietà base della griglia
            HeaderTable.CssClass = "CoolGridSmall"
            HeaderTable.Width = Unit.Percentage(100)
            HeaderTable.CellPadding = 0
            HeaderTable.CellSpacing = 0

            'Riga dell'header
            Dim rowgenerale As New TableRow()
            rowgenerale.CssClass = "HeaderRow"
            Dim cellagenerale As TableHeaderCell

            'Colonna vuota
            cellagenerale = New TableHeaderCell
            ' The explicit widths total 46 percent (2+20+10+10+2+2); the error column has no
            ' width.
            cellagenerale.Width = Unit.Percentage(2)
            cellagenerale.Text = ""
            rowgenerale.Cells.Add(cellagenerale)

            'Fase
            cellagenerale = New TableHeaderCell
            cellagenerale.Width = Unit.Percentage(20)
            cellagenerale.Text = If(Language.ContainsKey("fase"), Language.Item("fase"), "fase")

            rowgenerale.Cells.Add(cellagenerale)

            'Data inizio
            cellagenerale = New TableHeaderCell
            cellagenerale.Width = Unit.Percentage(10)
            cellagenerale.Text = If(Language.ContainsKey("iniziolavorazione"), Language.Item("iniziolavorazione"), "iniziolavorazione")

            rowgenerale.Cells.Add(cellagenerale)

            'Data fine 
            cellagenerale = New TableHeaderCell
            cellagenerale.Width = Unit.Percentage(10)
            cellagenerale.Text = If(Language.ContainsKey("finelavorazione"), Language.Item("finelavorazione"), "finelavorazione")

            rowgenerale.Cells.Add(cellagenerale)

            'Stato fase
            cellagenerale = New TableHeaderCell
            cellagenerale.Width = Unit.Percentage(2)
            cellagenerale.ToolTip = If(Language.ContainsKey("stato"), Language.Item("stato"), "stato")
            ' The state column shows a short "S." and puts the full label in the tooltip.
            cellagenerale.Text = "S."
            rowgenerale.Cells.Add(cellagenerale)

            ' The error column has a tooltip but no text.
            cellagenerale = New TableHeaderCell
            If Language.ContainsKey("errore") Then
                cellagenerale.ToolTip = Language.Item("errore")
            Else
                cellagenerale.ToolTip = "errore"
            End If
            rowgenerale.Cells.Add(cellagenerale)


            'Icone di modifica e cancellazione
            cellagenerale = New TableHeaderCell
            cellagenerale.Width = Unit.Percentage(2)
            cellagenerale.Text = ""
            rowgenerale.Cells.Add(cellagenerale)

            'Riempimeno della tabella
            HeaderTable.Rows.Add(rowgenerale)

            Return HeaderTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Private Function StampaTabellaSeriali_Dati(ByRef DBData As Odbc.OdbcConnection) As Table
        Try
            Dim Arrow As HtmlControls.HtmlInputButton = Nothing
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

            Dim FasedaStampare As FunzioniOrdiniProduzione.FasediProduzione = Nothing
            Dim RilevazionedaStampare As RilevazioneOre = Nothing
            Dim AnagraficaFase As FunzioniAnagrafiche.AnagraficaFasediProduzione = Nothing
            Dim ListaSerialiOrdine As List(Of FunzioniOrdiniProduzione.SerialeRilevazione) = Nothing
            ' These dictionaries are created once and handed to every StampaFigli call, so
            ' anything stored in them carries over from one serial to the next.
            Dim FaseObject As Dictionary(Of Integer, FunzioniOrdiniProduzione.FasediProduzione) = New Dictionary(Of Integer, FunzioniOrdiniProduzione.FasediProduzione)
            Dim RilevazioneObject As Dictionary(Of Integer, RilevazioneOre) = New Dictionary(Of Integer, RilevazioneOre)
            Dim AnagraficaFaseObject As Dictionary(Of String, FunzioniAnagrafiche.AnagraficaFasediProduzione) = New Dictionary(Of String, FunzioniAnagrafiche.AnagraficaFasediProduzione)

            '***************************************************
            '****************TABELLA DEI DATI*******************
            '***************************************************
            'Ciclo sui seriali, carico la prima riga, con l'icona della freccia, il codice seriale e le date
            '**********************************************
            'Carico le varie fasi attive, una riga per ogni fasedi produzione
            Dim TabellaDatiSchedaOrdineSeriali As New Table
            TabellaDatiSchedaOrdineSeriali.CssClass = "CoolGridSmall"
            TabellaDatiSchedaOrdineSeriali.Width = Unit.Percentage(100)
            TabellaDatiSchedaOrdineSeriali.CellPadding = 3
            TabellaDatiSchedaOrdineSeriali.CellSpacing = 0

            ' Selects each serial code of the order once, for the current company or rows with a
            ' blank or null company, and only where the state is blank or null.
            Dim StringaSQLSeriali As String = "SELECT DISTINCT CODICESERIALE FROM dt_ordprz_sn WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO='' OR STATO IS NULL)"

            StringaSQLSeriali &= " AND CHIAVEORDINE = ?"

            Dim OdbcCommand As New Odbc.OdbcCommand(StringaSQLSeriali, DBData)
            ' ODBC placeholders are positional, so parameters must be added in placeholder order;
            ' the names are not used for binding. A null company becomes an empty string.
            OdbcCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            OdbcCommand.Parameters.AddWithValue("@CHIAVEORDINE", Ordine.Chiave)
            Dim OdbcDataAdapter As New Odbc.OdbcDataAdapter(OdbcCommand)
            Dim DataTableSeriali As New DataTable
            OdbcDataAdapter.Fill(DataTableSeriali)

            ' Each serial adds two rows: a visible row with arrow and code, and a child row
            ' holding its phases.
            For Each SerialeRow As DataRow In DataTableSeriali.Rows
                Dim RigaSeriale As New TableRow
                RigaSeriale.CssClass = "OrangeRow"

                'Cell di contenimento dei pulsanti
                Dim ContainerPulsantiRiga As New HtmlGenericControl("DIV")
                ' The first Ajax call in the arrow's onclick replaces the contents of this
                ' container, swapping the arrow.
                ContainerPulsantiRiga.ID = "ContainerPulsantiRiga_" & SerialeRow.Item("CODICESERIALE")
                Dim OnClick As String = ""

                'Controllo se devo stamparelo espanso o meno
                Dim ClasseArrow As String = "IconDivSmall ArrowRight"
                Dim AzioneArrow As String = "trasformaarrowdown"
                If Trim(Request.Item("azione")) = "espanditutto" Then
                    ClasseArrow = "IconDivSmall ArrowDown"
                    AzioneArrow = "trasformaarrowright"
                End If
                'Freccetta per figli
                Arrow = New HtmlControls.HtmlInputButton
                Arrow.ID = "ArrowSeriale_" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica)
                Arrow.Attributes.Add("class", ClasseArrow)
                ' The onclick chains two Ajax calls. The first sends the arrow action and loads
                ' the reply into the button container. The second sends stampafigli and loads the
                ' reply into the child container. With ClientID "Sc1" and serial 42 they target
                ' "Sc1_ContainerPulsantiRiga_42" and "Sc1_ContainerSeriale_42".
                OnClick = OnClick & "AjaxExecute('app=" & CodificaJs(Request.Item("app"))
                OnClick = OnClick & "&page=" & CodificaJs(Request.Item("page"))
                Call GeneraUrl(OnClick, True, True, True, True)
                OnClick = OnClick & "&azione=" & AzioneArrow
                OnClick = OnClick & "&containerperbottoni=" & Me.ClientID & "_" & ContainerPulsantiRiga.ID
                OnClick = OnClick & "&codiceseriale=" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica)
                OnClick = OnClick & "&containerperfigli=" & Me.ClientID & "_ContainerSeriale_" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica)
                OnClick = OnClick & "','" & Me.ClientID & "_" & ContainerPulsantiRiga.ID & "','POST',null,false);"

                OnClick = OnClick & "AjaxExecute('app=" & CodificaJs(Request.Item("app"))
                OnClick = OnClick & "&page=" & CodificaJs(Request.Item("page"))
                Call GeneraUrl(OnClick, True, True, True, True)
                OnClick = OnClick & "&containerperbottoni=" & Me.ClientID & "_" & ContainerPulsantiRiga.ID
                OnClick = OnClick & "&azione=stampafigli"
                OnClick = OnClick & "&containerperfigli=" & Me.ClientID & "_ContainerSeriale_" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica)
                OnClick = OnClick & "&codiceseriale=" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica)
                OnClick = OnClick & "','" & Me.ClientID & "_ContainerSeriale_" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica) & "','POST',null,true);"

                Arrow.Attributes.Add("onclick", OnClick)
                ContainerPulsantiRiga.Controls.Add(Arrow)

                Dim CellaArrow As New TableCell
                CellaArrow.HorizontalAlign = HorizontalAlign.Center
                CellaArrow.Width = Unit.Percentage(2)
                CellaArrow.Controls.Add(ContainerPulsantiRiga)
                RigaSeriale.Cells.Add(CellaArrow)

                CellaArrow = New TableCell
                Dim Labelscritta As New Label
                ' The label is the translated prefix followed by the serial code in bold.
                Labelscritta.Text = (If(Language.ContainsKey("codiceseriale"), Language.Item("codiceseriale"), "codiceseriale") & ": <b>") & SerialeRow.Item("CODICESERIALE") & "</b>"
                CellaArrow.Controls.Add(Labelscritta)
                RigaSeriale.Cells.Add(CellaArrow)

                TabellaDatiSchedaOrdineSeriali.Rows.Add(RigaSeriale)
                'Riga dei figli
                RigaSeriale = New TableRow
                ' TrasformaArrowDown and TrasformaArrowRight show and hide
                ' "<ClientID>_RigaSeriali_<code>", so this ID pattern must stay in step with them.
                RigaSeriale.ID = "RigaSeriali_" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica)
                CellaArrow = New TableCell
                CellaArrow.ColumnSpan = 2
                CellaArrow.Width = Unit.Percentage(100)

                CellaArrow.CssClass = "CellaFigli"
                Dim Container As New HtmlGenericControl("DIV")
                Container.Attributes.Add("width", "100%")
                Container.ID = "ContainerSeriale_" & Utility.ValidateString(SerialeRow.Item("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.RicercaNumerica)

                ' When expanding everything, the serial is added to the open list and its children
                ' are printed now. Otherwise the row is hidden and filled later by the stampafigli
                ' call.
                If Trim(Request.Item("azione")) = "espanditutto" Then
                    Call AggiungiChiave(SerialeRow.Item("CODICESERIALE"))

                    StampaFigli(DBData, SerialeRow.Item("CODICESERIALE"), Container, FaseObject, RilevazioneObject, AnagraficaFaseObject)
                Else
                    RigaSeriale.Attributes.Add("style", "display:none")
                End If

                CellaArrow.Controls.Add(Container)

                RigaSeriale.Cells.Add(CellaArrow)
                TabellaDatiSchedaOrdineSeriali.Rows.Add(RigaSeriale)
            Next
            ' The connection is closed here, once every StampaFigli call has finished, and the
            ' Finally block closes it again on error.
            DBData.Close()
            Return TabellaDatiSchedaOrdineSeriali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The running open-serial list for this request. The first AggiungiChiave call seeds it from
    ''' the request's hidden value and later calls append to it, so under espanditutto every serial
    ''' accumulates.
    ''' </summary>
    Private ChiaviAperte As String = Nothing

    Private Sub AggiungiChiave(Optional ByVal CodiceSeriale As String = "")
        Try
            Dim StringaNuovaChiave As String
            ' The accumulated list takes precedence, then the request's hidden value, then an
            ' empty string.
            StringaNuovaChiave = If(ChiaviAperte, If(Request.Item("hiddencontaineraperti"), ""))

            ' Tidies stray commas. For example, "12,,15," becomes "12,15", and adding "20" then
            ' gives "12,15,20".
            StringaNuovaChiave = StringaNuovaChiave.Replace(",,", ",")
            If StringaNuovaChiave.StartsWith(",") Then StringaNuovaChiave = StringaNuovaChiave.TrimStart(","c)
            If StringaNuovaChiave.EndsWith(",") Then StringaNuovaChiave = StringaNuovaChiave.TrimEnd(","c)

            ' A comma is added only when the list already has entries, so the first code has no
            ' leading comma.
            If StringaNuovaChiave.Length > 0 Then StringaNuovaChiave = StringaNuovaChiave & ","

            ' With a blank argument the request's codiceseriale is appended instead. The code is
            ' appended without checking whether it is already present.
            If Trim(CodiceSeriale) <> "" Then StringaNuovaChiave = StringaNuovaChiave & CodiceSeriale Else StringaNuovaChiave = StringaNuovaChiave & Request.Item("codiceseriale")
            ChiaviAperte = StringaNuovaChiave

            Dim AggiornaChiavi As New HtmlGenericControl("script")
            ' Every call emits another script, and since they run in order the hidden field ends
            ' with the last list.
            AggiornaChiavi.InnerHtml = "$('" & Me.ClientID & "_HiddenContainerAperti" & "').value='" & CodificaJs(StringaNuovaChiave) & "';"
            Me.Controls.Add(AggiornaChiavi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the request's codiceseriale from the open list and tidies the commas. Example:
    ''' "12,15,20" minus "15" gives "12,20", and minus "1" leaves it whole. If codiceseriale is
    ''' absent, no code is removed and the tidied list is written back.
    ''' </summary>
    Private Sub TogliChiave()
        Try
            Dim StringaNuovaChiave As String
            ' Reads only the request's hidden value; the ChiaviAperte accumulator is ignored here.
            StringaNuovaChiave = If(Request.Item("hiddencontaineraperti"), "")

            ' Each entry is compared as a whole string, so removing "15" leaves "150" untouched.
            StringaNuovaChiave = String.Join(",", Array.FindAll(StringaNuovaChiave.Split(","c), Function(k) k <> Request.Item("codiceseriale")))

            StringaNuovaChiave = StringaNuovaChiave.Replace(",,", ",")
            If StringaNuovaChiave.StartsWith(",") Then StringaNuovaChiave = StringaNuovaChiave.TrimStart(","c)
            If StringaNuovaChiave.EndsWith(",") Then StringaNuovaChiave = StringaNuovaChiave.TrimEnd(","c)

            Dim AggiornaChiavi As New HtmlGenericControl("script")
            AggiornaChiavi.InnerHtml = "$('" & Me.ClientID & "_HiddenContainerAperti" & "').value='" & CodificaJs(StringaNuovaChiave) & "';"
            Me.Controls.Add(AggiornaChiavi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Answers the trasformaarrowdown action by showing the serial's child row and returning a down
    ''' arrow to put in the button container.
    ''' </summary>
    Private Sub TrasformaArrowDown()
        Try
            Dim AggiornaChiavi As New HtmlGenericControl("Script")
            ' The serial code is JavaScript-encoded before going into the element ID inside the
            ' quoted script.
            AggiornaChiavi.InnerHtml = "$('" & Me.ClientID & "_RigaSeriali_" & CodificaJs(Request.Item("codiceseriale")) & "').show();"
            Me.Controls.Add(AggiornaChiavi)

            Dim Arrow As New HtmlControls.HtmlInputButton
            Arrow.Attributes.Add("class", "IconDivSmall ArrowDown")
            Dim Onclick As String
            Dim url As String = ""
            url = "app=" & CodificaJs(Request.Item("app"))
            url = url & "&page=" & CodificaJs(Request.Item("page"))
            ' The new arrow's first call sends azione=chiudi and loads the reply into the child
            ' container.
            url = url & "&azione=chiudi"
            Call GeneraUrl(url, True, True, True, True)
            Onclick = "AjaxExecute('" & url & "','" & CodificaJs(Request.Item("containerperfigli")) & "','POST');"

            url = "app=" & CodificaJs(Request.Item("app"))
            url = url & "&page=" & CodificaJs(Request.Item("page"))
            url = url & "&azione=trasformaarrowright"
            ' The container IDs and code come back from the request, so the replacement arrow
            ' targets the same containers as the one it replaces.
            url = url & "&containerperbottoni=" & CodificaJs(Request.Item("containerperbottoni"))
            url = url & "&containerperfigli=" & CodificaJs(Request.Item("containerperfigli"))
            url = url & "&codiceseriale=" & CodificaJs(Request.Item("codiceseriale"))
            Call GeneraUrl(url, True, True, True, True)
            ' The second call asks for the right arrow back, closing the toggle cycle.
            Onclick = Onclick & "AjaxExecute('" & url & "','" & CodificaJs(Request.Item("containerperbottoni")) & "','POST');"

            Arrow.Attributes.Add("onclick", Onclick)
            Me.Controls.Add(Arrow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors TrasformaArrowDown: it hides the child row and returns a right arrow.
    ''' </summary>
    Private Sub TrasformaArrowRight()
        Try
            Dim AggiornaChiavi As New HtmlGenericControl("Script")
            AggiornaChiavi.InnerHtml = "$('" & Me.ClientID & "_RigaSeriali_" & CodificaJs(Request.Item("codiceseriale")) & "').hide();"
            Me.Controls.Add(AggiornaChiavi)

            Dim Arrow As New HtmlControls.HtmlInputButton
            Arrow.Attributes.Add("class", "IconDivSmall ArrowRight")
            Dim Onclick As String
            Dim url As String = ""
            url = "app=" & CodificaJs(Request.Item("app"))
            url = url & "&page=" & CodificaJs(Request.Item("page"))
            url = url & "&azione=trasformaarrowdown"
            url = url & "&containerperbottoni=" & CodificaJs(Request.Item("containerperbottoni"))
            url = url & "&containerperfigli=" & CodificaJs(Request.Item("containerperfigli"))
            url = url & "&codiceseriale=" & CodificaJs(Request.Item("codiceseriale"))
            Call GeneraUrl(url, True, True, True, True)
            ' The right arrow's first call restores the down arrow in the button container.
            Onclick = "AjaxExecute('" & url & "','" & CodificaJs(Request.Item("containerperbottoni")) & "','POST');"

            url = "app=" & CodificaJs(Request.Item("app"))
            url = url & "&page=" & CodificaJs(Request.Item("page"))
            url = url & "&azione=stampafigli"
            url = url & "&containerperbottoni=" & CodificaJs(Request.Item("containerperbottoni"))
            url = url & "&containerperfigli=" & CodificaJs(Request.Item("containerperfigli"))
            url = url & "&codiceseriale=" & CodificaJs(Request.Item("codiceseriale"))
            Call GeneraUrl(url, True, True, True, True)
            ' The second call reloads the children on every opening, so they are re-queried rather
            ' than reused.
            Onclick = Onclick & "AjaxExecute('" & url & "','" & CodificaJs(Request.Item("containerperfigli")) & "','POST');"

            Arrow.Attributes.Add("onclick", Onclick)
            Me.Controls.Add(Arrow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Escapes a value for a single-quoted JavaScript string. It is used both for script bodies and
    ''' for URL fragments embedded in AjaxExecute('...') calls.
    ''' </summary>
    Private Function CodificaJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore)
    End Function


#End Region

   
End Class
