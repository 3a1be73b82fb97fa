' Builds client-side script strings for a TinyMCE editor. One is a call to the page's initTinyMCE
' function with toolbar switches. Another optionally copies the editor content into a hidden input
' and then removes the editor. A third helper adds that hidden input to a container. The hidden
' input's ID ends in _Hidden, the suffix the remove script expects. Any exception makes a method
' return an empty string.
Option Explicit On
Option Infer On
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Public Class TextEditor
	Inherits Control

	#Disable Warning BC42105 ' Funzioni che non restituiscono un valore in tutti i percorsi del codice
	#Disable Warning BC42106 ' Impossibile assegnare un valore al nome della funzione

	Public Shared Function CreaInitScript(ByVal Selettore As String, ByVal CSS As String, ByVal Width As String, ByVal Height As Integer, ByVal VediHtml As Boolean, ByVal StyleSelect As Boolean, ByVal FontSelect As Boolean, ByVal FontSizeSelect As Boolean, ByVal ListaPuntata As Boolean, ByVal ListaNumerata As Boolean, ByVal IndentaSX As Boolean, ByVal IndentaDX As Boolean, ByVal Immagine As Boolean, ByVal ColoreScript As Boolean, ByVal ColoreSfondo As Boolean, ByVal AvantiIndietro As Boolean, ByVal Table As Boolean, ByVal Anteprima As Boolean, ByVal Stampa As Boolean, Optional InitialFontSize As Integer = 0, Optional ByVal OnInitScript As String = Nothing) As String
		Try
			Dim w As Integer = 0
			Integer.TryParse(Width, w)
			' Arguments are positional and follow initTinyMCE's order, not this method's parameter
			' order: Anteprima and Stampa come first, and IndentaDX comes before IndentaSX.
			' Booleans are lowercased into the script literals true and false.
			Dim si As String = "initTinyMCE('" & Selettore & "', " & Anteprima.ToString().ToLower & ", " & Stampa.ToString().ToLower & ", " & VediHtml.ToString.ToLower & ", " & Immagine.ToString.ToLower & ", " & Table.ToString.ToLower & ", " & ListaNumerata.ToString.ToLower & ", " & ListaPuntata.ToString.ToLower & ", " & AvantiIndietro.ToString.ToLower & ", "
			' Width is parsed to an integer, so "600" gives 600 while "100%" or an empty string
			' give 0. OnInitScript becomes the body of the arrow-function callback, and Nothing
			' leaves that body empty.
			si = si & FontSelect.ToString.ToLower & ", " & FontSizeSelect.ToString.ToLower & ", " & ColoreScript.ToString.ToLower & ", " & ColoreSfondo.ToString.ToLower & ", " & IndentaDX.ToString.ToLower & ", " & IndentaSX.ToString.ToLower & ", '" & CSS & "', " & InitialFontSize & ", " & w & ", " & Height & ",(e)=>{" & OnInitScript & "});"

			Return si
		Catch ex As Exception
			Return ""
		End Try
	End Function

	Public Shared Function CreaRemoveScript(ByVal ClientID As String, ByVal ID As String, ByVal FillHiddenComponent As Boolean) As String
		Try
			If If(ClientID, "").Trim() = "" Then
				Throw New Exception("er_ClientID_Vuoto")
			End If
			If If(ID, "").Trim() = "" Then
				Throw New Exception("er_ID_Vuoto")
			End If

			' Example: ClientID "frm" and ID "txt" address the editor frm_txt and the hidden input
			' frm_txt_Hidden. A blank ClientID or ID returns "".
			Dim si As String = "if(null !== tinyMCE.get('" & ClientID & "_" & ID & "')){"
			If FillHiddenComponent Then
				si = si & "$('" & ClientID & "_" & ID & "_Hidden').value = tinyMCE.get('" & ClientID & "_" & ID & "').getContent();"
			End If
			si = si & "tinyMCE.remove('#" & ClientID & "_" & ID & "');}"

			Return si
		Catch ex As Exception
			Return ""
		End Try
	End Function


	''' <summary>
	''' Torna l'ID del componente Hidden.
	''' </summary>
	''' <param name="Container">Contenitore sul quale viene applicato l'editor</param>
	Public Shared Function CreaHiddenComponent(ByRef Container As WebControls.WebControl, ByVal EditorID As String) As String
		Try
			Dim Hidden As New System.Web.UI.HtmlControls.HtmlInputHidden
			' The value returned is this server-side ID, not a ClientID.
			Hidden.ID = EditorID & "_Hidden"
			Container.Controls.Add(Hidden)
			Return EditorID & "_Hidden"
		Catch ex As Exception
			Return ""
		End Try
	End Function

	#Enable Warning BC42105 ' Funzioni che non restituiscono un valore in tutti i percorsi del codice
	#Enable Warning BC42106 ' Impossibile assegnare un valore al nome della funzione
End Class
