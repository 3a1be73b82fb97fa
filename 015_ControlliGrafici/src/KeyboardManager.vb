''' <summary>
''' Renders an inline script that registers one named keyboard mapping on the client, either for
''' function keys F2–F12 or for navigation and confirmation keys. A caller fills a
''' KeyboardButtonsListFunction or KeyboardButtonsListAction with the shared SetKey overloads, then
''' passes it to the matching constructor, which also records the list kind. At PreRender the stored
''' structure is serialized into an object literal and passed to FunctionKeyGroupList.set or
''' ActionKeyGroupList.set under the list name, and then that name is activated. Only the structure
''' chosen by the constructor is read; the other stays at its default.
''' </summary>
Public Class KeyboardManager
    Inherits System.Web.UI.Control

    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin

#Region "Strutture"
    ''' <summary>
    ''' Each field holds the ID string mapped to that key; a key never set stays Nothing and is
    ''' emitted as an empty string. F1 has no slot.
    ''' </summary>
    Public Structure KeyboardButtonsListFunction
        Dim Active As Boolean
        Dim F2Key As String
        Dim F3Key As String
        Dim F4Key As String
        Dim F5Key As String
        Dim F6Key As String
        Dim F7Key As String
        Dim F8Key As String
        Dim F9Key As String
        Dim F10Key As String
        Dim F11Key As String
        Dim F12Key As String
    End Structure

    ''' <summary>
    ''' Same scheme as the function list, for navigation and confirmation keys.
    ''' </summary>
    Public Structure KeyboardButtonsListAction
        Dim Active As Boolean
        Dim EnterKey As String
        Dim PageUpKey As String
        Dim PageDownKey As String
        Dim YesKey As String
        Dim NoKey As String
        Dim ArrowUpKey As String
        Dim ArrowDownKey As String
        Dim StartKey As String
        Dim EndKey As String
    End Structure
#End Region

#Region "Enum"
    ''' <summary>
    ''' Values match the F-key number, so F7Key is 7; None (0) matches no Case in SetKey and leaves
    ''' the list untouched.
    ''' </summary>
    Public Enum KeyboardButtonsFunction As Integer
        None = 0
        F2Key = 2
        F3Key = 3
        F4Key = 4
        F5Key = 5
        F6Key = 6
        F7Key = 7
        F8Key = 8
        F9Key = 9
        F10Key = 10
        F11Key = 11
        F12Key = 12
    End Enum

    ''' <summary>
    ''' Numbered 13 to 21, after the function range, so the two enums share no value other than
    ''' None.
    ''' </summary>
    Public Enum KeyboardButtonsAction As Integer
        None = 0
        EnterKey = 13
        PageUpKey = 14
        PageDownKey = 15
        YesKey = 16
        NoKey = 17
        ArrowUpKey = 18
        ArrowDownKey = 19
        StartKey = 20
        EndKey = 21
    End Enum

    ''' <summary>
    ''' Set by the constructor and read in PreRender to pick which structure to serialize and which
    ''' client functions to call.
    ''' </summary>
    Private Enum ListType
        [Function] = 0
        Action = 1
    End Enum
#End Region

#Region "Set"
    ''' <summary>
    ''' KeyList is ByRef because the structure is a value type; with ByVal the assignment would
    ''' change only a local copy. Shared, so a list can be filled before any control exists. Setting
    ''' the same key twice keeps the last ID.
    ''' </summary>
    Public Shared Sub SetKey(ByVal Key As KeyboardButtonsFunction, ByVal ID As String, ByRef KeyList As KeyboardButtonsListFunction)
        Select Case Key
            Case KeyboardButtonsFunction.F2Key
                KeyList.F2Key = ID
            Case KeyboardButtonsFunction.F3Key
                KeyList.F3Key = ID
            Case KeyboardButtonsFunction.F4Key
                KeyList.F4Key = ID
            Case KeyboardButtonsFunction.F5Key
                KeyList.F5Key = ID
            Case KeyboardButtonsFunction.F6Key
                KeyList.F6Key = ID
            Case KeyboardButtonsFunction.F7Key
                KeyList.F7Key = ID
            Case KeyboardButtonsFunction.F8Key
                KeyList.F8Key = ID
            Case KeyboardButtonsFunction.F9Key
                KeyList.F9Key = ID
            Case KeyboardButtonsFunction.F10Key
                KeyList.F10Key = ID
            Case KeyboardButtonsFunction.F11Key
                KeyList.F11Key = ID
            Case KeyboardButtonsFunction.F12Key
                KeyList.F12Key = ID
        End Select
    End Sub

    ''' <summary>
    ''' Action-key counterpart; an enum value outside the listed cases, including None, falls
    ''' through without changing KeyList.
    ''' </summary>
    Public Shared Sub SetKey(ByVal Key As KeyboardButtonsAction, ByVal ID As String, ByRef KeyList As KeyboardButtonsListAction)
        Select Case Key
            Case KeyboardButtonsAction.EnterKey
                KeyList.EnterKey = ID
            Case KeyboardButtonsAction.PageDownKey
                KeyList.PageDownKey = ID
            Case KeyboardButtonsAction.PageUpKey
                KeyList.PageUpKey = ID
            Case KeyboardButtonsAction.YesKey
                KeyList.YesKey = ID
            Case KeyboardButtonsAction.NoKey
                KeyList.NoKey = ID
            Case KeyboardButtonsAction.ArrowUpKey
                KeyList.ArrowUpKey = ID
            Case KeyboardButtonsAction.ArrowDownKey
                KeyList.ArrowDownKey = ID
            Case KeyboardButtonsAction.StartKey
                KeyList.StartKey = ID
            Case KeyboardButtonsAction.EndKey
                KeyList.EndKey = ID

        End Select
    End Sub
#End Region

    Private ListaTastiFunzione As KeyboardButtonsListFunction
    Private ListaTastiAzione As KeyboardButtonsListAction
    Private ListaNome As String
    Private TipoLista As ListType

    ''' <summary>
    ''' The structure is copied on the way in, so SetKey calls made on the caller's variable after
    ''' construction are not seen by this control.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal KeyList As KeyboardButtonsListFunction, ByVal ListName As String)
        MyBase.New()

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaTastiFunzione = KeyList
        ListaNome = ListName
        TipoLista = ListType.Function
    End Sub

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal KeyList As KeyboardButtonsListAction, ByVal ListName As String)
        MyBase.New()

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaTastiAzione = KeyList
        ListaNome = ListName
        TipoLista = ListType.Action
    End Sub

    Private Sub Manager_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Any exception is logged through Utility, and the control then renders without a script.
        Try
            'Qualora si renda necessario,da questo punto è possibile aggiungere ulteriori tipi di tastiere configurando le strutture 
            Dim ScriptTag As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            If TipoLista = ListType.Function Then
                'Tastiera dei bottoni function (F1, ..., F10, ..., F12, ...)
                Dim ListaJS As String = "{"

                ' Nothing fields concatenate as empty strings, e.g. with only F5Key = "btnSave"
                ' the literal is {'F2Key':'',...,'F5Key':'btnSave',...,'F12Key':''}.
                ListaJS &= "'F2Key':'" & ListaTastiFunzione.F2Key & "',"
                ListaJS &= "'F3Key':'" & ListaTastiFunzione.F3Key & "',"
                ListaJS &= "'F4Key':'" & ListaTastiFunzione.F4Key & "',"
                ListaJS &= "'F5Key':'" & ListaTastiFunzione.F5Key & "',"
                ListaJS &= "'F6Key':'" & ListaTastiFunzione.F6Key & "',"
                ListaJS &= "'F7Key':'" & ListaTastiFunzione.F7Key & "',"
                ListaJS &= "'F8Key':'" & ListaTastiFunzione.F8Key & "',"
                ListaJS &= "'F9Key':'" & ListaTastiFunzione.F9Key & "',"
                ListaJS &= "'F10Key':'" & ListaTastiFunzione.F10Key & "',"
                ListaJS &= "'F11Key':'" & ListaTastiFunzione.F11Key & "',"
                ' The last entry has no trailing comma, so the closing brace follows it directly.
                ListaJS &= "'F12Key':'" & ListaTastiFunzione.F12Key & "'"

                ListaJS &= "}"

                ' With list name "Main" the tag holds
                ' FunctionKeyGroupList.set('Main',$H({...}));ActivateFunctionKeyList('Main'); so
                ' the list is stored before it is activated by the same name.
                ScriptTag.InnerHtml = "FunctionKeyGroupList.set('" & ListaNome & "',$H(" & ListaJS & "));" &
                                      "ActivateFunctionKeyList('" & ListaNome & "');"
            ElseIf TipoLista = ListType.Action Then
                'Tastiera di bottoni azione (freccie, pagine, enter, conferme...)
                Dim ListaJS As String = "{"

                ListaJS &= "'ArrowUpKey':'" & ListaTastiAzione.ArrowUpKey & "',"
                ListaJS &= "'ArrowDownKey':'" & ListaTastiAzione.ArrowDownKey & "',"
                ListaJS &= "'PageUpKey':'" & ListaTastiAzione.PageUpKey & "',"
                ListaJS &= "'PageDownKey':'" & ListaTastiAzione.PageDownKey & "',"
                ListaJS &= "'EnterKey':'" & ListaTastiAzione.EnterKey & "',"
                ListaJS &= "'YesKey':'" & ListaTastiAzione.YesKey & "',"
                ListaJS &= "'NoKey':'" & ListaTastiAzione.NoKey & "',"
                ListaJS &= "'EndKey':'" & ListaTastiAzione.EndKey & "',"
                ListaJS &= "'StartKey':'" & ListaTastiAzione.StartKey & "'"

                ListaJS &= "}"
                ' Same two-step pattern for action lists: store under ListaNome, then activate
                ' that name.
                ScriptTag.InnerHtml = "ActionKeyGroupList.set('" & ListaNome & "',$H(" & ListaJS & "));" &
                                      "ActivateActionKeyList('" & ListaNome & "');"
            End If
            ' Added during PreRender, so the script becomes a child of this control and renders at
            ' the control's position in the page.
            Me.Controls.Add(ScriptTag)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

End Class
