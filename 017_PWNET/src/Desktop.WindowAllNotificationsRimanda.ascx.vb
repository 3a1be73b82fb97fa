' Builds the "postpone all" panel for the all-notifications window and returns it as a table for
' the caller to attach. The panel has three quick-choice radios that fill a date selector with
' today plus 1, 2 or 7 days, hour and minute boxes, and a confirm button. The button posts
' azione=rimanda through AjaxExecute. Its query string is partly built on the server and partly
' browser script, which at click time calls CheckedDataToString on the "_TableNotify" table and
' reads the chosen date and time. Any error is logged and Nothing is returned instead of the
' table.
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports TelnoVan
Imports PWKernel
Imports SelezionaData
Imports WebWindow


Partial Public Class Desktop

    Inherits System.Web.UI.UserControl

    Private Structure InfoCella
        Dim Occupata As Boolean
        Dim TipoOggetto As String
        Dim Applicazione As String
        Dim Widget As String
        Dim PaginaApplicazione As String
        Dim Dimensioni As String
        Dim KWidget As Integer
    End Structure
  
#Region "Tabella Rimanda Tutti"
    ''' <summary>
    ''' Returns a table with ID TableSezRimandaAll, or Nothing when any step throws.
    ''' </summary>
    Private Function GeneraWindoAllNotifications_Tabella_Rimanda() As Table

        Dim radio As HtmlInputRadioButton
        Dim tbr As TableRow
        Dim tbl As Table
        Dim tbc As TableCell
        Dim text As TextBox
        Dim ora As String

        Dim data As SelezionaData.SelezionaData
        Dim talbella As WebControls.Table
        Dim pulsante As HtmlInputButton
       
        Dim etichetta As Label
        Dim UrlPopup As String


        Try

            ' Request values pass through ValoreUrlScript because the whole string ends up inside
            ' a single-quoted JavaScript literal in the confirm button's onclick.
            UrlPopup = "app=" + ValoreUrlScript(Request("app"))
            UrlPopup += "&page=" + ValoreUrlScript(Request("page"))
            UrlPopup += "&azione=" + "rimanda"
            ' This pair closes the single-quoted literal, calls CheckedDataToString in the browser
            ' at click time and reopens the literal. The string is therefore valid only when
            ' embedded between quotes, as in the confirm button's onclick.
            UrlPopup += "&combochiaveprog='+ CheckedDataToString('" + Me.ClientID + "_TableNotify','notifica')+'"
            UrlPopup += "&cercanotificaview=" + ValoreUrlScript(Request("cercanotificaview"))
            UrlPopup += "&windowprovenienza=" + ValoreUrlScript(String.Concat(Request("windowprovenienza"), "").Trim())
            ' GeneraUrl is called while the string holds only the server-built pairs and the
            ' checked-list fragment; the date and time script pieces are appended after it.
            GeneraUrl(UrlPopup)

            ' Year, month and day are padded to 4, 2 and 2 digits when the button is clicked, so
            ' month 3 and day 5 become "03" and "05".
            UrlPopup += "&datarimando=' + PadLeftNumber($('" + Me.ClientID + "_DataRimando_Anno').value, 4) + PadLeftNumber($('" + Me.ClientID + "_DataRimando_Mese').value, 2) + PadLeftNumber($('" + Me.ClientID + "_DataRimando_Giorno').value, 2) +'"
            UrlPopup += "&orarimando='+ encodeURIComponent($('" + Me.ClientID + "_TextOraRimando').value)+'"
            UrlPopup += "&minutirimando='+ encodeURIComponent($('" + Me.ClientID + "_TextMinutiRimando').value)+'"

            talbella = New Table
            talbella.CssClass = "WhiteTable"

            ' The table is always emitted, but it starts hidden with display:none when provenienza
            ' is "windowinfo"; any other value, including a missing one, shows it.
            If String.Concat(Request("provenienza"), "").Trim() = "windowinfo" Then
                talbella.Attributes.Add("style", "display:none")
            End If

            talbella.ID = "TableSezRimandaAll"
            talbella.CellSpacing = 0
            talbella.CellPadding = 0
            talbella.Width = Unit.Percentage(100)

            ' riga 1
            ' campi radio button Rimando di un giorno, due giorni, o una settimana

            tbr = New TableRow

            tbc = New TableCell
            ' Column widths 33/33/34 add up to 100.
            tbc.Width = Unit.Percentage(33)
            radio = New HtmlInputRadioButton
            ' The shared Name makes the three choices mutually exclusive in the browser.
            radio.Name = "RadioRimanda"
            radio.ID = "Radio1Giorno"
            radio.Attributes.Add("rimando", "ungiorno")
            ' The target date comes from DateTime.Now on the server when the page is rendered, not
            ' when the radio is clicked, and is written into the script as plain numbers. AddDays
            ' handles rollover, so the 31st of month 12 plus one day gives day 1, month 1 and the
            ' next year.
            radio.Attributes.Add("onclick", "$('" + Me.ClientID + "_DataRimando_Giorno').value=" + DateTime.Now.AddDays(1).Day().ToString + ";$('" + Me.ClientID + "_DataRimando_Mese').value=" + DateTime.Now.AddDays(1).Month().ToString + ";$('" + Me.ClientID + "_DataRimando_Anno').value=" + DateTime.Now.AddDays(1).Year().ToString + ";")
            tbc.Controls.Add(radio)
            etichetta = New Label()
            ' When the key has no translation, the label shows the key itself; every label and
            ' button text below follows the same rule.
            If LanguagePWNET.ContainsKey("domani") Then
                etichetta.Text = LanguagePWNET.Item("domani")
            Else
                etichetta.Text = "domani"
            End If

            tbc.Controls.Add(etichetta)
            tbr.Cells.Add(tbc)

            tbc = New TableCell
            tbc.Width = Unit.Percentage(33)
            radio = New HtmlInputRadioButton
            radio.Name = "RadioRimanda"
            radio.ID = "Radio2Giorni"
            radio.Attributes.Add("rimando", "duegiorni")
            radio.Attributes.Add("onclick", "$('" + Me.ClientID + "_DataRimando_Giorno').value=" + DateTime.Now.AddDays(2).Day().ToString + ";$('" + Me.ClientID + "_DataRimando_Mese').value=" + DateTime.Now.AddDays(2).Month().ToString + ";$('" + Me.ClientID + "_DataRimando_Anno').value=" + DateTime.Now.AddDays(2).Year().ToString + ";")
            tbc.Controls.Add(radio)
            etichetta = New Label()
            If LanguagePWNET.ContainsKey("duegiorni") Then
                etichetta.Text = LanguagePWNET.Item("duegiorni")
            Else
                etichetta.Text = "duegiorni"
            End If

            tbc.Controls.Add(etichetta)
            tbr.Cells.Add(tbc)

            tbc = New TableCell
            tbc.Width = Unit.Percentage(34)
            radio = New HtmlInputRadioButton
            radio.Name = "RadioRimanda"
            radio.ID = "RadioSettimana"
            radio.Attributes.Add("rimando", "settimana")
            radio.Attributes.Add("onclick", "$('" + Me.ClientID + "_DataRimando_Giorno').value=" + DateTime.Now.AddDays(7).Day().ToString + ";$('" + Me.ClientID + "_DataRimando_Mese').value=" + DateTime.Now.AddDays(7).Month().ToString + ";$('" + Me.ClientID + "_DataRimando_Anno').value=" + DateTime.Now.AddDays(7).Year().ToString + ";")
            tbc.Controls.Add(radio)
            etichetta = New Label()
            If LanguagePWNET.ContainsKey("unasettimana") Then
                etichetta.Text = LanguagePWNET.Item("unasettimana")
            Else
                etichetta.Text = "unasettimana"
            End If

            tbc.Controls.Add(etichetta)
            tbr.Cells.Add(tbc)
            talbella.Rows.Add(tbr)


            ' campi data e ora
            tbr = New TableRow
            tbc = New TableCell
            etichetta = New Label
            etichetta.Attributes.Add("style", "vertical-align:super")
            If LanguagePWNET.ContainsKey("notifica") Then
                etichetta.Text = LanguagePWNET.Item("notifica") + "  "
            Else
                etichetta.Text = "notifica   "
            End If

            tbc.Controls.Add(etichetta)
            ' The radios and the confirm script read ClientID_DataRimando_Giorno, _Mese and _Anno,
            ' so this selector id must stay "DataRimando".
            data = New SelezionaData.SelezionaData(Login, "DataRimando", Me.ClientID + "_Container5", False)
            data.Width = Unit.Pixel(100)
            ' A date posted back by a previous submit takes precedence. Otherwise today is parsed
            ' as year, two-digit month and two-digit day, so month 3 and day 5 end in "0305".
            If Not String.Concat(Request("datarimando"), "").Trim() = "" Then
                data.Parse(String.Concat(Request("datarimando"), ""))
            Else
                data.Parse(CStr(DateTime.Now.Year()) + DateTime.Now.Month().ToString().PadLeft(2, "0") + DateTime.Now.Day().ToString().PadLeft(2, "0"))
            End If

            data.HighLight = True
            tbc.Controls.Add(data)
                       
            etichetta = New Label()
            etichetta.Text = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
            tbc.Controls.Add(etichetta)

            text = New TextBox()
            text.ID = "TextOraRimando"
            text.CssClass = "InputRed"
            text.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            text.Attributes.Add("style", "vertical-align:top")
            text.Width = Unit.Pixel(20)
            ' A posted hour wins over the current one. The default hour is not padded (9 shows
            ' "9"), while the default minutes below are padded to two digits (7 shows "07").
            If Not String.Concat(Request("orarimando"), "").Trim() = "" Then
                text.Text = Request("orarimando")
            Else
                text.Text = CStr(DateTime.Now.Hour)
            End If

            tbc.Controls.Add(text)
            etichetta = New Label
            etichetta.Attributes.Add("style", "vertical-align:top")
            etichetta.Text = " : "
            tbc.Controls.Add(etichetta)

            text = New TextBox()
            text.Attributes.Add("style", "vertical-align:top")
            text.ID = "TextMinutiRimando"
            text.CssClass = "InputRed"
            text.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            text.Width = Unit.Pixel(20)
            If Not String.Concat(Request("minutirimando"), "").Trim() = "" Then
                text.Text = Request("minutirimando")
            Else
                text.Text = DateTime.Now.Minute.ToString().PadLeft(2, "0")
            End If

            tbc.Controls.Add(text)
            tbr.Cells.Add(tbc)

            tbc = New TableCell
            tbc.ColumnSpan = 2
            ' The "&nbsp" keeps the empty cell's height, and the span of 2 fills the rest of the
            ' three-column row.
            tbc.Text += "&nbsp"
            tbr.Cells.Add(tbc)
            talbella.Rows.Add(tbr)

            tbr = New TableRow
            tbc = New TableCell
            ' Spans all three columns so the confirm button aligns to the right edge.
            tbc.ColumnSpan = 3
            tbc.HorizontalAlign = HorizontalAlign.Right

            pulsante = New HtmlInputButton()
            pulsante.ID = "ButtonConferma"
            pulsante.Attributes.Add("class", "ButtonBlue")
            ' UrlPopup is inserted without further encoding so its embedded script fragments run
            ' at click time. The action and function key lists are deactivated before the post,
            ' and the response goes to the container named by "container2".
            pulsante.Attributes.Add("onclick", "DeActivateActionKeyList('windowallnotifications');DeActivateFunctionKeyList('toolwindowallnotifications');AjaxExecute('" + UrlPopup + "','" + ValoreScript(Request("container2")) + "','POST','windowallnotifications');")
            If LanguagePWNET.ContainsKey("conferma") Then
                pulsante.Value = LanguagePWNET.Item("conferma")
            Else
                pulsante.Value = "conferma"
            End If

            tbc.Controls.Add(pulsante)
            tbr.Cells.Add(tbc)
            talbella.Rows.Add(tbr)

            GeneraWindoAllNotifications_Tabella_Rimanda = talbella

        Catch ex As Exception
            ' Callers receive Nothing here and must check for it before adding the result to a
            ' page.
            Utility.LogRecord(ex, Login.Utente)
            GeneraWindoAllNotifications_Tabella_Rimanda = Nothing
        End Try
    End Function
#End Region

End Class
