''' <summary>
''' Renders a horizontal tab bar as a two-row table: an empty spacer row, then a row of tabs
''' followed by a filler cell and a caption cell. Add and AddDivisor append one entry to each of six
''' ArrayLists and keep them index-aligned. PreRender walks those lists by index, so every entry
''' must go through one of these methods before PreRender runs. A tab cell runs its JavaScript on
''' click, and its CSS classes reflect the selected and with-data flags.
''' </summary>
Public Class Tabs
    Inherits System.Web.UI.Control

    ''' <summary>
    ''' Parallel lists: index i in each one describes the same tab.
    ''' </summary>
    Dim JavaScripts As ArrayList
    Dim Labels As ArrayList
    Dim Selections As ArrayList
    Dim ImageNames As ArrayList
    Dim ListaWithData As ArrayList
    Dim ControlID As String
    Dim ParentID As String
    Dim Etichetta

    Dim ListaTitle As ArrayList                                                 'aggiunto ToolTip 

    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Reads and writes ControlID only, without calling the base ID property; the constructor
    ''' starts it as an empty string.
    ''' </summary>
    Public Overrides Property ID() As String
        Get
            Return ControlID
        End Get
        Set(ByVal value As String)
            ControlID = value
        End Set
    End Property

    Public Property Caption()
        Get
            Return Etichetta
        End Get
        Set(ByVal value)
            Etichetta = value
        End Set
    End Property

    ''' <summary>
    ''' Me.Controls.Add is the last step, so an exception anywhere earlier is logged and the control
    ''' renders nothing.
    ''' </summary>
    Private Sub Tabs_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            Dim WinTable As New System.Web.UI.WebControls.Table
            Dim Row, RowSpace As System.Web.UI.WebControls.TableRow
            Dim Cell As System.Web.UI.WebControls.TableCell
            Dim i As Integer
            Dim LabelObj As System.Web.UI.WebControls.Label
            Dim ButtonObj As System.Web.UI.HtmlControls.HtmlInputButton

            WinTable.Width = New System.Web.UI.WebControls.Unit(100, Web.UI.WebControls.UnitType.Percentage)
            WinTable.CellPadding = 0
            WinTable.CellSpacing = 0
            WinTable.CssClass = "ControlloTab"

            RowSpace = New System.Web.UI.WebControls.TableRow
            RowSpace.CssClass = "ControlloRigaVuota"

            Cell = New System.Web.UI.WebControls.TableCell
            ' The spacer row is one cell spanning two columns per entry plus the two trailing cells.
            Cell.ColumnSpan = JavaScripts.Count * 2 + 2
            RowSpace.Cells.Add(Cell)

            WinTable.Rows.Add(RowSpace)

            Row = New System.Web.UI.WebControls.TableRow
            Row.CssClass = "ControlloRigaTab"
            ' Each entry emits two cells, a spacer and then the tab; the first spacer uses
            ' TabSpace and later ones TabSpaceSmall. With three entries this gives six cells plus
            ' the two trailing ones, matching a spacer span of 8.
            For i = 0 To JavaScripts.Count - 1
                If i = 0 Then
                    'Primo tab
                    Cell = New System.Web.UI.WebControls.TableCell
                    Cell.Text = "&nbsp;"
                    Cell.CssClass = "TabSpace"
                    Row.Cells.Add(Cell)
                Else
                    Cell = New System.Web.UI.WebControls.TableCell
                    Cell.CssClass = "TabSpaceSmall"
                    Row.Cells.Add(Cell)
                End If
                Cell = New System.Web.UI.WebControls.TableCell
                'Se la Label è "-" ho un divisore
                If Labels.Item(i).trim() = "-" Then
                    Cell.Text = "&nbsp;"
                    Cell.Attributes.Add("Class", "TabDivisor")
                Else
                    Cell.Attributes.Add("OnClick", JavaScripts.Item(i))
                    ' Selected True and WithData True give "TabBarTab TabActive WithData"; with
                    ' both False the result is "TabBarTab TabInactive".
                    Cell.Attributes.Add("Class", "TabBarTab " & If(Selections.Item(i), "TabActive", "TabInactive") & If(ListaWithData.Item(i), " WithData", ""))
                    ' ButtonName is used as a CSS class on an input button placed before the
                    ' label, not as a file name.
                    If ImageNames.Item(i).trim() <> "" Then
                        ButtonObj = New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonObj.Attributes.Add("class", ImageNames.Item(i))
                        Cell.Controls.Add(ButtonObj)
                    End If
                    LabelObj = New System.Web.UI.WebControls.Label
                    LabelObj.Text = Labels.Item(i)
                    ' Appending an empty string turns a Nothing title into an empty string, so a
                    ' missing title adds no title attribute.
                    If (ListaTitle.Item(i) & "").trim <> "" Then
                        Cell.Attributes.Add("title", ListaTitle.Item(i))
                    End If
                    Cell.Controls.Add(LabelObj)
                End If
                Row.Cells.Add(Cell)
            Next

            ' Filler cell after the last tab; this cell and CellLabel are the two extra cells
            ' counted in the spacer span.
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.CssClass = "TabEmpty"
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            Dim CellLabel As New System.Web.UI.WebControls.TableCell
            CellLabel.CssClass = "TabEmpty"
            CellLabel.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
            ' Etichetta is untyped: a Control is added as a child, any other value is shown as text.
            If TypeOf Etichetta Is System.Web.UI.Control Then
                CellLabel.Controls.Add(Etichetta)
            ElseIf Not (Etichetta Is Nothing) Then
                CellLabel.Text = Etichetta.ToString()
            End If
            Row.Cells.Add(CellLabel)

            WinTable.Rows.Add(Row)
            Me.Controls.Add(WinTable)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Appends to all six lists in the same order; by default Selected, ButtonName, Title and
    ''' WithData produce an unselected plain tab.
    ''' </summary>
    Public Sub Add(ByVal JavaScript As String, ByVal Label As String, Optional ByVal Selected As Boolean = False, Optional ByVal ButtonName As String = "", Optional ByVal Title As String = "", Optional ByVal WithData As Boolean = False)
        Try
            JavaScripts.Add(JavaScript)
            Labels.Add(Label)
            Selections.Add(Selected)
            ImageNames.Add(ButtonName)

            ListaTitle.Add(Title)                                           'aggiunto ToolTip 

            ListaWithData.Add(WithData)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Fills every list with neutral values so the indices stay aligned; PreRender recognizes the
    ''' entry only by its "-" label.
    ''' </summary>
    Public Sub AddDivisor()
        JavaScripts.Add("")
        Labels.Add("-")
        Selections.Add(False)
        ImageNames.Add("")
        ListaTitle.Add("")                                               'aggiunto ToolTip 
        ListaWithData.Add(False)
    End Sub

    ''' <summary>
    ''' The lists are created here, so Add and AddDivisor can be called right after construction.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        MyBase.New()

        ControlID = ""
        ParentID = ""
        JavaScripts = New ArrayList
        Labels = New ArrayList
        Selections = New ArrayList
        ImageNames = New ArrayList
        ListaTitle = New ArrayList
        ListaWithData = New ArrayList
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

End Class
