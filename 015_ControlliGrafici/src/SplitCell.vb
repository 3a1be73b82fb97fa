Option Explicit On
Option Infer On
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Renders three children in this order: left, separator, right.
''' </summary>
Public Class SplitCell
	Inherits Panel

	Public LeftText As String
	Public LeftControl As WebControl
	Public RightText As String
	Public RightControl As WebControl
	Public SeparatorText As String
	Public SeparatorControl As Control
	Public AlignItems As ItemAlign = ItemAlign.KeepCloseToCenter
	''' <summary>
	''' <para>Questa enumerazione permette di determinare come verranno allineati gli oggetti all'interno della griglia.</para>
	''' <para>L'allineamento determinato dall'enumerazione verrà applicato alla intera colonna.</para>
	''' <para>Esempio:</para>
	''' <para>Nella riga possiamo porre un Button a Destra o a sinistra o al centro.</para>
	''' </summary>
	Public Enum ItemAlign
		''' <summary>
		''' Non verrà aggiunto l'allineamento.
		''' </summary>
		NoAlign = 0
		''' <summary>
		''' <para>Button allineati al centro della colonna, NOTA: questo è il comportamento standard.</para>
		''' <para>Esempio:    |          |█         █|          |</para>
		''' </summary>
		KeepCloseToCenter = 1
		''' <summary>
		''' <para>Allinea tutti gli item contenuti all'interno della colonna al centro della colonna.</para>
		''' <para>Esempio:    |          |█         █|          |</para>
		''' </summary>
		SpreadAndCenter = 2
		''' <summary>
		''' <para>Button allineati al bordo dell riga.</para>
		''' <para>Esempio:    |█          |          |          █|</para>
		''' </summary>
		Spread = 3
	End Enum

	Protected Overrides Sub CreateChildControls()
		Me.Controls.Clear()

		' LeftText and RightText are used only when no control is given for that side.
		If LeftControl Is Nothing Then
			LeftControl = New Label() With {
				.Text = LeftText
			}
		End If
		' KeepCloseToCenter pushes both sides towards the separator, and Spread pushes them to the
		' outer edges. NoAlign and SpreadAndCenter set no per-item style.
		Select Case AlignItems
			Case ItemAlign.KeepCloseToCenter
				LeftControl.Style("justify-self") = "end"
			Case ItemAlign.Spread
				LeftControl.Style("justify-self") = "start"
		End Select
		Me.Controls.Add(LeftControl)

		' Any Control may serve as separator. It never receives an alignment style.
		Me.Controls.Add(If(SeparatorControl, New Label() With {
			.Text = SeparatorText
		}))

		If RightControl Is Nothing Then
			RightControl = New Label() With {
				.Text = RightText
			}
		End If
		Select Case AlignItems
			Case ItemAlign.KeepCloseToCenter
				RightControl.Style("justify-self") = "start"
			Case ItemAlign.Spread
				RightControl.Style("justify-self") = "end"
		End Select
		Me.Controls.Add(RightControl)
	End Sub

	Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
		MyBase.OnPreRender(e)
	End Sub

	Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
		' Appends to whatever CssClass the caller set, keeping the caller's classes.
		Me.CssClass = Me.CssClass & " SplitCell"
		If Me.AlignItems = ItemAlign.SpreadAndCenter Then
			' SpreadAndCenter centres every item through the container's justify-items instead of
			' per-item styles.
			writer.AddStyleAttribute("justify-items", "center")
		End If
		MyBase.AddAttributesToRender(writer)
	End Sub

End Class
