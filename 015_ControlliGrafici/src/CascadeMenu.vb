' Renders a hover menu control and wires other controls so they open it through client-side script
' calls. AddButton and AddMenu append one entry each to five parallel ArrayLists created in the
' constructor, and PreRender reads those lists by shared index to build a DIV holding a table: a
' header row, then one row per entry in insertion order. LinkToControl writes a VisualizzaMenu
' call into a target control's click or context-menu attribute. When a parent id is given, every
' id handed to client functions is prefixed with that id and an underscore. Entries added after
' PreRender has run do not appear in that request's output.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Public Class CascadeMenu
    Inherits System.Web.UI.Control

    ''' <summary>
    ''' Bundles the four arguments of the string AddButton overload; the constructor defaults the
    ''' direction to Destra, as AddButton does.
    ''' </summary>
    Public Structure MenuItem
        Public JavaScript As String
        Public ClassName As String
        Public ButtonName As String
        Public Direzione As Direzione

        Public Sub New(ByVal _JavaScript As String, ByVal _ClassName As String, ByVal _ButtonName As String, Optional ByVal _Direzione As Direzione = Direzione.Destra)
            JavaScript = _JavaScript
            ClassName = _ClassName
            ButtonName = _ButtonName
            Direzione = _Direzione
        End Sub

    End Structure

    ''' <summary>
    ''' Stored and emitted as "DX" for Destra and "SX" for any other value, both in the entry lists
    ''' and in the generated VisualizzaMenu calls.
    ''' </summary>
    Public Enum Direzione
        Destra = 0
        Sinistra = 1
    End Enum

    ''' <summary>
    ''' LeftButton selects the OnClick attribute and RightButton the OnContextMenu attribute in
    ''' LinkToControl; any other value cast to this enum adds nothing.
    ''' </summary>
    Public Enum MouseButtons
        LeftButton = 0
        RightButton = 1
    End Enum

    ''' <summary>
    ''' Built in the constructor from the login; used to log caught exceptions and to pass submenu
    ''' ids through ValidateString.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' JavaScripts, LinkType, ClassNames, ButtonNames and Directios are parallel: index i in each
    ''' describes the same entry, so every add appends to all of them exactly once. For a "Menu"
    ''' entry, JavaScripts holds another menu's id rather than script.
    ''' </summary>
    Dim JavaScripts As ArrayList
    Dim LinkType As ArrayList
    Dim ClassNames As ArrayList
    Dim ButtonNames As ArrayList
    Dim Directios As ArrayList
    ''' <summary>
    ''' Becomes the DIV's server ID and, prefixed by Padre and an underscore when Padre is
    ''' non-empty, the menu id passed to the client functions.
    ''' </summary>
    Dim IDUtilizzata As String
    Dim PadreScrollabile As Boolean
    Dim AlberoScrollabile As Boolean
    ''' <summary>
    ''' Written as a plain number into the VisualizzaMenu call; 0 unless the constructor is given
    ''' another value.
    ''' </summary>
    Dim AltriPixelInAltezza As Integer
    ''' <summary>
    ''' An empty string means no prefix is added to any client id.
    ''' </summary>
    Dim Padre As String
    Dim Titolo As String

#Region "Add di buttons e Menu"
    Public Sub AddButton(ByVal Item As MenuItem)
        AddButton(Item.JavaScript, Item.ClassName, Item.ButtonName, Item.Direzione)
    End Sub

    ''' <summary>
    ''' Entries are appended in list order, which is the row order rendered; a Nothing list throws
    ''' at the For Each.
    ''' </summary>
    Public Sub AddButton(ByVal Items As List(Of MenuItem))

        For Each Item As MenuItem In Items
            AddButton(Item.JavaScript, Item.ClassName, Item.ButtonName, Item.Direzione)
        Next

    End Sub

    ''' <summary>
    ''' Adds an entry of type "Button"; its script is later set verbatim as the row's Onclick. For
    ''' example, AddButton("Apri();", "Ico", "Apri") renders a row with a div of class Ico and the
    ''' label Apri.
    ''' </summary>
    Public Sub AddButton(ByVal JavaScript As String, ByVal ClassName As String, ByVal ButtonName As String, Optional ByVal Direzione As Direzione = Direzione.Destra)
        JavaScripts.Add(JavaScript)
        ClassNames.Add(ClassName)
        LinkType.Add("Button")
        ButtonNames.Add(ButtonName)
        If Direzione = Direzione.Destra Then
            Directios.Add("DX")
        Else
            Directios.Add("SX")
        End If
    End Sub

    ''' <summary>
    ''' Adds an entry of type "Menu" whose first argument is another cascade menu's id; hovering the
    ''' row calls CancellaFigli with this menu's id and that id. An empty id still produces a
    ''' CancellaFigli call, with an empty second argument.
    ''' </summary>
    Public Sub AddMenu(ByVal CascadeMenu As String, ByVal ClassName As String, ByVal ButtonName As String, Optional ByVal Direzione As Direzione = Direzione.Destra)
        JavaScripts.Add(CascadeMenu)
        LinkType.Add("Menu")
        ClassNames.Add(ClassName)
        ButtonNames.Add(ButtonName)
        If Direzione = Direzione.Destra Then
            Directios.Add("DX")
        Else
            Directios.Add("SX")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The lists are created here, so AddButton and AddMenu can only be used after construction;
    ''' Login is assigned before Utility is built from it.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ID As String, ByVal IdPadre As String, ByVal PadreScrollabileValue As Boolean, ByVal AlberoScrollabileValue As Boolean, ByVal TitoloValue As String, Optional ByVal AltriPixelInAltezzaValue As Integer = 0)
        Padre = IdPadre
        Titolo = TitoloValue
        IDUtilizzata = ID
        PadreScrollabile = PadreScrollabileValue
        AlberoScrollabile = AlberoScrollabileValue
        AltriPixelInAltezza = AltriPixelInAltezzaValue
        JavaScripts = New ArrayList
        ClassNames = New ArrayList
        ButtonNames = New ArrayList
        LinkType = New ArrayList
        Directios = New ArrayList
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "LinkToControl"
    ''' <summary>
    ''' Builds one call VisualizzaMenu(menuId, controlId, direction, parentScroll, treeScroll,
    ''' extraPixels, inWindow). With Padre "P", ID "M1", a control "Btn", Destra, both flags False,
    ''' 0 pixels and InWindow False, it yields
    ''' VisualizzaMenu('P_M1','P_Btn','DX',false,false,0,false);. Linking the same control twice
    ''' registers the call twice.
    ''' </summary>
    Public Sub LinkToControl(ByRef Controllo As HtmlControl, ByVal MouseButton As CascadeMenu.MouseButtons, ByVal Direzione As Direzione, Optional ByVal InWindow As Boolean = False)
        Try
            Dim DirectionS As String
            If Direzione = Direzione.Destra Then
                DirectionS = "DX"
            Else
                Direzione = Direzione.Sinistra
                DirectionS = "SX"
            End If
            ' Booleans are lowercased because ToString yields "True"/"False", which are not
            ' JavaScript literals.
            Dim PadreScroll As String = PadreScrollabile.ToString.ToLower
            Dim AlberoScroll As String = AlberoScrollabile.ToString.ToLower
            ' A Nothing control leaves everything unchanged.
            If Controllo IsNot Nothing Then
                If MouseButton = CascadeMenu.MouseButtons.LeftButton Then
                    If Padre <> "" Then
                        If Controllo.Attributes("OnClick") Is Nothing Then
                            Controllo.Attributes.Add("OnClick", "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");")
                        Else
                            ' An existing handler gets the call appended directly after its text,
                            ' with no separator inserted.
                            Controllo.Attributes("OnClick") &= "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");"
                        End If
                    Else
                        If Controllo.Attributes("OnClick") Is Nothing Then
                            Controllo.Attributes.Add("OnClick", "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");")
                        Else
                            Controllo.Attributes("OnClick") &= "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");"
                        End If
                    End If
                ElseIf MouseButton = CascadeMenu.MouseButtons.RightButton Then
                    If Padre <> "" Then
                        If Controllo.Attributes("OnContextMenu") Is Nothing Then
                            ' Returning false from oncontextmenu keeps the browser's own context
                            ' menu from opening over this one.
                            Controllo.Attributes.Add("OnContextMenu", "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & "); return false;")
                        Else
                            Controllo.Attributes("OnContextMenu") &= "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & "); return false;"
                        End If
                    Else
                        If Controllo.Attributes("OnContextMenu") Is Nothing Then
                            Controllo.Attributes.Add("OnContextMenu", "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & "); return false;")
                        Else
                            Controllo.Attributes("OnContextMenu") &= "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & "); return false;"
                        End If
                    End If
                End If
            End If
        Catch Err As Exception
            ' Any exception is logged under "PWNET" and swallowed, so the control keeps whatever
            ' attributes were set before the failure.
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Same logic as the HtmlControl overload, applied to WebControl attributes; the only
    ''' difference in output is two spaces before "return false;".
    ''' </summary>
    Public Sub LinkToControl(ByRef Controllo As WebControl, ByVal MouseButton As CascadeMenu.MouseButtons, ByVal Direzione As Direzione, Optional ByVal InWindow As Boolean = False)
        Try
            Dim DirectionS As String
            If Direzione = Direzione.Destra Then
                DirectionS = "DX"
            Else
                Direzione = Direzione.Sinistra
                DirectionS = "SX"
            End If
            Dim PadreScroll As String = PadreScrollabile.ToString.ToLower
            Dim AlberoScroll As String = AlberoScrollabile.ToString.ToLower
            If Controllo IsNot Nothing Then
                If MouseButton = CascadeMenu.MouseButtons.LeftButton Then
                    If Padre <> "" Then
                        If Controllo.Attributes("OnClick") Is Nothing Then
                            Controllo.Attributes.Add("OnClick", "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");")
                        Else
                            Controllo.Attributes("OnClick") &= "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");"
                        End If
                    Else
                        If Controllo.Attributes("OnClick") Is Nothing Then
                            Controllo.Attributes.Add("OnClick", "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");")
                        Else
                            Controllo.Attributes("OnClick") &= "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");"
                        End If
                    End If
                ElseIf MouseButton = CascadeMenu.MouseButtons.RightButton Then
                    If Padre <> "" Then
                        If Controllo.Attributes("OnContextMenu") Is Nothing Then
                            Controllo.Attributes.Add("OnContextMenu", "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");  return false;")
                        Else
                            Controllo.Attributes("OnContextMenu") &= "VisualizzaMenu('" & Padre & "_" & IDUtilizzata & "','" & Padre & "_" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");  return false;"
                        End If
                    Else
                        If Controllo.Attributes("OnContextMenu") Is Nothing Then
                            Controllo.Attributes.Add("OnContextMenu", "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");  return false;")
                        Else
                            Controllo.Attributes("OnContextMenu") &= "VisualizzaMenu('" & IDUtilizzata & "','" & Controllo.ID & "','" & DirectionS & "'," & PadreScroll & "," & AlberoScroll & "," & AltriPixelInAltezza & "," & InWindow.ToString.ToLower & ");  return false;"
                        End If
                    End If
                End If
            End If
        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Runs on each PreRender, so the rendered rows reflect every entry added up to that point; the
    ''' finished DIV is added to this control's own Controls.
    ''' </summary>
    Private Sub CascadeMenu_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            Dim NewDiv As New HtmlGenericControl("DIV")
            NewDiv.Attributes.Add("Class", "CascadeMenu")
            ' The stato, padre and figlio attributes start as "out" and empty; the mouse handlers
            ' below change stato on the client.
            NewDiv.Attributes.Add("stato", "out")
            NewDiv.Attributes.Add("padre", "")
            NewDiv.Attributes.Add("figlio", "")
            NewDiv.ID = IDUtilizzata
            If Padre <> "" Then
                ' Each handler calls CambiaStato first, then uses setTimeout to defer VisualStato
                ' by 500 ms; the doubled quotes are VB escapes that produce the inner JavaScript
                ' string.
                NewDiv.Attributes.Add("OnMouseOver", "CambiaStato('" & Padre & "_" & IDUtilizzata & "','in');setTimeout(""VisualStato('" & Padre & "_" & IDUtilizzata & "');"",500);")
                NewDiv.Attributes.Add("OnMouseOut", "CambiaStato('" & Padre & "_" & IDUtilizzata & "','out');setTimeout(""VisualStato('" & Padre & "_" & IDUtilizzata & "');"",500);")
            Else
                NewDiv.Attributes.Add("OnMouseOver", "CambiaStato('" & IDUtilizzata & "','in');setTimeout(""VisualStato('" & IDUtilizzata & "');"",500);")
                NewDiv.Attributes.Add("OnMouseOut", "CambiaStato('" & IDUtilizzata & "','out');setTimeout(""VisualStato('" & IDUtilizzata & "');"",500);")
            End If
            ' The outer table has zero padding and spacing, so each row's icon and text cells sit
            ' flush.
            Dim NewTable As New Table
            NewTable.CssClass = "TableCascadeMenu"
            NewTable.CellPadding = 0
            NewTable.CellSpacing = 0
            Dim NewRow As New TableRow
            NewRow.CssClass = "HeaderMenu"
            Dim NewCell As New TableCell
            NewCell.CssClass = "IconCell"
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.CssClass = "HeaderText"
            ' An empty title falls back to the header text "Elementi".
            If Titolo <> "" Then
                NewCell.Text = Titolo
            Else
                NewCell.Text = "Elementi"
            End If
            NewRow.Cells.Add(NewCell)
            NewTable.Rows.Add(NewRow)
            ' One row per entry, so zero entries render only the header row. Row IDs are
            ' IDUtilizzata & "-riga" & index, e.g. "M1-riga0", "M1-riga1".
            For i As Integer = 0 To JavaScripts.Count - 1
                NewRow = New TableRow
                NewRow.ID = IDUtilizzata & "-riga" & i
                NewCell = New TableCell
                NewCell.CssClass = "IconCell"
                Dim NewDiv2 As New HtmlGenericControl("div")
                ' The entry's ClassName goes on an empty div inside the icon cell, so the icon
                ' comes from that CSS class.
                NewDiv2.Attributes.Add("class", ClassNames(i))
                NewCell.Controls.Add(NewDiv2)
                NewRow.Cells.Add(NewCell)
                NewCell = New TableCell
                NewCell.CssClass = "TextCell"
                If Padre <> "" Then
                    ' With a parent, the menu id passed to CancellaFigli carries the same Padre
                    ' prefix as in LinkToControl, while the submenu id is passed only through
                    ' ValidateString.
                    If JavaScripts(i) <> "" AndAlso LinkType(i) = "Menu" Then
                        NewCell.Attributes.Add("OnMouseOver", "CancellaFigli('" & Padre & "_" & IDUtilizzata & "','" & Utility.ValidateString(CType(JavaScripts(i), String), TelnoVan.TelnoVan.MatchType.CascadeMenu) & "');")
                    ElseIf LinkType(i) = "Menu" Then
                        NewCell.Attributes.Add("OnMouseOver", "CancellaFigli('" & Padre & "_" & IDUtilizzata & "','');")
                    ElseIf LinkType(i) = "Button" Then
                        ' Button rows get their script on click instead of on hover, with no
                        ' CancellaFigli call.
                        NewCell.Attributes.Add("Onclick", JavaScripts(i))
                    End If
                Else
                    If JavaScripts(i) <> "" AndAlso LinkType(i) = "Menu" Then
                        NewCell.Attributes.Add("OnMouseOver", "CancellaFigli('" & IDUtilizzata & "','" & Utility.ValidateString(CType(JavaScripts(i), String), TelnoVan.TelnoVan.MatchType.CascadeMenu) & "');")
                    ElseIf LinkType(i) = "Menu" Then
                        NewCell.Attributes.Add("OnMouseOver", "CancellaFigli('" & IDUtilizzata & "','');")
                    ElseIf LinkType(i) = "Button" Then
                        NewCell.Attributes.Add("Onclick", JavaScripts(i))
                    End If
                End If
                ' The label sits in a full-width nested table, so the whole text cell area carries
                ' the row's handler.
                Dim ButtonTable As New Table
                ButtonTable.Width = Unit.Percentage(100)
                Dim ButtonRow As New TableRow
                Dim ButtonCell As New TableCell
                ButtonCell.Width = Unit.Percentage(100)
                ButtonCell.Text = ButtonNames(i)
                ButtonRow.Cells.Add(ButtonCell)
                ButtonTable.Rows.Add(ButtonRow)
                NewCell.Controls.Add(ButtonTable)
                NewRow.Cells.Add(NewCell)
                NewTable.Rows.Add(NewRow)
            Next
            NewDiv.Controls.Add(NewTable)
            Me.Controls.Add(NewDiv)
        Catch Err As Exception
            ' A failure anywhere in the build is logged and swallowed, and in that case the DIV is
            ' not added to Controls.
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub

End Class
