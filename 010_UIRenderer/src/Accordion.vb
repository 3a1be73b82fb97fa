' Builds a collapsible accordion out of ASP.NET web controls. Accordion keeps the tabs created
' through AddTab and adds them as its children. Before rendering it ensures it has the "Accordion"
' CSS class, and it writes its vertical alignment as a data-align attribute. Each tab, when
' building its children, moves any controls it already holds into an inner "TopicData" panel and
' puts a checkbox and a matching label in front of them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Collections.Generic

Public Class Accordion
    Inherits Panel

    Enum AccordionState
        None
        Ok
        Warn
        Err
    End Enum

    Enum AccordionInfoStyle
        None
        Notification
        Info
        Text
        State
    End Enum

    Public InfoStyle As AccordionInfoStyle = AccordionInfoStyle.None

    Public Property VerticalAlign As VerticalAlign = VerticalAlign.Top

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ContainerPadreID As String, ByVal ID As String)
        MyBase.New()
        Me.ID = ID
    End Sub

    Public ReadOnly Tabs As New List(Of AccordionTab)

    Public Function AddTab(ByVal Id As String, ByVal Nome As String, Optional ByVal InfoStr As String = Nothing,
                           Optional ByVal InfoSt As AccordionState = AccordionState.None) As AccordionTab
        ' Tabs made here always start open. The tab is returned so the caller can add content
        ' before the child controls are built.
        Dim NewTab As New AccordionTab(Me, Id, Nome, InfoStr, InfoSt, False)
        Tabs.Add(NewTab)
        Return NewTab
    End Function

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)

        ' Splitting on spaces and matching whole names keeps repeated PreRenders from appending
        ' the class twice. "Box Accordion" stays as it is, while "AccordionWide" gains "
        ' Accordion".
        If Array.IndexOf(Me.CssClass.Split(" "c), "Accordion") < 0 Then Me.CssClass &= " Accordion"
    End Sub

    Protected Overrides Sub CreateChildControls()
        ' Clearing first means that calling this again still adds each tab only once.
        Controls.Clear()

        For Each tab As AccordionTab In Tabs
            Me.Controls.Add(tab)
        Next

        ChildControlsCreated = True
    End Sub

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        ' The default Top is written as data-align="top".
        writer.AddAttribute("data-align", VerticalAlign.ToString.ToLower)
        MyBase.AddAttributesToRender(writer)
    End Sub

End Class

Public Class AccordionTab
    Inherits WebControl

    Public TabName As String = ""
    Private ParentAcc As Accordion = Nothing
    Public Info As String = Nothing
    Public InfoState As Accordion.AccordionState = Accordion.AccordionState.None
    Public Closed As Boolean = False
    Public AutoCloseIfEmpty As Boolean = True

    Public Sub New(ByVal ParentAccordion As Accordion, ByVal Id As String)
        MyBase.New()
        ParentAcc = ParentAccordion

        Me.ID = Id

    End Sub

    ''' <summary>
    ''' Rendering only the contents leaves out the tab's own wrapper tag.
    ''' </summary>
    Protected Overrides Sub Render(writer As HtmlTextWriter)

        RenderContents(writer)
    End Sub

    Public Sub New(ByVal ParentAccordion As Accordion, ByVal Id As String, ByVal Nome As String, Optional ByVal InfoStr As String = Nothing,
                   Optional ByVal InfoSt As Accordion.AccordionState = Accordion.AccordionState.None, Optional ByVal Close As Boolean = False)
        MyBase.New()
        ParentAcc = ParentAccordion

        TabName = Nome
        Info = InfoStr
        InfoState = InfoSt
        Me.ID = Id
        Closed = Close

    End Sub

    Protected Overrides Sub CreateChildControls()

        ' Existing children are copied before Clear so that content added by the caller is kept
        ' and moved into the panel.
        Dim Contents As New List(Of Control)
        For Each c As Control In Controls
            Contents.Add(c)
        Next
        Controls.Clear()

        Dim Check As New HtmlInputCheckBox
        Check.ID = "Check_" & ID
        Check.Name = TabName
        ' With the defaults (not Closed, AutoCloseIfEmpty True), a tab with no content starts
        ' checked.
        Check.Checked = (Closed) OrElse
            (AutoCloseIfEmpty AndAlso Contents.Count = 0)
        Controls.Add(Check)

        Dim Label As New HtmlGenericControl("label")
        Label.Attributes.Add("for", Check.ClientID)
        Label.InnerText = TabName
        Controls.Add(Label)

        Dim Panel As New Panel
        Panel.CssClass = "TopicData"
        Panel.ID = "Panel_" & ID
        For Each c As Control In Contents
            Panel.Controls.Add(c)
        Next
        Controls.Add(Panel)

        ChildControlsCreated = True
    End Sub

End Class
