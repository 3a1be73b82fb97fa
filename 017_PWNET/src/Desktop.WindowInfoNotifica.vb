' Renders the detail window for one notification: it reads a key and origin program from the
' request, loads the matching row from vl_notifiche over the given ODBC connection, and adds a
' label/value grid to the window, followed by a form for postponing the notification. Every label
' comes from the LanguagePWNET dictionary, falling back to the raw key when no translation exists.
' Both action buttons post back through AjaxExecute with a query that rebuilds combochiaveprog in
' the same Chiave-ProgrammaOrigine form parsed here and sets provenienza=windowinfo, the value
' that makes the postpone section render hidden. GeneraWindoWInfoNotifica_Tabella runs first and
' hands the loaded Notifica and the target cell to GeneraWindoWInfoNotifica_Tabella_Rimanda. Each
' method catches its own exceptions and only logs them through Utility.LogRecord.
Imports TelnoVan.TelnoVan
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Desktop
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Used only to call RiempiStrutturaNotifica, which receives the row enumerator already
    ''' positioned by MoveNext and returns the filled Notifica.
    ''' </summary>
    Dim FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    ''' <summary>
    ''' Builds the detail as a four-column grid (label 20%, value 30%, label 20%, value 30%) inside
    ''' a one-cell PadTable and adds it to Window, then adds a second PadTable with the postpone
    ''' form. Fill opens and closes DBData itself when it is closed, so the caller may pass it
    ''' closed or open.
    ''' </summary>
    Private Sub GeneraWindoWInfoNotifica_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBData As Odbc.OdbcConnection)
        Dim Table As System.Web.UI.WebControls.Table
        Dim TR As System.Web.UI.WebControls.TableRow
        Dim TC As System.Web.UI.WebControls.TableCell
        Dim TableExt As System.Web.UI.WebControls.Table
        Dim TR_ext As System.Web.UI.WebControls.TableRow
        Dim TC_ext As System.Web.UI.WebControls.TableCell
        Dim Bottone As System.Web.UI.HtmlControls.HtmlInputButton
        Dim DataAdapter As Odbc.OdbcDataAdapter
        Dim DataTableinfoNotifica As DataTable
        Dim SqlConn As String
        Dim Sql As String

        Try
            SqlConn = ""
            ' combochiaveprog joins key and origin program with a dash, so "15-ABC" queries CHIAVE
            ' 15 and PROGRAMMAORIGINE ABC; with "15-AB-CD" only AB is used. When the parameter is
            ' missing, SqlConn stays empty, Split returns a single element, and index 1 throws,
            ' which the Catch logs, leaving Window with no content.
            If String.Concat(Request("combochiaveprog"), "").Trim <> "" Then
                SqlConn = String.Concat(Request("combochiaveprog"), "").Trim
            End If
            ' ODBC binds ? markers by position, so the two parameters below match the query in the
            ' order they are added, whatever their @ names say; swapping the AddWithValue calls
            ' swaps the filters.
            Sql = "SELECT * FROM vl_notifiche where CHIAVE=? AND PROGRAMMAORIGINE=?"


            Dim ObjNotifica As New PWKernel.FunzioniPegasoWeb.Notifica
            DataAdapter = New Odbc.OdbcDataAdapter(Sql, DBData)
            DataAdapter.SelectCommand.Parameters.AddWithValue("@chiave", SqlConn.Split("-")(0))
            DataAdapter.SelectCommand.Parameters.AddWithValue("@programmaorigine", SqlConn.Split("-")(1))
            DataTableinfoNotifica = New DataTable
            DataAdapter.Fill(DataTableinfoNotifica)
            ' Each row overwrites ObjNotifica, so the last row wins when several match; with no
            ' rows ObjNotifica stays the instance created above.
            Dim InfoNotifica As IEnumerator = DataTableinfoNotifica.Rows.GetEnumerator
            While InfoNotifica.MoveNext
                ObjNotifica = FunzioniPegasoWeb.RiempiStrutturaNotifica(InfoNotifica)
            End While
            ' This check turns an empty or failed lookup into an exception; since it is thrown
            ' inside the Try, it only reaches the log.
            If ObjNotifica.Chiave <= 0 Then
                Throw New Exception("er_recuperaNotifica_" & Request("chiavenotifica"))
            Else
                Bottone = Nothing
                Dim query As String = ""

                ' The outer one-cell table gives the padded frame; the inner WhiteTable carries
                ' the four-column grid.
                TableExt = New System.Web.UI.WebControls.Table
                TableExt.CssClass = "PadTable"
                TableExt.Width = Unit.Percentage(100)
                TR_ext = New System.Web.UI.WebControls.TableRow
                TC_ext = New System.Web.UI.WebControls.TableCell
                TC_ext.CssClass = "PadCell"

                Table = New System.Web.UI.WebControls.Table
                Table.CssClass = "WhiteTable"
                Table.CellSpacing = 0
                Table.CellPadding = 0
                Table.Width = Unit.Percentage(100)
                TR = Nothing
                TC = Nothing

                TR = New System.Web.UI.WebControls.TableRow
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                ' Every label follows this pattern: the translation when LanguagePWNET has the
                ' key, otherwise the raw key, so a missing translation shows up as an identifier
                ' instead of an empty cell.
                If LanguagePWNET.ContainsKey("titolo") Then
                    TC.Text = LanguagePWNET("titolo")
                Else
                    TC.Text = "titolo"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                ' Spanning the three remaining columns keeps this row aligned with the four-cell
                ' rows below.
                TC.ColumnSpan = 3
                If String.Concat(ObjNotifica.TitoloNotifica, "").Trim <> "" Then
                    ' TableCell.Text is written to the page as it is, so the title is
                    ' HTML-encoded before display. An empty value gets "&nbsp" so the cell
                    ' keeps its height.
                    TC.Text = HttpUtility.HtmlEncode(ObjNotifica.TitoloNotifica)
                Else
                    TC.Text = "&nbsp"
                End If
                TR.Cells.Add(TC)
                Table.Rows.Add(TR)

                TR = New System.Web.UI.WebControls.TableRow
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                ' Top alignment keeps the label level with the first line when the description
                ' cell grows taller.
                TC.Attributes.Add("style", "vertical-align:top")
                If LanguagePWNET.ContainsKey("descrizione") Then
                    TC.Text = LanguagePWNET("descrizione")
                Else
                    TC.Text = "descrizione"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                TC.ColumnSpan = 3
                If String.Concat(ObjNotifica.DescNotifica, "").Trim <> "" Then
                    ' The description and the origin program go through Utility.ValidateString
                    ' instead of HtmlEncode, and whatever it returns is written to the page as raw
                    ' markup.
                    TC.Text = Utility.ValidateString(ObjNotifica.DescNotifica, TelnoVan.TelnoVan.MatchType.generic)
                Else
                    TC.Text = "&nbsp"
                End If
                TR.Cells.Add(TC)
                Table.Rows.Add(TR)

                TR = New System.Web.UI.WebControls.TableRow
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("datanotificaorig") Then
                    TC.Text = LanguagePWNET("datanotificaorig")
                Else
                    TC.Text = "datanotificaorig"
                End If

                ' The short key labels the cell and the longer key gives its tooltip.
                If LanguagePWNET.ContainsKey("datanotificaoriginale") Then
                    TC.ToolTip = LanguagePWNET("datanotificaoriginale")
                Else
                    TC.ToolTip = "datanotificaoriginale"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(30)
                ' In this custom format "/" and ":" are replaced by the current culture's date and
                ' time separators, so the output matches the server culture rather than always
                ' using slashes and colons.
                TC.Text = ObjNotifica.DataOraNotificaOriginale.ToString("dd/MM/yyyy HH:mm:ss")
                TR.Cells.Add(TC)

                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("datanotifica") Then
                    TC.Text = LanguagePWNET("datanotifica")
                Else
                    TC.Text = "datanotifica"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(30)
                TC.Text = ObjNotifica.DataOraNotifica.ToString("dd/MM/yyyy HH:mm:ss")
                TR.Cells.Add(TC)
                Table.Rows.Add(TR)

                TR = New System.Web.UI.WebControls.TableRow
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("programmaorigine") Then
                    TC.Text = LanguagePWNET("programmaorigine")
                Else
                    TC.Text = "programmaorigine"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(30)
                If String.Concat(ObjNotifica.ProgrammaOrigine, "").Trim <> "" Then
                    TC.Text = Utility.ValidateString(ObjNotifica.ProgrammaOrigine, TelnoVan.TelnoVan.MatchType.generic)
                Else
                    TC.Text = "&nbsp"
                End If
                TR.Cells.Add(TC)

                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("link") Then
                    TC.Text = LanguagePWNET("link")
                Else
                    TC.Text = "link"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(30)
                ' With a stored Link, the button runs the script from CreaScriptCambioTab for
                ' default.aspx with the Link as its query string; without one, the cell gets
                ' &nbsp.
                If String.Concat(ObjNotifica.Link, "").Trim <> "" Then
                    Bottone = New HtmlControls.HtmlInputButton()
                    Bottone.Attributes.Add("class", "ButtonNext")
                    GeneraUrl(query)
                    Bottone.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & ObjNotifica.Link, ""))
                    If LanguagePWNET.ContainsKey("aprilink") Then
                        Bottone.Attributes.Add("title", LanguagePWNET("aprilink"))
                    Else
                        Bottone.Attributes.Add("title", "aprilink")
                    End If
                    TC.Controls.Add(Bottone)
                Else
                    TC.Text = "&nbsp"
                End If
                TR.Cells.Add(TC)
                Table.Rows.Add(TR)



                TR = New System.Web.UI.WebControls.TableRow
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("utentecreazione") Then
                    ' Only the translated label gets the trailing ": "; the fallback shows the
                    ' bare key.
                    TC.Text = LanguagePWNET("utentecreazione") & ": "
                Else
                    TC.Text = "utentecreazione"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(30)
                If String.Concat(ObjNotifica.UserCreazione, "").Trim <> "" Then
                    ' The creator code is resolved against an_utenti to NOME and COGNOME through
                    ' Login.DBString, a lookup separate from the DBData connection; the result is
                    ' HTML-encoded because Text is written raw.
                    TC.Text = HttpUtility.HtmlEncode(Utility.GetCodeValue(Login.DBString, "an_utenti", ObjNotifica.UserCreazione, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, ""))
                Else
                    TC.Text = "&nbsp"
                End If
                TR.Cells.Add(TC)

                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(20)
                TC.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("datacreazione") Then
                    TC.Text = LanguagePWNET("datacreazione")
                Else
                    TC.Text = "datacreazione"
                End If
                TR.Cells.Add(TC)
                TC = New System.Web.UI.WebControls.TableCell
                TC.Width = Unit.Percentage(30)
                TC.Text = ObjNotifica.DataCreazione.ToString("dd/MM/yyyy HH:mm:ss")

                TR.Cells.Add(TC)
                Table.Rows.Add(TR)

                ' Empty spacer row spanning all four columns.
                TR = New System.Web.UI.WebControls.TableRow
                TC = New System.Web.UI.WebControls.TableCell
                TC.ColumnSpan = 4
                TC.Text = "&nbsp"
                TR.Cells.Add(TC)
                Table.Rows.Add(TR)

                TR = New System.Web.UI.WebControls.TableRow
                TC = New System.Web.UI.WebControls.TableCell
                TC.ColumnSpan = 2
                ' When provenienza is cascade, neither action button is rendered; each half of
                ' this row spans two columns.
                If String.Concat(Request("provenienza"), "").Trim <> "cascade" Then
                    ' An already-read notification gets no mark-as-read button, so
                    ' ButtonSegnaComeLetto exists only for unread ones.
                    If ObjNotifica.Letto Then
                        TC.Text = "&nbsp"
                    Else
                        Bottone = New HtmlControls.HtmlInputButton()
                        Bottone.ID = "ButtonSegnaComeLetto"
                        Bottone.Attributes.Add("class", "ButtonBlue")
                        query = "app=" & Request("app")
                        query &= "&page=" & Request("page")
                        query &= "&azione=segnacomeletto"
                        ' The key is rebuilt from the loaded notification in the same dash-joined
                        ' form parsed at the top, so the postback addresses this same row.
                        query &= "&combochiaveprog=" & ObjNotifica.Chiave & "-" & ObjNotifica.ProgrammaOrigine
                        query &= "&cercanotifica=" & Request("cercanotifica")
                        query &= "&provenienza=windowinfo"
                        query &= "&cercanotificaview=" & Request("cercanotificaview")
                        query &= "&windowprovenienza=" & String.Concat(Request("windowprovenienza"), "").Trim


                        GeneraUrl(query)
                        ' Both arguments are passed through JavaScriptStringEncode because they
                        ' sit inside single-quoted JavaScript literals, where a quote or backslash
                        ' in the query or in container2 would otherwise end the literal early. The
                        ' window's action and function key lists are deactivated before the POST
                        ' is sent.
                        Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowinfonotifica');DeActivateFunctionKeyList('toolwindowinfonotifica');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(query) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(String.Concat(Request("container2"), "")) & "','POST','windowinfonotifica');")
                        If LanguagePWNET.ContainsKey("segnacomeletto") Then
                            Bottone.Value = LanguagePWNET("segnacomeletto")
                        Else
                            Bottone.Value = "segnacomeletto"
                        End If

                        TC.Controls.Add(Bottone)
                    End If
                Else
                    TC.Text = "&nbsp"
                End If
                TR.Cells.Add(TC)


                TC = New System.Web.UI.WebControls.TableCell
                TC.ColumnSpan = 2
                If String.Concat(Request("provenienza"), "").Trim <> "cascade" Then
                    Bottone = New HtmlControls.HtmlInputButton()
                    Bottone.ID = "ButtonRimanda"
                    Bottone.Attributes.Add("class", "ButtonGreen")
                    ' The script finds the controls by this user control's ClientID joined with
                    ' their server IDs by an underscore, so renaming ButtonSegnaComeLetto or
                    ' TableSezRimanda means changing this script too.
                    Bottone.Attributes.Add("onclick", "$('" & ClientID & "_ButtonSegnaComeLetto').hide();$('" & ClientID & "_TableSezRimanda').show();")

                    If LanguagePWNET.ContainsKey("rimanda") Then
                        Bottone.Value = LanguagePWNET("rimanda")
                    Else
                        Bottone.Value = "rimanda"
                    End If
                    TC.Controls.Add(Bottone)
                Else
                    TC.Text = "&nbsp"
                End If

                TR.Cells.Add(TC)
                Table.Rows.Add(TR)

                TC_ext.Controls.Add(Table)
                TR_ext.Cells.Add(TC_ext)
                TableExt.Rows.Add(TR_ext)

                ' The detail grid is already in Window before the postpone section is built, so a
                ' failure in the helper, which logs its own errors, still leaves the detail
                ' visible.
                Window.Controls.Add(TableExt)
                'sezione di rimanda notifica
                TableExt = New System.Web.UI.WebControls.Table
                TableExt.CssClass = "PadTable"
                TableExt.ID = "TableSezRimanda"
                ' The section is hidden only when provenienza is exactly windowinfo, the value
                ' both action queries send. With any other origin, cascade included, it shows at
                ' once.
                If String.Concat(Request("provenienza"), "").Trim = "windowinfo" Then
                    TableExt.Attributes.Add("style", "display:none")
                End If

                TableExt.Width = Unit.Percentage(100)
                TR_ext = New System.Web.UI.WebControls.TableRow
                TC_ext = New System.Web.UI.WebControls.TableCell
                TC_ext.CssClass = "PadCell"

                ' The helper fills TC_ext. If it fails, the empty cell and its table are still
                ' added below.
                GeneraWindoWInfoNotifica_Tabella_Rimanda(TC_ext, ObjNotifica)
                TR_ext.Cells.Add(TC_ext)
                TableExt.Controls.Add(TR_ext)

                Window.Controls.Add(TableExt)
            End If


        Catch ex As Exception
            ' Every failure in building the detail, the lookup checks above included, ends here
            ' and is only logged.
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub
    ''' <summary>
    ''' Builds the postpone form in CellPrincipale: three quick-choice radios, a date selector with
    ''' hour and minute boxes, and a confirm button that POSTs azione=rimanda with the chosen date
    ''' and time. Table_Rim is attached only at the end, so a failure partway leaves CellPrincipale
    ''' empty.
    ''' </summary>
    Private Sub GeneraWindoWInfoNotifica_Tabella_Rimanda(ByRef CellPrincipale As System.Web.UI.WebControls.TableCell, ByVal ObjNotifica As PWKernel.FunzioniPegasoWeb.Notifica)
        Dim Table_Rim As System.Web.UI.WebControls.Table
        Dim TR_Rim As System.Web.UI.WebControls.TableRow
        Dim TC_Rim As System.Web.UI.WebControls.TableCell
        Dim LabelTesto As System.Web.UI.WebControls.Label
        Dim Radiobutton As System.Web.UI.HtmlControls.HtmlInputRadioButton
        Dim Bottone As System.Web.UI.HtmlControls.HtmlInputButton
        Dim SelettoreData As SelezionaData.SelezionaData
        Dim TextBox As System.Web.UI.WebControls.TextBox
        Dim QueryString As String
        Try
            ' Same parameters as the mark-as-read query except azione, so the response reloads
            ' this notification with the postpone section hidden.
            QueryString = "app=" & Request("app")
            QueryString &= "&page=" & Request("page")
            QueryString &= "&azione=rimanda"
            QueryString &= "&cercanotifica=" & Request("cercanotifica")
            QueryString &= "&combochiaveprog=" & ObjNotifica.Chiave & "-" & ObjNotifica.ProgrammaOrigine
            QueryString &= "&provenienza=windowinfo"
            QueryString &= "&cercanotificaview=" & Request("cercanotificaview")
            QueryString &= "&windowprovenienza=" & String.Concat(Request("windowprovenienza"), "").Trim
            GeneraUrl(QueryString)
            ' Encoding must happen before the fragments below are appended. Those fragments close
            ' the single-quoted literal on purpose and splice in live JavaScript; encoding them
            ' would escape those quotes and send the expressions as plain text.
            QueryString = System.Web.HttpUtility.JavaScriptStringEncode(QueryString)
            ' The browser evaluates these expressions on click, building datarimando from the
            ' selector's year, month and day fields passed through PadLeftNumber with widths 4, 2
            ' and 2, in that order. This relies on the DataRimando selector rendering fields with
            ' these ids.
            QueryString = QueryString & "&datarimando=' + PadLeftNumber($('" & ClientID & "_DataRimando_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_DataRimando_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_DataRimando_Giorno').value, 2) +'"
            ' Hour and minute are typed text, so they are URL-encoded in the browser. The closing
            ' +' of the last fragment meets the ' written in the onclick and leaves an empty
            ' literal.
            QueryString = QueryString & "&orarimando='+ encodeURIComponent($('" & ClientID & "_TextOraRimando').value)+'"
            QueryString = QueryString & "&minutirimando='+ encodeURIComponent($('" & ClientID & "_TextMinutiRimando').value)+'"

            Table_Rim = New System.Web.UI.WebControls.Table
            Table_Rim.CssClass = "WhiteTable"
            Table_Rim.ID = "TableRimanda"

            Table_Rim.CellSpacing = 0
            Table_Rim.CellPadding = 0
            Table_Rim.Width = Unit.Percentage(100)

            TR_Rim = New System.Web.UI.WebControls.TableRow
            TC_Rim = New System.Web.UI.WebControls.TableCell
            TC_Rim.Width = Unit.Percentage(33)
            ' The three radios share Name RadioRimanda, so the browser keeps only one of them
            ' selected.
            Radiobutton = New HtmlControls.HtmlInputRadioButton()
            Radiobutton.Name = "RadioRimanda"
            Radiobutton.ID = "Radio1Giorno"
            Radiobutton.Attributes.Add("rimando", "ungiorno")
            ' The offset date is computed on the server from DataOraNotifica, not from the current
            ' time, and written into the script as plain numbers. AddDays carries over month and
            ' year, so on the 31st of a 31-day month, AddDays(1) fills day 1 and the next month.
            ' Only the date fields change; the hour and minute boxes keep their values.
            Radiobutton.Attributes.Add("onclick", "$('" & ClientID & "_DataRimando_Giorno').value=" & ObjNotifica.DataOraNotifica.AddDays(1).Day & ";$('" & ClientID & "_DataRimando_Mese').value=" & ObjNotifica.DataOraNotifica.AddDays(1).Month & ";$('" & ClientID & "_DataRimando_Anno').value=" & ObjNotifica.DataOraNotifica.AddDays(1).Year & ";")
            TC_Rim.Controls.Add(Radiobutton)
            LabelTesto = New System.Web.UI.WebControls.Label
            If LanguagePWNET.ContainsKey("ungiorno") Then
                LabelTesto.Text = LanguagePWNET("ungiorno")
            Else
                LabelTesto.Text = "ungiorno"
            End If
            TC_Rim.Controls.Add(LabelTesto)
            TR_Rim.Cells.Add(TC_Rim)

            TC_Rim = New System.Web.UI.WebControls.TableCell
            TC_Rim.Width = Unit.Percentage(33)
            Radiobutton = New HtmlControls.HtmlInputRadioButton()
            Radiobutton.Name = "RadioRimanda"
            Radiobutton.ID = "Radio2Giorni"
            Radiobutton.Attributes.Add("rimando", "duegiorni")
            ' Same pattern with a two-day offset.
            Radiobutton.Attributes.Add("onclick", "$('" & ClientID & "_DataRimando_Giorno').value=" & ObjNotifica.DataOraNotifica.AddDays(2).Day & ";$('" & ClientID & "_DataRimando_Mese').value=" & ObjNotifica.DataOraNotifica.AddDays(2).Month & ";$('" & ClientID & "_DataRimando_Anno').value=" & ObjNotifica.DataOraNotifica.AddDays(2).Year & ";")
            TC_Rim.Controls.Add(Radiobutton)
            LabelTesto = New System.Web.UI.WebControls.Label
            If LanguagePWNET.ContainsKey("duegiorni") Then
                LabelTesto.Text = LanguagePWNET("duegiorni")
            Else
                LabelTesto.Text = "duegiorni"
            End If
            TC_Rim.Controls.Add(LabelTesto)
            TR_Rim.Cells.Add(TC_Rim)

            TC_Rim = New System.Web.UI.WebControls.TableCell
            TC_Rim.Width = Unit.Percentage(34)
            Radiobutton = New HtmlControls.HtmlInputRadioButton()
            Radiobutton.Name = "RadioRimanda"
            Radiobutton.ID = "RadioSettimana"
            Radiobutton.Attributes.Add("rimando", "settimana")
            ' Same pattern with a seven-day offset.
            Radiobutton.Attributes.Add("onclick", "$('" & ClientID & "_DataRimando_Giorno').value=" & ObjNotifica.DataOraNotifica.AddDays(7).Day & ";$('" & ClientID & "_DataRimando_Mese').value=" & ObjNotifica.DataOraNotifica.AddDays(7).Month & ";$('" & ClientID & "_DataRimando_Anno').value=" & ObjNotifica.DataOraNotifica.AddDays(7).Year & ";")
            TC_Rim.Controls.Add(Radiobutton)
            LabelTesto = New System.Web.UI.WebControls.Label
            If LanguagePWNET.ContainsKey("unasettimana") Then
                LabelTesto.Text = LanguagePWNET("unasettimana")
            Else
                LabelTesto.Text = "unasettimana"
            End If
            TC_Rim.Controls.Add(LabelTesto)
            TR_Rim.Cells.Add(TC_Rim)

            Table_Rim.Rows.Add(TR_Rim)

            TR_Rim = New System.Web.UI.WebControls.TableRow
            TC_Rim = New System.Web.UI.WebControls.TableCell

            LabelTesto = New System.Web.UI.WebControls.Label
            LabelTesto.Attributes.Add("style", "vertical-align:super")
            If LanguagePWNET.ContainsKey("notifica") Then
                LabelTesto.Text = LanguagePWNET("notifica") & "  "
            Else
                LabelTesto.Text = "notifica   "
            End If
            TC_Rim.Controls.Add(LabelTesto)

            ' The name DataRimando is what gives the ClientID_DataRimando_ field ids that the
            ' radios and the confirm script read.
            SelettoreData = New SelezionaData.SelezionaData(Login, "DataRimando", ClientID & "_Container5", False)
            SelettoreData.Width = Unit.Pixel(100)
            ' A datarimando already in the request takes precedence, so the chosen date survives a
            ' round trip; otherwise the notification's own date is preset.
            If String.Concat(Request("datarimando"), "").Trim <> "" Then
                SelettoreData.Parse(String.Concat(Request("datarimando"), ""))
            Else
                ' Comparing a Date with Nothing tests it against DateTime.MinValue, so an unset
                ' notification date leaves the selector untouched.
                If Not ObjNotifica.DataOraNotifica = Nothing Then
                    SelettoreData.Day = ObjNotifica.DataOraNotifica.Day
                    SelettoreData.Month = ObjNotifica.DataOraNotifica.Month
                    SelettoreData.Year = ObjNotifica.DataOraNotifica.Year
                End If
            End If

            SelettoreData.HighLight = True
            TC_Rim.Controls.Add(SelettoreData)

            LabelTesto = New System.Web.UI.WebControls.Label
            LabelTesto.Text = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
            TC_Rim.Controls.Add(LabelTesto)

            TextBox = New System.Web.UI.WebControls.TextBox
            TextBox.ID = "TextOraRimando"
            TextBox.CssClass = "InputRed"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            TextBox.Attributes.Add("style", "vertical-align:top")
            TextBox.Width = Unit.Pixel(20)
            ' The request value takes precedence again. Otherwise the integer Hour is converted
            ' implicitly to text, so 9 shows as "9" with no leading zero.
            If String.Concat(Request("orarimando"), "").Trim <> "" Then
                TextBox.Text = Request("orarimando")
            Else
                If Not ObjNotifica.DataOraNotifica = Nothing Then
                    TextBox.Text = ObjNotifica.DataOraNotifica.Hour
                End If
            End If
            TC_Rim.Controls.Add(TextBox)

            LabelTesto = New System.Web.UI.WebControls.Label
            LabelTesto.Attributes.Add("style", "vertical-align:top")
            LabelTesto.Text = " : "
            TC_Rim.Controls.Add(LabelTesto)
            TextBox = New System.Web.UI.WebControls.TextBox
            TextBox.Attributes.Add("style", "vertical-align:top")
            TextBox.ID = "TextMinutiRimando"
            TextBox.CssClass = "InputRed"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            TextBox.Width = Unit.Pixel(20)
            ' Same precedence as the hour box: the request value first, then the notification's
            ' minute.
            If String.Concat(Request("minutirimando"), "").Trim <> "" Then
                TextBox.Text = Request("minutirimando")
            Else
                If Not ObjNotifica.DataOraNotifica = Nothing Then
                    TextBox.Text = ObjNotifica.DataOraNotifica.Minute
                End If
            End If
            TC_Rim.Controls.Add(TextBox)

            TR_Rim.Cells.Add(TC_Rim)
            ' This filler spans two columns so the row adds up to the three columns of the radio
            ' row.
            TC_Rim = New System.Web.UI.WebControls.TableCell
            TC_Rim.ColumnSpan = 2
            TC_Rim.Text &= "&nbsp"
            TR_Rim.Cells.Add(TC_Rim)
            Table_Rim.Rows.Add(TR_Rim)

            TR_Rim = New System.Web.UI.WebControls.TableRow
            TC_Rim = New System.Web.UI.WebControls.TableCell
            ' The button row spans all three columns, with the button aligned right.
            TC_Rim.ColumnSpan = 3
            TC_Rim.HorizontalAlign = HorizontalAlign.Right

            Bottone = New HtmlControls.HtmlInputButton()
            Bottone.ID = "ButtonConferma"
            Bottone.Attributes.Add("class", "ButtonBlue")
            ' QueryString is not encoded again here, because it was encoded before the
            ' browser-side fragments were spliced in and a second pass would break them.
            ' container2 comes straight from the request, so it is encoded.
            Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowinfonotifica');DeActivateFunctionKeyList('toolwindowinfonotifica');AjaxExecute('" & QueryString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(String.Concat(Request("container2"), "")) & "','POST','windowinfonotifica');")

            If LanguagePWNET.ContainsKey("conferma") Then
                Bottone.Value = LanguagePWNET("conferma")
            Else
                Bottone.Value = "conferma"
            End If
            TC_Rim.Controls.Add(Bottone)

            TR_Rim.Cells.Add(TC_Rim)
            Table_Rim.Rows.Add(TR_Rim)
            CellPrincipale.Controls.Add(Table_Rim)
        Catch ex As Exception
            ' Any failure is only logged, and the caller gets no signal.
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub
End Class
