' Renders a single pw-option element for PWDropDown, with its value, selection, disabled state and
' accent colour written as attributes. Its content is plain text unless an image or icon class is
' set. In that case a label wraps a text label and an icon panel. Rendering goes through the
' whitespace-stripping writer, so the option's markup has no line breaks or indentation.
Option Explicit On
Option Infer On
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions

''' <summary>
''' <para>Controllo che rappresenta una singola voce del controllo PWDropDown.</para>
''' </summary>
Public Class PWDropDownOption
	Inherits WebControl
	Implements IPWDropDownOption

	Public Property Text As String Implements IPWDropDownOption.Text
	Public Image As String
	Public IconClass As String
	Public Value As String
	Public Property Disabled As Boolean Implements IPWDropDownOption.Disabled
	Public Property Selected As Boolean Implements IPWDropDownOption.Selected
	Public Property Hidden As Boolean Implements IPWDropDownOption.Hidden
	''' <summary>
	''' When set, the text label gets the noShowSelected CSS class. This only has an effect when an
	''' image or icon class is present, because the plain-text branch builds no label.
	''' </summary>
	Public OnlyShowImageInSelection As Boolean

	Public Sub New()
		MyBase.New("pw-option")
	End Sub
	Public Sub New(ByVal Text As String, ByVal Value As String,
				   Optional ByVal AccentColor As Color = Nothing,
				   Optional ByVal Image As String = "",
				   Optional ByVal IconClass As String = "",
				   Optional ByVal Selected As Boolean = False,
				   Optional ByVal Disabled As Boolean = False,
				   Optional ByVal Hidden As Boolean = False)
		MyBase.New("pw-option")
		Me.AccentColor = AccentColor
		Me.Image = Image
		Me.IconClass = IconClass
		Me.Text = Text
		Me.Value = Value
		Me.Disabled = Disabled
		Me.Selected = Selected
		Me.Hidden = Hidden
	End Sub

	Public Property AccentColor As Color Implements IPWDropDownOption.AccentColor

	''' <summary>
	''' Converte whitespace in no whitespace https://stackoverflow.com/a/24836401
	''' </summary>
	Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
		Dim noWSWriter As New NoWhitespaceHtmlTextWriter(writer)
		MyBase.Render(noWSWriter)
	End Sub

	Protected Overrides Sub CreateChildControls()
		If Me.Image.IsNotEmpty OrElse Me.IconClass.IsNotEmpty Then
			Dim L As New Label()
			L.CssClass = "IconOption"

			Dim LblText As New Label()
			LblText.Text = Me.Text
			If OnlyShowImageInSelection Then
				LblText.CssClass = "noShowSelected"
			End If
			Dim P As New Panel()
			' Image wins over IconClass when both are set. Image is copied verbatim into the
			' background-image style, so it must already be a complete CSS value.
			If Me.Image.IsNotEmpty Then
				P.CssClass = "Icona"
				P.Style("background-image") = Me.Image
			Else
				P.CssClass = "Icona " & Me.IconClass

			End If
			L.Controls.Add(LblText)
			L.Controls.Add(P)
			Me.Controls.Add(L)
		Else
			' Without an image or icon, the text is emitted as a Literal and written as-is,
			' without HTML encoding.
			Me.Controls.Add(New Literal() _
            With {
                .Text = Me.Text
            })
		End If
	End Sub

	Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
		If Me.Disabled Then
			writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
		End If
		If Not Me.AccentColor.IsEmpty AndAlso
			Not Me.AccentColor = Color.Transparent Then
			writer.AddAttribute("accent-color", ColorTranslator.ToHtml(Me.AccentColor))
		End If
		If Me.Selected Then
			writer.AddAttribute(HtmlTextWriterAttribute.Selected, "")
		End If
		' Value is always written, HTML-encoded by the True argument. PWDropDown compares this
		' same Value against its own split Value list.
		writer.AddAttribute(HtmlTextWriterAttribute.Value, Me.Value, True)
		MyBase.AddAttributesToRender(writer)
	End Sub

End Class
