' Renders a pw-option-group element whose children are the options or nested groups in Items. Its
' label, state flags and accent colour are written as attributes on the tag. Options flattens
' nested groups so that PWDropDown can match selected values at any depth. Rendering goes through
' a whitespace-stripping writer, so the group's markup is emitted without line breaks or
' indentation.
Option Explicit On
Option Infer Off
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class PWDropDownGroup
	Inherits WebControl
	Implements IPWDropDownOption

	Public Property Text As String Implements IPWDropDownOption.Text
	Public Property Disabled As Boolean Implements IPWDropDownOption.Disabled
	Public Property Selected As Boolean Implements IPWDropDownOption.Selected
	Public Property Hidden As Boolean Implements IPWDropDownOption.Hidden
	Public Property AccentColor As Color Implements IPWDropDownOption.AccentColor

	Public Items As New List(Of IPWDropDownOption)
	Public ReadOnly Property Options As List(Of PWDropDownOption)
		Get
			Return Me.Items.SelectMany(
				Function(I As IPWDropDownOption) As IEnumerable(Of PWDropDownOption)
					If TypeOf I Is PWDropDownGroup Then
						Return DirectCast(I, PWDropDownGroup).Options
					ElseIf TypeOf I Is PWDropDownOption Then
						Return {DirectCast(I, PWDropDownOption)}
					Else
						' Only the two dropdown item types are accepted; any other item makes
						' Options throw as soon as it is read.
						Throw New Exception($"Element in neither Group or option but {I.GetType()}")
					End If
				End Function).ToList()
		End Get
	End Property

	Public Sub New()
		MyBase.New("pw-option-group")
	End Sub
	Public Sub New(ByVal Text As String,
				   Optional ByVal AccentColor As Color = Nothing,
				   Optional ByVal Selected As Boolean = False,
				   Optional ByVal Disabled As Boolean = False,
				   Optional ByVal Hidden As Boolean = False)
		MyBase.New("pw-option-group")
		Me.AccentColor = AccentColor
		Me.Text = Text
		Me.Disabled = Disabled
		Me.Selected = Selected
		Me.Hidden = Hidden
	End Sub

	Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
		' The whole subtree, children included, is written through noWSWriter, so their output is
		' trimmed too.
		Dim noWSWriter As New NoWhitespaceHtmlTextWriter(writer)
		MyBase.Render(noWSWriter)
	End Sub

	Protected Overrides Sub CreateChildControls()
		Me.Controls.Clear()
		For Each I As IPWDropDownOption In Me.Items
			Me.Controls.Add(DirectCast(I, Control))
		Next
	End Sub

	Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
		If Me.Disabled Then
			writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
		End If
		If Me.Hidden Then
			writer.AddAttribute("hidden", "")
		End If
		' An unset colour writes no attribute; the constructor default Nothing gives an empty
		' Color. Transparent also writes none, while Color.FromArgb(255, 0, 0) would be written as
		' #FF0000.
		If Not Me.AccentColor.IsEmpty AndAlso
			Not Me.AccentColor = Color.Transparent Then
			writer.AddAttribute("accent-color", ColorTranslator.ToHtml(Me.AccentColor))
		End If
		If Me.Selected Then
			writer.AddAttribute(HtmlTextWriterAttribute.Selected, "")
		End If
		' The True argument makes the label HTML-encoded.
		writer.AddAttribute("label", Me.Text, True)
		MyBase.AddAttributesToRender(writer)
	End Sub

End Class
