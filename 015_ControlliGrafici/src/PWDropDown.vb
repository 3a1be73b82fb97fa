' Renders a pw-dropdown custom element whose children are the option and group controls held in
' Items. When child controls are created, the items become children and a comma-separated Value
' marks the matching options as selected, searching nested groups through Options. Each boolean
' flag becomes an attribute with no value on the tag. The shared GetRequest and GetValueRequest
' helpers return client script fragments that read the rendered element's value and append it,
' URL-encoded, to a query string. The element id they use is the container id and the control id
' joined by an underscore.
Option Explicit On
Option Infer Off
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions

''' <summary>
''' <para>Si occupa della creazione del controllo DropDown, popolamento delle Option, creazione script e delle istruzioni di richiesta per il request.</para>
''' </summary>
Public Class PWDropDown
	Inherits WebControl

	Public Highlighted As Boolean = False
	Public Multiple As Boolean = True '<Usare anche nel caso ci sia una sola scelta possibile. Non mettere multiple in combo per forzarlo ad essere combo.
	Public AlignRight As Boolean = False
	Public Disabled As Boolean = False

	''' <summary>
	''' <para>Deve contenere sono oggetti PWDropDownOption o PWDropDownGroup</para>
	''' </summary>
	Public Items As New List(Of IPWDropDownOption)

	Public Placeholder As String
	Public Value As String

	''' <summary>
	''' Torna tutte le option (anche quelle dentro ai gruppi).
	''' </summary>
	Public ReadOnly Property Options As List(Of PWDropDownOption)
		Get
			' Flattens recursively, because each group contributes its own flattened Options, so
			' options nested at any depth are returned. Any other item type throws.
			Return Me.Items.SelectMany(
				Function(I As IPWDropDownOption) As IEnumerable(Of PWDropDownOption)
					If TypeOf I Is PWDropDownGroup Then
						Return DirectCast(I, PWDropDownGroup).Options
					ElseIf TypeOf I Is PWDropDownOption Then
						Return {DirectCast(I, PWDropDownOption)}
					Else
						Throw New Exception($"Element in neither Group or option but {I.GetType()}")
					End If
				End Function).ToList()
		End Get
	End Property

	Public Sub New()
		MyBase.New("pw-dropdown")
	End Sub

	Protected Overrides Sub CreateChildControls()
		Me.Controls.Clear()
		For Each I As IPWDropDownOption In Me.Items
			' The cast requires each item to also be a Control; both PWDropDownOption and
			' PWDropDownGroup are.
			Me.Controls.Add(DirectCast(I, Control))
		Next

		If Value.IsNotEmpty Then
			' Example: Value "a,,b" splits to a and b, with the empty entry dropped. With Multiple
			' False only a is kept, so an option whose Value is b ends up deselected.
			Dim ValList As List(Of String) = If(Value, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
			If Not Me.Multiple Then
				ValList = ValList.Take(1).ToList()
			End If

			For Each Opt As PWDropDownOption In Me.Options
				' Overwrites every option's Selected flag, including flags set in code beforehand.
				' When Value fails IsNotEmpty this loop is skipped and those flags are kept.
				Opt.Selected = ValList.Contains(Opt.Value)
			Next
		End If
	End Sub

	Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
		If Disabled Then
			writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "")
		End If
		If Highlighted Then
			writer.AddAttribute("highlighted", "")
		End If
		If Multiple Then
			writer.AddAttribute(HtmlTextWriterAttribute.Multiple, "")
		End If
		If AlignRight Then
			writer.AddAttribute("alignRight", "")
		End If
		If Not String.IsNullOrWhiteSpace(Placeholder) Then
			writer.AddAttribute("placeholder", Placeholder)
		End If
		MyBase.AddAttributesToRender(writer)
	End Sub

	Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
		MyBase.RenderContents(writer)
	End Sub
	Public Function GetRequest(ByVal ContainerID As String, ByVal ParamName As String) As String
		Try
			If If(ParamName, "").Trim() = "" Then
				Throw New Exception("er_ParamName_Vuoto")
			End If

			Return PWDropDown.GetRequest(ContainerID, Me.ID, ParamName)
		Catch ex As Exception
			Return ""
		End Try
	End Function

	Public Shared Function GetRequest(ByVal ContainerID As String, ByVal ControllID As String, ByVal ParamName As String) As String
		Try
			If If(ParamName, "").Trim() = "" Then
				Throw New Exception("er_ParamName_Vuoto")
			End If
			' Example: ParamName "city", ContainerID "frm" and control "ddl" give &city=' +
			' encodeURIComponent($('frm_ddl').value) +', which fits only when spliced inside a
			' single-quoted script string. A blank ParamName returns "".
			Dim s As String = "&" & If(ParamName, "").Trim() & "=' + " & PWDropDown.GetValueRequest(ContainerID, ControllID) & " +'"

			Return s
		Catch ex As Exception
			Return ""
		End Try
	End Function
	Public Function GetValueRequest(ByVal ContainerID As String) As String
		Try
			Return PWDropDown.GetValueRequest(ContainerID, Me.ID)
		Catch ex As Exception
			Return ""
		End Try
	End Function
	Public Shared Function GetValueRequest(ByVal ContainerID As String, ByVal ControllID As String) As String
		Try
			Dim s As String = "encodeURIComponent($('" & ContainerID & "_" & ControllID & "').value)"
			Return s
		Catch ex As Exception
			Return ""
		End Try
	End Function

End Class
