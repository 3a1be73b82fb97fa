' Builds a nested tree as server controls. Add appends each node's label, optional icon class,
' optional child tree and expanded flag to four parallel lists, so index i in each list describes
' the same node. At PreRender, each node becomes an LI holding a one-row table: one empty cell per
' inherited connector class, a connector or toggle-button cell, an optional icon cell and the
' label cell. A child tree gets this node's connector classes as its Level before it is added
' inside the LI, so it draws one more column of connectors. Exceptions in Add and PreRender are
' logged through Utility, not raised.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports TelnoVan

Public Class TreeView
    Inherits System.Web.UI.Control
    ''' <summary>
    ''' Built from the login in the constructor and used only to log exceptions.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Labels As New ArrayList
    ''' <summary>
    ''' CSS class names, one per ancestor column. Each becomes an empty leading cell in every row of
    ''' this tree.
    ''' </summary>
    Dim Livello As New ArrayList
    Dim Icons As New ArrayList
    Dim Status As New ArrayList
    Dim SubLists As New ArrayList
    Dim Margine As Boolean = False
    Dim Visibile As Boolean = True

    Public Property Level As ArrayList
        Get
            Return Livello
        End Get
        Set(value As ArrayList)
            Livello = value
        End Set
    End Property

    Public Property FixMargin As Boolean
        Get
            Return Margine
        End Get
        Set(value As Boolean)
            Margine = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Visible, so setting it to False does not stop rendering. PreRender instead
    ''' hides the UL with display:none, which keeps a collapsed subtree in the page for the
    ''' client-side ToogleNode handler.
    ''' </summary>
    Public Shadows Property Visible As Boolean
        Get
            Return Visibile
        End Get
        Set(value As Boolean)
            Visibile = value
        End Set
    End Property

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        MyBase.New()
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(LoginValue)
    End Sub

    ''' <summary>
    ''' Icon is a CSS class put on a div, not an image path. An HtmlControl label is moved into the
    ''' row's label cell at PreRender.
    ''' </summary>
    Public Sub Add(ByVal Label As HtmlControl, Optional ByVal Icon As String = Nothing, Optional ByVal SubList As TreeView = Nothing, Optional ByVal Expanded As Boolean = True)
        Try
            Labels.Add(Label)
            Icons.Add(Icon)
            Status.Add(Expanded)
            SubLists.Add(SubList)

        Catch E As Exception
            Call Utility.LogRecord(E, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Same as the HtmlControl overload, for WebControl labels.
    ''' </summary>
    Public Sub Add(ByVal Label As WebControl, Optional ByVal Icon As String = Nothing, Optional ByVal SubList As TreeView = Nothing, Optional ByVal Expanded As Boolean = True)
        Try
            Labels.Add(Label)
            Icons.Add(Icon)
            Status.Add(Expanded)
            SubLists.Add(SubList)

        Catch E As Exception
            Call Utility.LogRecord(E, "PWNET")
        End Try
    End Sub

    Private Sub TreeView_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Try

            Dim UL As New HtmlGenericControl("UL")
            If Margine Then UL.Style.Add("Margin", "0")
            If Not Visibile Then UL.Style.Add("Display", "none")
            UL.Attributes.Add("Class", "TreeView")
            For i As Integer = 0 To Labels.Count - 1
                ' Connector classes this node passes down to its child tree. The first is "Line"
                ' or "NoLine" for the toggle column, and an icon adds a second "NoLine".
                Dim Color As New ArrayList
                Dim LI As New HtmlGenericControl("LI")
                Dim table As New Table()
                table.CellPadding = 0
                table.CellSpacing = 0
                Dim TR As New TableRow
                For Each Line As String In Livello
                    Dim TD As New TableCell()
                    TD.Attributes.Add("Class", Line)
                    TR.Cells.Add(TD)
                Next

                Dim LineTD As New TableCell()
                If Not SubLists(i) Is Nothing Then
                    Dim Input As New HtmlInputButton
                    Input.Attributes.Add("OnClick", "ToogleNode(this);")
                    If Status.Item(i) Then ' Expanded
                        ' The last sibling gets NoLine and a Last* button, so no vertical line
                        ' continues below it into the rest of the list.
                        If i = Labels.Count - 1 Then
                            LineTD.Attributes.Add("Class", "Toogle NoLine")
                            Input.Attributes.Add("Class", "LastNodeMinus")
                            Color.Add("NoLine")
                        Else
                            LineTD.Attributes.Add("Class", "Toogle Line")
                            Input.Attributes.Add("Class", "NodeMinus")
                            Color.Add("Line")
                        End If
                    Else ' Collapsed
                        If i = Labels.Count - 1 Then
                            LineTD.Attributes.Add("Class", "Toogle NoLine")
                            Input.Attributes.Add("Class", "LastNodePlus")
                            Color.Add("NoLine")
                        Else
                            LineTD.Attributes.Add("Class", "Toogle Line")
                            Input.Attributes.Add("Class", "NodePlus")
                            Color.Add("Line")
                        End If
                    End If
                    LineTD.Controls.Add(Input)

                Else ' NoSubList
                    ' A leaf that is not last gets a Node div on a continuing line. The last leaf
                    ' gets only the LastNode class.
                    If i = Labels.Count - 1 Then
                        LineTD.Attributes.Add("Class", "LastNode")
                    Else
                        LineTD.Attributes.Add("Class", "Line")
                        Dim Div As New HtmlGenericControl("DIV")
                        Div.Attributes.Add("Class", "Node")
                        LineTD.Controls.Add(Div)
                    End If
                End If
                TR.Cells.Add(LineTD)

                If Not Icons.Item(i) Is Nothing Then
                    LineTD = New TableCell
                    LineTD.Attributes.Add("Class", "Toogle NoLine")
                    Dim Div As New HtmlGenericControl("DIV")
                    Div.Attributes.Add("Class", CStr(Icons.Item(i)))
                    LineTD.Controls.Add(Div)
                    TR.Cells.Add(LineTD)
                    ' With a child tree, Color already has one entry, so the icon column adds a
                    ' second and the child's cells stay aligned. Without a child, Color is never
                    ' used.
                    If Color.Count < 2 Then
                        Color.Add("NoLine")
                    End If
                End If

                Dim TD_LABEL As New TableCell
                TD_LABEL.Controls.Add(Labels.Item(i))
                TR.Cells.Add(TD_LABEL)

                table.Rows.Add(TR)
                LI.Controls.Add(table)
                If Not SubLists(i) Is Nothing Then
                    Dim Tree As TreeView = SubLists.Item(i)
                    ' A collapsed node's subtree is still rendered, but hidden through the
                    ' shadowed Visible.
                    If Not Status.Item(i) Then Tree.Visible = False
                    ' Prepends the ancestor columns. Example: Level {"Line"}, a node that is not
                    ' last, with an icon, gives the child Level {"Line","Line","NoLine"}.
                    Color.InsertRange(0, Livello)
                    Tree.Level = Color
                    LI.Controls.Add(Tree)
                End If
                UL.Controls.Add(LI)

            Next

            ' The UL is built from the lists each time PreRender runs, and labels are reparented
            ' into it.
            Me.Controls.Add(UL)
        Catch Ex As Exception
            Call Utility.LogRecord(Ex, "PWNET")
        End Try

    End Sub

End Class
