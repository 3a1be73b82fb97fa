' Builds mobile-layout pieces from plain HTML controls: a toolbar with back button, title and menu
' button; menu entries that run script after a short delay; and clickable icon tiles. The toolbar
' and menu entry build their markup in the PreRender handler from properties set before then. The
' icon builds its markup in the constructor and only attaches it at PreRender, so children added
' through AggiungiControllo still render. The toolbar's menu button and inline script both pass
' IDContainer to client functions. Errors are swallowed or, in the icon, logged.
Option Explicit On
Option Infer On
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Public Class ToolBar_Mobile
	Inherits Control
	Private Login As TelnoVan.TelnoVan.StrutturaLogin

	Private TitleValue As String
	Private IDContainerValue As String
	Private BackLinkValue As String
	Public Property Title() As String
		Get
			Return TitleValue
		End Get
		Set(ByVal value As String)
			TitleValue = value
		End Set
	End Property

	Public Property IDContainer() As String
		Get
			Return IDContainerValue
		End Get
		Set(ByVal value As String)
			IDContainerValue = value
		End Set
	End Property
	Public Property BackLink() As String
		Get
			Return BackLinkValue
		End Get
		Set(ByVal value As String)
			BackLinkValue = value
		End Set
	End Property

	Sub New(ByVal TitleVal As String, ByVal IDContainerVal As String)
		Try
			Title = TitleVal
			IDContainer = IDContainerVal
		Catch ex As Exception

		End Try
	End Sub
	Private Sub ToolBar_Mobile_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
		Try


			Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
			Container.Attributes.Add("class", "ToolBar_Mobile")

			Dim btnBack As New System.Web.UI.HtmlControls.HtmlInputButton
			' With no BackLink the button is still rendered, only with the ActionBackVuoto class
			' and no click handler.
			If BackLink <> "" Then
				btnBack.Attributes.Add("class", "ActionBack")
				btnBack.Attributes.Add("onclick", BackLink)
			Else
				btnBack.Attributes.Add("class", "ActionBackVuoto")
			End If
			Container.Controls.Add(btnBack)

			Dim divTitle As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
			divTitle.Attributes.Add("class", "Title")
			' Title is inserted as raw HTML, not encoded.
			divTitle.InnerHtml = Title
			Container.Controls.Add(divTitle)

			Dim btnMenu As New System.Web.UI.HtmlControls.HtmlInputButton
			btnMenu.Attributes.Add("class", "ActionButton")
			btnMenu.Attributes.Add("onclick", "AzioniMenuToolBarMobile('" & IDContainer & "');")

			Container.Controls.Add(btnMenu)

			Me.Controls.Add(Container)

			Dim script As New HtmlGenericControl("script")
			' The script is emitted inline right after the toolbar markup and calls
			' NascondiMenuToolBarMobile for the container.
			script.InnerHtml = "NascondiMenuToolBarMobile('" & IDContainer & "');"

			Me.Controls.Add(script)

		Catch ex As Exception

		End Try
	End Sub
End Class

Public Class ToolBar_Mobile_VoceMenu
	Inherits Control
	Private Login As TelnoVan.TelnoVan.StrutturaLogin

	Private DescrizioneValue As String
	Private JavaScriptValue As String
	Public Property Descrizione() As String
		Get
			Return DescrizioneValue
		End Get
		Set(ByVal value As String)
			DescrizioneValue = value
		End Set
	End Property
	Public Property JavaScript() As String
		Get
			Return JavaScriptValue
		End Get
		Set(ByVal value As String)
			JavaScriptValue = value
		End Set
	End Property

	Sub New()
		Try

		Catch ex As Exception

		End Try
	End Sub
	Private Sub ToolBar_Mobile_VoceMenu_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
		Try
			Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
			Container.Attributes.Add("class", "ToolBar_Mobile_VoceMenu")
			Container.InnerHtml = Descrizione
			' Single quotes in JavaScript are escaped so the code survives inside the quoted
			' setTimeout string: alert('x') becomes setTimeout('alert(\'x\')',300). A Nothing
			' JavaScript makes Replace throw, and the swallowed exception leaves the item
			' unrendered.
			Container.Attributes.Add("onclick", "setTimeout('" & JavaScript.Replace("'", "\'") & "',300);")
			Me.Controls.Add(Container)
		Catch ex As Exception

		End Try
	End Sub
End Class

Public Class Icon_Mobile
	Inherits Control
	Private Utility As TelnoVan.TelnoVan
	Private Login As TelnoVan.TelnoVan.StrutturaLogin

	Private Controllo As System.Web.UI.HtmlControls.HtmlGenericControl
	Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal Text As String, ByVal JavaScript As String, Optional ByVal Icon As String = "PWNET")
		Login = LoginValue
		' Utility is created outside the Try so it exists when the Catch logs through it.
		Utility = New TelnoVan.TelnoVan(Login)
		Try
			Controllo = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
			Controllo.Attributes.Add("Class", "MobileIcon")

			Dim ControlloIcon As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
			' Icon is appended to the class list, so the default gives the classes Icon and PWNET.
			ControlloIcon.Attributes.Add("Class", "Icon " & Icon)
			ControlloIcon.InnerHtml = "&nbsp;"
			Controllo.Controls.Add(ControlloIcon)

			Dim ControlloText As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
			ControlloText.Attributes.Add("Class", "Text")
			ControlloText.InnerHtml = Text & "&nbsp;"
			Controllo.Controls.Add(ControlloText)

			Controllo.Attributes.Add("OnClick", JavaScript)
		Catch ex As Exception
			Utility.LogRecord(ex, "PWNET")
		End Try
	End Sub
	Public Sub AggiungiControllo(ByVal Oggetto As System.Web.UI.Control)
		Try
			' Appends after the icon and text divs. Because Controllo is attached to the page only
			' at PreRender, every call made before rendering shows up in the output.
			Controllo.Controls.Add(Oggetto)
		Catch ex As Exception
			Utility.LogRecord(ex, "PWNET")
		End Try
	End Sub
	Private Sub Icon_Mobile_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
		Me.Controls.Add(Controllo)
	End Sub
End Class
