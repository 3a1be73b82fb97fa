' Builds a web toolbar server control. Callers queue buttons through AddButton, and at pre-render
' the control turns the queued items into a table holding a ul of li entries, each with an icon, a
' label and optionally a function-key button. Items that carry an option list also get a hidden
' div of anchors and a startup script that binds a click-opened popup to the item. Function keys
' collected during rendering are then either handed to a KeyboardManager control or emitted as
' SostituisciFunctionKey calls, depending on the mode given to the constructor.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' Failures inside the Try blocks of the constructor, rendering and AddButton are caught and passed
''' to Utility.LogRecord tagged "PWNET" instead of reaching the page; a rendering failure keeps
''' whatever controls were already added.
''' </summary>
Public Class ToolBar
    Inherits Control

#Region "Inner Class"
    ''' <summary>
    ''' One queued button; JavaScripts becomes its click handler only when ListaOpzioni is Nothing
    ''' or empty, otherwise clicking the item opens its option popup instead.
    ''' </summary>
    Public Class ToolItem
        Public ClassName As String      'Nome della classe del bottone
        Public ButtonName As String     'Testo del Bottone
        ''' <summary>
        ''' Rendered as the tooltip of the item's table; the string-based AddButton never sets it,
        ''' so it is filled only when callers pass a ready ToolItem.
        ''' </summary>
        Public Directios As String      'Messaggio che appare quando il mouse passa sopra il bottone
        Public JavaScripts As String    'Java Script da eseguire al click
        Public ControlKey As KeyboardManager.KeyboardButtonsFunction 'Tasti di controllo
        ''' <summary>
        ''' Each element must be an OpzioniToolItem, because rendering iterates the list with that
        ''' type.
        ''' </summary>
        Public ListaOpzioni As ArrayList
    End Class

    ''' <summary>
    ''' Chooses what PreRender does with the collected function keys: Attiva adds a KeyboardManager
    ''' control, Aggiungi emits SostituisciFunctionKey script calls, NonAttivare does neither.
    ''' </summary>
    Public Enum AttivaStutturaTastiFunzione

        Attiva
        Aggiungi
        NonAttivare
    End Enum

    Public Structure OpzioniToolItem
        Public Icona As String
        Public Descrizione As String
        Public JavaScripts As String
    End Structure
#End Region

#Region "Enum:erazioni"
    ''' <summary>
    ''' Maps one-to-one onto the CSS class of the outer table; function-key buttons appear only with
    ''' Standard and StandardSmall.
    ''' </summary>
    Enum ToolbarStyle
        Standard
        Orange
        Yellow
        StandardSmall
    End Enum
#End Region

#Region " Dichiarazione Variabili"
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private StileToolbar As ToolbarStyle
    Private IDToolBar As String
    Private Etichetta As Object
    Private PadreScrollabile As Boolean
    ''' <summary>
    ''' Starts as Nothing in the constructor, is passed to KeyboardManager.SetKey for each rendered
    ''' key, and is read again at the end of PreRender.
    ''' </summary>
    Private ListaTastiera As KeyboardManager.KeyboardButtonsListFunction
    Private AttivaTastiFunzioni As AttivaStutturaTastiFunzione
    ''' <summary>
    ''' Holds ToolItem objects in insertion order, which is the on-screen order; Nothing entries are
    ''' skipped when rendering.
    ''' </summary>
    Private ListaToolItem As ArrayList

#End Region

#Region "Proprietà"
    Public Property Style() As ToolbarStyle
        Get
            Return StileToolbar
        End Get

        Set(ByVal Value As ToolbarStyle)
            StileToolbar = Value
        End Set
    End Property

    ''' <summary>
    ''' Shown in the right-hand cell of the toolbar; the value is passed to Controls.Add, so it has
    ''' to be a Control.
    ''' </summary>
    Public Property Caption() As Object
        Get
            Return Etichetta
        End Get
        Set(ByVal Value As Object)
            Etichetta = Value
        End Set
    End Property
#End Region

#Region "Metodi Sottoclasse"
    ''' <summary>
    ''' Me.ID is set from IDValue, and every generated child ID (li, option div, key button) is
    ''' built from it, so it should be unique on the page; Style defaults to Standard and can be
    ''' changed before PreRender.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IDValue As String, ByVal PadreScrollabileValue As Boolean, _
                   Optional ByVal AttivaTastiFunzioniValue As AttivaStutturaTastiFunzione = AttivaStutturaTastiFunzione.Attiva)
        MyBase.new()
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            IDToolBar = IDValue
            Me.ID = IDToolBar
            StileToolbar = ToolbarStyle.Standard
            PadreScrollabile = PadreScrollabileValue
            ListaTastiera = Nothing
            AttivaTastiFunzioni = AttivaTastiFunzioniValue
            ListaToolItem = New ArrayList
        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Builds all markup from ListaToolItem at pre-render, so every AddButton, Style and Caption
    ''' change must happen before this event.
    ''' </summary>
    Private Sub ToolBar_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Try
            Dim TabellaToolbar As New Table
            Select Case StileToolbar
                Case ToolbarStyle.Standard
                    TabellaToolbar.CssClass = "ToolBar"
                Case ToolbarStyle.Orange
                    TabellaToolbar.CssClass = "ToolBarOrange"
                Case ToolbarStyle.Yellow
                    TabellaToolbar.CssClass = "ToolBarYellow"
                Case ToolbarStyle.StandardSmall
                    TabellaToolbar.CssClass = "ToolBarSmall"
            End Select

            TabellaToolbar.CellSpacing = 0
            TabellaToolbar.CellPadding = 0
            Dim RigaToolBar As New TableRow
            Dim Cella As New TableCell

            'InizializzazioneScroll
            Dim ListaOpzioni As New ArrayList
            'Genero la Toolbar
            Dim ToolBarElement As New HtmlGenericControl("ul")

            ' Counts only non-null items, so IDs stay consecutive: with items A, Nothing, B and
            ' IDToolBar "tb", A gets li "tb0" and B gets "tb1".
            Dim IndiceToolBarElement As Integer = 0
            For Each ToolItem As ToolItem In ListaToolItem
                If ToolItem Is Nothing Then
                    Continue For
                End If


                'Toolbar Element (Icona+Bottone+Tasto)
                Dim ToolBarItem As New HtmlGenericControl("li")
                ToolBarItem.ID = Me.IDToolBar & IndiceToolBarElement

                'Icona-Bottone
                Dim TabellaToolItem As New Table
                'Icona
                If ToolItem.ListaOpzioni IsNot Nothing AndAlso ToolItem.ListaOpzioni.Count > 0 Then
                    TabellaToolItem.CssClass = "ToolBarElement tool-baseperitem"
                Else
                    TabellaToolItem.CssClass = "ToolBarElement"
                End If

                TabellaToolItem.CellPadding = 1
                TabellaToolItem.ToolTip = ToolItem.Directios
                Dim RigaToolItem As New TableRow
                Dim CellaToolItem As New TableCell
                Dim Icona As New HtmlGenericControl("div")
                Icona.Attributes.Add("class", ToolItem.ClassName + " tool-baseperitem")
                If ToolItem.ListaOpzioni Is Nothing OrElse ToolItem.ListaOpzioni.Count = 0 Then
                    Icona.Attributes.Add("onclick", ToolItem.JavaScripts)
                End If
                CellaToolItem.Controls.Add(Icona)
                RigaToolItem.Cells.Add(CellaToolItem)
                'Descrizione Bottone
                CellaToolItem = New TableCell
                CellaToolItem.Text = ToolItem.ButtonName
                If ToolItem.ListaOpzioni Is Nothing OrElse ToolItem.ListaOpzioni.Count = 0 Then
                    CellaToolItem.Attributes.Add("onclick", ToolItem.JavaScripts)
                End If
                RigaToolItem.Cells.Add(CellaToolItem)

                'Genero il tasto funzione
                'Genero il tasto
                If (StileToolbar = ToolbarStyle.Standard OrElse StileToolbar = ToolbarStyle.StandardSmall) AndAlso Not ToolItem.ControlKey = 0 Then
                    CellaToolItem = New TableCell
                    CellaToolItem.CssClass = "CellaF"
                    Dim BottoneTasto As New HtmlInputButton
                    BottoneTasto.Attributes.Add("class", "TastoF")
                    BottoneTasto.ID = Me.ID & "_Tasto" & IndiceToolBarElement
                    If ToolItem.ListaOpzioni Is Nothing OrElse ToolItem.ListaOpzioni.Count = 0 Then
                        CellaToolItem.Attributes.Add("onclick", ToolItem.JavaScripts)
                    End If
                    BottoneTasto.Value = "[" & ToolItem.ControlKey.ToString.Replace("Key", "") & "]"
                    CellaToolItem.Controls.Add(BottoneTasto)
                    ' Registers the ClientID-based id, since it is looked up in the browser; the
                    ' button's own ID uses Me.ID with the same suffix.
                    KeyboardManager.SetKey(ToolItem.ControlKey, Me.ClientID + "_Tasto" & IndiceToolBarElement, ListaTastiera)
                    RigaToolItem.Cells.Add(CellaToolItem)
                End If
                TabellaToolItem.Rows.Add(RigaToolItem)

                'Genero la DIV contenitore della lista delle opzioni
                If ToolItem.ListaOpzioni IsNot Nothing AndAlso ToolItem.ListaOpzioni.Count > 0 Then
                    Dim UL As New HtmlGenericControl("DIV")
                    UL.ID = IDToolBar & IndiceToolBarElement & "-opzioni"
                    UL.Attributes.Add("class", "toolbar-options")
                    UL.Attributes.Add("style", "display: none")
                    For Each Riga As OpzioniToolItem In ToolItem.ListaOpzioni
                        Dim Opzione As New HtmlAnchor
                        ' Each option becomes an anchor wrapping an Icon built from the option's
                        ' description and icon name, with the option's script as its onclick.
                        Dim IconaOpzione As New Icon(Login, Riga.Descrizione, "", Riga.Icona)

                        Opzione.Controls.Add(IconaOpzione)
                        Opzione.Attributes.Add("onclick", Riga.JavaScripts)
                        UL.Controls.Add(Opzione)
                    Next
                    ' Remembers the index so the startup script can bind a popup to this item.
                    ListaOpzioni.Add(IndiceToolBarElement)
                    ' Added to the control directly, before the toolbar table, so option divs come
                    ' ahead of the table in the output.
                    Me.Controls.Add(UL)
                End If

                ToolBarItem.Controls.Add(TabellaToolItem)
                ToolBarElement.Controls.Add(ToolBarItem)

                IndiceToolBarElement += 1
            Next
            Cella.Controls.Add(ToolBarElement)
            RigaToolBar.Cells.Add(Cella)

            ' The second cell holds the caption, right-aligned; it is added even when Caption is
            ' Nothing, so the row always has two cells.
            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            If Me.Etichetta IsNot Nothing Then
                Cella.Controls.Add(Me.Etichetta)
            End If
            RigaToolBar.Cells.Add(Cella)

            TabellaToolbar.Rows.Add(RigaToolBar)
            Me.Controls.Add(TabellaToolbar)

            ' A script is emitted only when at least one item has options.
            If ListaOpzioni IsNot Nothing AndAlso ListaOpzioni.Count > 0 Then
                Dim ScrollScript As New HtmlGenericControl("SCRIPT")
                ScrollScript.InnerHtml = "j(document).ready(function(j) {"

                With ScrollScript
                    ' Cancels the anchors' default navigation so only their onclick scripts run.
                    .InnerHtml += " j('.toolbar-options a').on('click', function( event ) {"
                    .InnerHtml += " event.preventDefault();"
                    .InnerHtml += " });"
                End With

                ' For index 2 and ClientID "tb" this binds "#tb2" to content "#tb2-opzioni",
                ' opened on click below the item and hidden after an option is clicked;
                ' toolbarItemClick re-fires a click on the item.
                For Each Key As String In ListaOpzioni
                    With ScrollScript
                        .InnerHtml += " j('#" + Me.ClientID + Key + "')"
                        .InnerHtml += " .toolbar({content: '#" + Me.ClientID + Key + "-opzioni', position: 'bottom', event: 'click', hideOnClick: true})"
                        .InnerHtml += " .on('toolbarItemClick', function(e) { j(this).trigger('click');});"
                    End With
                Next

                With ScrollScript
                    .InnerHtml += " });"
                    Me.Controls.Add(ScrollScript)
                End With
            End If
            ' Runs after the item loop because ListaTastiera is only filled there.
            If AttivaTastiFunzioni = AttivaStutturaTastiFunzione.Attiva Then
                Dim ControllerTastiFunzione As New KeyboardManager(Login, ListaTastiera, IDToolBar)
                Me.Controls.Add(ControllerTastiFunzione)
            ElseIf AttivaTastiFunzioni = AttivaStutturaTastiFunzione.Aggiungi Then
                Dim ScriptTastiFunzione As New HtmlGenericControl("SCRIPT")
                ' Each non-null function-key entry yields one SostituisciFunctionKey call with the
                ' key name and its stored value.
                If ListaTastiera.F2Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F2Key','" & ListaTastiera.F2Key & "');"
                End If
                If ListaTastiera.F3Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F3Key','" & ListaTastiera.F3Key & "');"
                End If
                If ListaTastiera.F4Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F4Key','" & ListaTastiera.F4Key & "');"
                End If
                If ListaTastiera.F5Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F5Key','" & ListaTastiera.F5Key & "');"
                End If
                If ListaTastiera.F6Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F6Key','" & ListaTastiera.F6Key & "');"
                End If
                If ListaTastiera.F7Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F7Key','" & ListaTastiera.F7Key & "');"
                End If
                If ListaTastiera.F8Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F8Key','" & ListaTastiera.F8Key & "');"
                End If
                If ListaTastiera.F9Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F9Key','" & ListaTastiera.F9Key & "');"
                End If
                If ListaTastiera.F10Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F10Key','" & ListaTastiera.F10Key & "');"
                End If
                If ListaTastiera.F11Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F11Key','" & ListaTastiera.F11Key & "');"
                End If
                If ListaTastiera.F12Key IsNot Nothing Then
                    ScriptTastiFunzione.InnerHtml += "SostituisciFunctionKey('F12Key','" & ListaTastiera.F12Key & "');"
                End If
                Me.Controls.Add(ScriptTastiFunzione)
            End If
        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
        End Try
    End Sub
#End Region

#Region "Metodi"
    ''' <summary>
    ''' Wraps the arguments in a new ToolItem and queues it without a tooltip; with no option list,
    ''' the icon and label carry JavaScript as their onclick.
    ''' </summary>
    Public Sub AddButton(ByVal JavaScript As String, ByVal ClassName As String, ByVal ButtonName As String, _
        Optional ByVal ControlKey As KeyboardManager.KeyboardButtonsFunction = KeyboardManager.KeyboardButtonsFunction.None, Optional ByVal ListaOpzioniToolItem As ArrayList = Nothing)
        Try
            Dim Tmp As New ToolItem
            Tmp.ClassName = ClassName
            Tmp.ButtonName = ButtonName
            Tmp.JavaScripts = JavaScript
            Tmp.ControlKey = ControlKey
            Tmp.ListaOpzioni = ListaOpzioniToolItem
            Me.ListaToolItem.Add(Tmp)
        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
        End Try
    End Sub

    ''' <summary>Aggiunge un bottone su una ToolBar diversa dallo standard</summary>
    Public Sub AddButton(ByVal Item As ToolItem)
        Try
            If Item IsNot Nothing Then
                Me.ListaToolItem.Add(Item)
            End If
        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
        End Try
    End Sub
#End Region

End Class
