' Renders the packaging (imballi) part of a sales invoice row inside this user control. One method
' builds the five-column header table. A second method fetches the row's packaging entries through
' FunzioniFattureVendita and renders them as orange group rows with their component rows under
' them; unless the request's azione is visualizzaimballi, it adds an insert row after each group
' plus modify and delete buttons. A third method creates the packaging-group window on Container4,
' together with its two keyboard managers and two extra DIV containers. Every button posts an
' app/page/azione URL through AjaxExecute into Container4, and failures are logged with the
' current user.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports ControlliGrafici

Partial Public Class OperazioniFatture
    Inherits UserControl

#Region "Windows Functions"


#Region "Rows"

    ''' <summary>
    ''' Builds the header grid for the packaging list: one HeaderRow whose cell widths of 68, 9, 9,
    ''' 9 and 5 percent add up to 100 and match the column layout that
    ''' GeneraWindowImballiRiga_Tabella_Body uses for its rows.
    ''' </summary>
    Private Function GeneraWindowImballiRiga_Tabella_Header() As System.Web.UI.WebControls.Table

        Dim myTable As Table

        Try
            myTable = New Table()

            myTable.CssClass = "CoolGrid"

            Dim myRow As TableRow = New TableRow()
            myRow.CssClass = "HeaderRow"

            Dim myHeaderCell As TableHeaderCell = New TableHeaderCell()
            myHeaderCell.Width = Unit.Percentage(68)
            ' Each caption is read from the Language dictionary, and a missing key shows the key
            ' itself, so an untranslated column still reads "imballo" rather than staying blank.
            If Language.ContainsKey("imballo") Then myHeaderCell.Text = Language.Item("imballo") Else myHeaderCell.Text = "imballo"
            myRow.Cells.Add(myHeaderCell)

            myHeaderCell = New TableHeaderCell()
            myHeaderCell.Width = Unit.Percentage(9)
            If Language.ContainsKey("capacita") Then myHeaderCell.Text = Language.Item("capacita") Else myHeaderCell.Text = "capacita"
            ' The title attribute holds a longer translated label, which the browser shows as a
            ' tooltip over the short column caption.
            If Language.ContainsKey("capacitaimballo") Then myHeaderCell.Attributes.Add("title", Language.Item("capacitaimballo")) Else myHeaderCell.Attributes.Add("title", "capacitaimballo")
            myRow.Cells.Add(myHeaderCell)

            myHeaderCell = New TableHeaderCell()
            myHeaderCell.Width = Unit.Percentage(9)
            If Language.ContainsKey("qimballo") Then myHeaderCell.Text = Language.Item("qimballo") Else myHeaderCell.Text = "qimballo"
            If Language.ContainsKey("quantitaimballo") Then myHeaderCell.Attributes.Add("title", Language.Item("quantitaimballo")) Else myHeaderCell.Attributes.Add("title", "quantitaimballo")
            myRow.Cells.Add(myHeaderCell)

            myHeaderCell = New TableHeaderCell()
            myHeaderCell.Width = Unit.Percentage(9)
            If Language.ContainsKey("qassegnata") Then myHeaderCell.Text = Language.Item("qassegnata") Else myHeaderCell.Text = "qassegnata"
            If Language.ContainsKey("quantitaassegnata") Then myHeaderCell.Attributes.Add("title", Language.Item("quantitaassegnata")) Else myHeaderCell.Attributes.Add("title", "quantitaassegnata")
            myRow.Cells.Add(myHeaderCell)

            ' This caption-less 5% column sits above the cells that hold the add, modify and
            ' delete buttons in the body rows.
            myHeaderCell = New TableHeaderCell()
            myHeaderCell.Width = Unit.Percentage(5)
            myRow.Cells.Add(myHeaderCell)

            myTable.Rows.Add(myRow)

            Return myTable

        Catch ex As Exception
            ' On any failure the error is logged and Nothing is returned, so callers must handle a
            ' missing header table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the packaging entries of RigaFattura as rows of a small grid. An entry with a blank
    ''' CodiceComponente becomes an orange group row, and any other entry becomes an indented
    ''' component row. Consecutive entries are grouped by ChiaveImballo, and a WhiteRow with an add
    ''' button closes each group. Edit controls appear only when azione is not visualizzaimballi.
    ''' The method returns Nothing on error.
    ''' </summary>
    Private Function GeneraWindowImballiRiga_Tabella_Body(ByRef DBData As OdbcConnection, RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura) As System.Web.UI.WebControls.Table

        Dim myTable As Table
        Dim myRow As TableRow = Nothing
        Dim myCell As TableCell = Nothing
        ' Holds the ChiaveImballo of the previous entry, and 0 until the first entry is seen.
        ' Because a group's add row is emitted only when this key changes or the loop ends, the
        ' grouping holds only if entries of one group arrive next to each other.
        Dim LastChiaveGruppoImballi As Integer = 0

        Try
            myTable = New Table()

            myTable.CssClass = "CoolGridSmall"

            ' The entries come from RecuperaImballiRigaFattura, keyed by RigaFattura.Chiave. The
            ' buttons' URLs below echo the request's chiaveriga instead.
            Dim ImballiRigaFatturaCollection As ArrayList = Me.FunzioniFattureVendita.RecuperaImballiRigaFattura(DBData, RigaFattura.Chiave)
            For Each ImballoRigaFattura As PWKernel.FunzioniFattureVendita.ImballoRigaFattura In ImballiRigaFatturaCollection
                ' A change of group key closes the previous group. For keys 5, 5, 7 the third
                ' entry sees Last=5, which differs from 7, so the insert row for group 5 is
                ' written before group 7's own row.
                If LastChiaveGruppoImballi > 0 AndAlso LastChiaveGruppoImballi <> ImballoRigaFattura.ChiaveImballo Then
                    ' If azione is absent, Request returns Nothing, which VB compares as an empty
                    ' string, so the edit controls are shown.
                    If Not Request("azione") = "visualizzaimballi" Then

                        myRow = New TableRow()
                        myRow.CssClass = "WhiteRow"

                        myCell = New TableCell()
                        myCell.Width = Unit.Percentage(2)
                        myRow.Cells.Add(myCell)

                        myCell = New TableCell()
                        myCell.Width = Unit.Percentage(66)
                        myCell.CssClass += " BlueCell"
                        If Language.ContainsKey("spiegazioneinseriscicomponente") Then myCell.Text &= Language.Item("spiegazioneinseriscicomponente") Else myCell.Text &= "spiegazioneinseriscicomponente"
                        myRow.Cells.Add(myCell)

                        myCell = New TableCell()
                        myCell.Width = Unit.Percentage(9)
                        myCell.HorizontalAlign = HorizontalAlign.Right
                        myRow.Cells.Add(myCell)

                        myCell = New TableCell()
                        myCell.Width = Unit.Percentage(9)
                        myCell.HorizontalAlign = HorizontalAlign.Right
                        myRow.Cells.Add(myCell)

                        myCell = New TableCell()
                        myCell.Width = Unit.Percentage(9)
                        myCell.HorizontalAlign = HorizontalAlign.Right
                        myRow.Cells.Add(myCell)

                        myCell = New TableCell()
                        myCell.Width = Unit.Percentage(5)
                        myCell.HorizontalAlign = HorizontalAlign.Right

                        Dim myButton As HtmlInputButton = New HtmlInputButton()
                        myButton.Attributes.Add("class", "ButtonAdd")
                        Dim Url As String = "app=" & Request("app")
                        Url &= "&page=" & Request("page")
                        Url &= "&azione=" & "inseriscicomponenteimballo"
                        Url &= "&chiaveriga=" & Request("chiaveriga")
                        ' The add button targets the group that has just ended
                        ' (LastChiaveGruppoImballi), not the entry currently being processed.
                        Url &= "&chiavegruppoimballi=" & LastChiaveGruppoImballi
                        GeneraUrl(Url, False, False, True)
                        ' The URL's GeneraUrl fragments run in the browser. The response is
                        ' loaded into this control's Container4, the same container the
                        ' packaging-group window is built on.
                        myButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');")
                        myCell.Controls.Add(myButton)

                        myRow.Cells.Add(myCell)

                        myTable.Rows.Add(myRow)

                    End If

                End If

                ' A blank component code (after Trim) marks the entry as the group's own row; a
                ' non-blank code marks a component of that group.
                If (ImballoRigaFattura.CodiceComponente.Trim <> "") Then

                    myRow = New TableRow()

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(2)
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(66)
                    myCell.CssClass += " LinkCell textTruncate"
                    ' The cell shows the code followed by the text GetCodeValue returns for it
                    ' from an_prod (CODICE to DESCRIZIONE), and the tooltip repeats this text for
                    ' when textTruncate clips it.
                    myCell.Text = ImballoRigaFattura.CodiceComponente & " - " & Utility.GetCodeValue(DBData, "an_prod", ImballoRigaFattura.CodiceComponente, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                    myCell.ToolTip = myCell.Text
                    ' Double-clicking opens the product in GestioneProdotti page 3 in view mode,
                    ' through the script that CreaScriptCambioTab produces.
                    myCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & ImballoRigaFattura.CodiceComponente & "&modalitascheda=visualizza", ""))
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    ' N0 formats with no decimals and the current culture's group separator, so
                    ' 1500 shows as "1,500" under en-US or "1.500" under it-IT.
                    myCell.Text = ImballoRigaFattura.CapacitaImballo.ToString("N0")
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myCell.Text = ImballoRigaFattura.QuantitaImballi.ToString("N0")
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myCell.Text = ImballoRigaFattura.QuantitaAssegnata.ToString("N0")
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(5)

                    ' In view-only mode the 5% cell is still added, but it stays empty so the
                    ' columns keep their alignment.
                    If Not Request("azione") = "visualizzaimballi" Then
                        Dim myButton As HtmlInputButton = New HtmlInputButton()
                        myButton.Attributes.Add("class", "ButtonModify")
                        Dim Url As String = "app=" & Request("app")
                        Url &= "&page=" & Request("page")
                        Url &= "&azione=" & "modificacomponenteimballo"
                        Url &= "&chiaveriga=" & Request("chiaveriga")
                        ' For a component, chiavecomponenteimballo carries the entry's own Chiave.
                        Url &= "&chiavecomponenteimballo=" & ImballoRigaFattura.Chiave
                        GeneraUrl(Url, False, False, True)
                        myButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');")
                        myCell.Controls.Add(myButton)

                        myButton = New HtmlInputButton()
                        myButton.Attributes.Add("class", "ButtonDelete")
                        Url = "app=" & Request("app")
                        Url &= "&page=" & Request("page")
                        Url &= "&azione=" & "eliminacomponenteimballo"
                        ' confermato=true is fixed in the URL, so this button sends the delete
                        ' without a separate confirmation round trip.
                        Url &= "&confermato=" & "true"
                        Url &= "&chiaveriga=" & Request("chiaveriga")
                        Url &= "&chiavecomponenteimballo=" & ImballoRigaFattura.Chiave
                        GeneraUrl(Url, False, False, True)
                        myButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');")
                        myCell.Controls.Add(myButton)
                    End If
                    myRow.Cells.Add(myCell)

                    myTable.Rows.Add(myRow)

                Else

                    ' An orange row shows the packaging group itself, with its code described from
                    ' an_imballi.
                    myRow = New TableRow()
                    myRow.CssClass = "OrangeRow"

                    'Visualizzo Raggruppamento Imballi
                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(68)
                    ' With ColumnSpan 2, this 68% cell covers both the 2% spacer and the 66%
                    ' description column of the component rows, so the group row lines up under
                    ' the header.
                    myCell.ColumnSpan = 2
                    myCell.Text = ImballoRigaFattura.CodiceGruppoImballi & " - " & Utility.GetCodeValue(DBData, "an_imballi", ImballoRigaFattura.CodiceGruppoImballi, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myCell.Text = ImballoRigaFattura.CapacitaImballo.ToString("N0")
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myCell.Text = ImballoRigaFattura.QuantitaImballi.ToString("N0")
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myCell.Text = ImballoRigaFattura.QuantitaAssegnata.ToString("N0")
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(5)
                    If Not Request("azione") = "visualizzaimballi" Then
                        Dim myButton As HtmlInputButton = New HtmlInputButton()
                        myButton.Attributes.Add("class", "ButtonModify")
                        Dim Url As String = "app=" & Request("app")
                        Url &= "&page=" & Request("page")
                        Url &= "&azione=" & "modificagruppoimballi"
                        Url &= "&chiaveriga=" & Request("chiaveriga")
                        Url &= "&chiavecomponenteimballo=" & ImballoRigaFattura.Chiave
                        ' Group actions send two keys: the entry's Chiave as
                        ' chiavecomponenteimballo and its ChiaveImballo as chiavegruppoimballi.
                        Url &= "&chiavegruppoimballi=" & ImballoRigaFattura.ChiaveImballo
                        GeneraUrl(Url, False, False, True)
                        myButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');")
                        myCell.Controls.Add(myButton)

                        myButton = New HtmlInputButton()
                        myButton.Attributes.Add("class", "ButtonDelete")
                        Url = "app=" & Request("app")
                        Url &= "&page=" & Request("page")
                        Url &= "&azione=" & "eliminagruppoimballi"
                        Url &= "&confermato=" & "true"
                        Url &= "&chiaveriga=" & Request("chiaveriga")
                        Url &= "&chiavecomponenteimballo=" & ImballoRigaFattura.Chiave
                        Url &= "&chiavegruppoimballi=" & ImballoRigaFattura.ChiaveImballo
                        GeneraUrl(Url, False, False, True)
                        myButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');")
                        myCell.Controls.Add(myButton)
                    End If

                    myRow.Cells.Add(myCell)

                    myTable.Rows.Add(myRow)

                End If
                ' The key is updated for every entry, whether component or group, so the next
                ' iteration compares against the last entry seen.
                LastChiaveGruppoImballi = ImballoRigaFattura.ChiaveImballo
            Next
            ' Closes the final group, which no later key change will close. For keys 5, 5, 7 this
            ' writes the add row for group 7. It is skipped when the list was empty or the last
            ' key is 0 or less.
            If LastChiaveGruppoImballi > 0 Then
                If Not Request("azione") = "visualizzaimballi" Then

                    myRow = New TableRow()
                    myRow.CssClass = "WhiteRow"

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(2)
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(66)
                    myCell.CssClass += " BlueCell"
                    If Language.ContainsKey("spiegazioneinseriscicomponente") Then myCell.Text &= Language.Item("spiegazioneinseriscicomponente") Else myCell.Text &= "spiegazioneinseriscicomponente"
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(9)
                    myCell.HorizontalAlign = HorizontalAlign.Right
                    myRow.Cells.Add(myCell)

                    myCell = New TableCell()
                    myCell.Width = Unit.Percentage(5)
                    myCell.HorizontalAlign = HorizontalAlign.Right

                    Dim myButton As HtmlInputButton = New HtmlInputButton()
                    myButton.Attributes.Add("class", "ButtonAdd")
                    Dim Url As String = "app=" & Request("app")
                    Url &= "&page=" & Request("page")
                    Url &= "&azione=" & "inseriscicomponenteimballo"
                    Url &= "&chiaveriga=" & Request("chiaveriga")
                    Url &= "&chiavegruppoimballi=" & LastChiaveGruppoImballi
                    GeneraUrl(Url, False, False, True)
                    myButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');")
                    myCell.Controls.Add(myButton)

                    myRow.Cells.Add(myCell)

                    myTable.Rows.Add(myRow)

                End If
            End If

            ' An empty entry list leaves LastChiaveGruppoImballi at 0, so the table is returned
            ' with no rows at all.
            Return myTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns Nothing after logging, as the header method does.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates the packaging-group window in Container4, lets GeneraWindowGruppoImballi_Tabella
    ''' fill it, and then adds the keyboard managers and the Container6 and Container7 DIVs as
    ''' children of this control.
    ''' </summary>
    Private Sub GeneraWindowGruppoImballi()

        Try

            ' The window id windowgruppoimballi and the Container4 target must stay in step with
            ' the keyboard manager names below and with the AjaxExecute targets the grid buttons
            ' use.
            Dim myWindow As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowgruppoimballi", True, Me.ClientID & "_Container4")
            If Me.Language.ContainsKey("gruppoimballi") Then myWindow.Title = Me.Language.Item("gruppoimballi") Else myWindow.Title = "gruppoimballi"
            ' The window is fixed at 700 by 300.
            myWindow.Width = 700
            myWindow.Height = 300
            Me.GeneraWindowGruppoImballi_Tabella(myWindow)
            ' Closing the window deactivates the action and function key lists registered under
            ' the same two names as the keyboard managers created next. Renaming one side without
            ' the other would leave the key lists active after the window closes.
            myWindow.OnCloseWindow = "DeActivateActionKeyList('windowgruppoimballi');DeActivateFunctionKeyList('toolwindowgruppoimballi');"
            Me.Controls.Add(myWindow)

            ' The action-key manager is registered as windowgruppoimballi, the same id as the
            ' window.
            Dim myActionKeyboardManager As KeyboardManager = New KeyboardManager(Me.Login, New KeyboardManager.KeyboardButtonsListAction(), "windowgruppoimballi")
            Me.Controls.Add(myActionKeyboardManager)

            ' The function-key manager uses the separate name toolwindowgruppoimballi.
            Dim myFunctionKeyboardManager As KeyboardManager = New KeyboardManager(Me.Login, New KeyboardManager.KeyboardButtonsListFunction(), "toolwindowgruppoimballi")
            Me.Controls.Add(myFunctionKeyboardManager)

            ' Container6 and Container7 are empty DIVs added after the window and its managers.
            Dim ContainerElement As HtmlGenericControl = New HtmlGenericControl("DIV")
            ContainerElement.ID = "Container6"
            Me.Controls.Add(ContainerElement)

            ContainerElement = New HtmlGenericControl("DIV")
            ContainerElement.ID = "Container7"
            Me.Controls.Add(ContainerElement)

        Catch ex As Exception
            ' Errors are only logged, so any controls already added before the failure stay on the
            ' page.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


#End Region

#End Region


End Class
