' Builds the sort controls and the matching ORDER BY clause for the invoice search list. A header
' button's click sends orddettaglio and ordverso back through AjaxExecute, and CreaStringOrder
' reads those same request values to build the clause. Ord_Dettaglio and Ord_Verso hold the
' current sort, which decides each button's arrow and the direction its next click asks for.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWControlliGrafici
Imports Siberix.Report
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl

#Region "Variabili Globali"
#End Region

#Region "Function"

    Private Function StampaTabella_HerderRow_ButtonOrdinamento(ByVal Colonna As String) As HtmlInputButton
        Try
            Dim MyButton As New HtmlInputButton
            Dim Updt As String
            Updt = "app=" & Request("app")
            Updt &= "&page=" & Request("page")
            Updt &= "&azione=" & Request("azione")


            ' GeneraUrl adds further parameters to Updt before the sort parameters are appended.
            GeneraUrl(Updt, True, True, True, False, True)

            ' The active column toggles direction, so ascending now means the next click asks for
            ' descending; if Ord_Verso is neither value, the button gets no onclick and no class.
            If Colonna = Ord_Dettaglio Then
                If Ord_Verso.ToLower = "crescente" Then
                    Updt &= "&orddettaglio=" & Colonna
                    Updt &= "&ordverso=decrescente"
                    MyButton.Attributes.Add("onclick", "AjaxExecute('" & Updt & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');")
                    MyButton.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower = "decrescente" Then
                    Updt &= "&orddettaglio=" & Colonna
                    Updt &= "&ordverso=crescente"
                    MyButton.Attributes.Add("onclick", "AjaxExecute('" & Updt & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');")
                    MyButton.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                ' An inactive column always starts descending on its first click.
                Updt &= "&orddettaglio=" & Colonna
                Updt &= "&ordverso=decrescente"
                MyButton.Attributes.Add("onclick", "AjaxExecute('" & Updt & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');")
                MyButton.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If

            Return MyButton
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the error is logged and the caller gets Nothing instead of a button.
            Return Nothing
        End Try
    End Function
    Private Function CreaStringOrder() As String
        Try
            Dim Valore As String
            Valore = ""

            ' The pattern allows only letters, digits, underscore and dot, so the column name can
            ' be concatenated into SQL.
            If Not ((Request("orddettaglio") & "") = "") AndAlso Regex.IsMatch(Request("orddettaglio") & "", "^[A-Za-z0-9_.]+$") Then
                If (Request("orddettaglio") & "").Trim.Contains("DATAFATTURA") Then
                    Valore &= " ORDER BY " & Request("orddettaglio")
                Else
                    ' Invoice date stays the primary key, e.g. CLIENTE with decrescente gives "
                    ' ORDER BY DATAFATTURA DESC, CLIENTE DESC  ,CHIAVE ".
                    Valore &= " ORDER BY DATAFATTURA DESC, " & Request("orddettaglio")
                End If
                ' DESC applies only to the requested column; any other ordverso leaves it
                ' ascending.
                If (Request("ordverso") & "") = "decrescente" Then
                    Valore &= " DESC "
                End If
            Else
                Valore &= " ORDER BY DATAFATTURA DESC,NUMEROFATTURA DESC"
            End If

            ' CHIAVE is appended in every case as a final tie-breaker between rows that are
            ' otherwise equal.
            Valore &= " ,CHIAVE "
            Return Valore

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
