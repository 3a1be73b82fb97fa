' Wraps another writer so rendered markup loses its line breaks and indentation: each string
' written is trimmed, empty strings are skipped and WriteLine emits no newline.
Option Explicit On
Option Infer On
Imports System.Web.UI
''' <summary>
''' Converte whitespace in no whitespace https://stackoverflow.com/a/24836401
''' </summary>
Public Class NoWhitespaceHtmlTextWriter
	Inherits HtmlTextWriter

	Public Sub New(ByVal writer As IO.TextWriter)
		MyBase.New(writer)
		Me.Indent = 0
	End Sub

	Public Overrides Sub WriteLine()

	End Sub

	Public Overrides Sub WriteLine(ByVal s As String)
		Me.Write(s)
	End Sub

	Public Overrides Sub Write(ByVal s As String)
		If Not String.IsNullOrEmpty(s) Then
			MyBase.Write(s.Trim())
		End If
	End Sub

End Class
