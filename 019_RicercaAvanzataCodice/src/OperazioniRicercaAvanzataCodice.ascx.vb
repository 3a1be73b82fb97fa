' On each load, reads a code group's layout from pw_confcodici, assembles a fixed-width code from
' the request's numbered part values, and asks the utility object to count matching rows in the
' configured table. The result is returned as an inline script that fills or clears the caller's
' hidden field and switches its status element's class. Page_Load must set Login and Utility
' before ControllaCodice runs, because ControllaCodice reads connection strings, the company and
' the logger from them. Errors in either method are logged and produce no script.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports TelnoVan

Public Class OperazioniRicercaAvanzataCodice
    Inherits System.Web.UI.UserControl

#Region "Elementi della Form"

#End Region

    ''' <summary>
    ''' Taken from the "PWLOGIN" session entry on every load and supplies the company code and all
    ''' three connection strings.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Me.ID = "OperazioniRicercaAvanzataCodice"
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            ControllaCodice()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub ControllaCodice()
        Dim Connessione As OdbcConnection = New OdbcConnection
        Dim Database As String
        Dim Tabella As String
        Dim DBName As String
        Dim Comando As String
        Dim ds As DataTable
        Dim da As OdbcDataAdapter
        Dim righe As Integer
        Dim Stringa As String
        Dim riga As Object
        Dim controllo As Integer
        Dim hgb As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim hgb_vuoto As System.Web.UI.HtmlControls.HtmlGenericControl

        Try
            Connessione.ConnectionString = Login.DBGlobalString
            Connessione.Open()

            Database = ""
            Tabella = ""
            DBName = ""
            Stringa = ""

            'Recupera la combo chiavi
            Comando = "SELECT * FROM pw_confcodici WHERE DITTA=? AND GRUPPO=? AND CODICE=''"
            da = New OdbcDataAdapter(Comando, Connessione)
            da.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            da.SelectCommand.Parameters.AddWithValue("GRUPPO", Request.Item("codicegruppo") & "")
            ds = New DataTable
            da.Fill(ds)
            For Each record As Object In ds.Rows
                Tabella = record("TABELLA")
                DBName = record("DATABASE")
                Stringa = record("RICERCACODICE")
            Next

            ' The ORDER BY ORDINE clause fixes the order in which the parts are concatenated, so
            ' it defines the layout of the assembled code.
            Comando = "SELECT * FROM pw_confcodici WHERE DITTA=? AND GRUPPO=? AND CODICE<>'' ORDER BY ORDINE"
            da = New OdbcDataAdapter(Comando, Connessione)
            da.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            da.SelectCommand.Parameters.AddWithValue("GRUPPO", Request.Item("codicegruppo") & "")
            ds = New DataTable
            da.Fill(ds)

            righe = ds.Rows.Count
            For Each riga In ds.Rows

                ' Numeric types pad with zeros and all others pad with spaces. For example, with
                ' part 1 of type N, length 5, value "42", and part 2 of type S, length 3, value
                ' "AB", the code is "00042 AB". PadLeft never truncates a longer value, and a
                ' missing "parteN" parameter throws, which is caught and logged.
                Select Case (riga("TIPO") & "").ToString().ToUpper
                    Case "ND", "N"
                        Database = Database & Request.Item("parte" & riga("ORDINE")).PadLeft(riga("LUNGHEZZA"), "0")
                    Case "S"
                        Database = Database & Request.Item("parte" & riga("ORDINE")).PadLeft(riga("LUNGHEZZA"), " ")
                    Case Else
                        Database = Database & Request.Item("parte" & riga("ORDINE")).PadLeft(riga("LUNGHEZZA"), " ")

                End Select

            Next

            ' The existence check runs only when the header supplied all three values, so an
            ' incomplete header renders nothing.
            If ((Tabella & "").Trim <> "") AndAlso (DBName & "").Trim <> "" AndAlso (Stringa & "").Trim <> "" Then
                Dim ConnectionString As String
                ConnectionString = ""
                ' An unrecognised database name leaves the connection string empty.
                Select Case DBName.ToUpper
                    Case "PWDB"
                        ConnectionString = Login.DBString
                    Case "PWDBFACTORY"
                        ConnectionString = Login.DBAziendaString
                    Case "PWGLOBAL"
                        ConnectionString = Login.DBGlobalString
                End Select
                ' A count above zero is treated as the code existing.
                controllo = Utility.GetCodeValue(ConnectionString, Tabella, Database, Stringa, "COUNT(*)", True, Nothing, "")
                If controllo > 0 Then
                    hgb = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    ' Request.Item("idpadre") is the prefix of the client element ids. Every value
                    ' is JavaScript-encoded because it is placed inside a quoted script string.
                    hgb.InnerHtml = "$('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("idpadre")) & "_Hidden').value='" & System.Web.HttpUtility.JavaScriptStringEncode(Database) & "';"
                    hgb.InnerHtml = hgb.InnerHtml & "$('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("idpadre")) & "_Stato').className='ButtonTick';"
                    If (Request.Item("funzione") & "") <> "" Then
                        ' Extra script from "funzione" is decrypted with the session id and
                        ' appended only when the code is found.
                        hgb.InnerHtml = hgb.InnerHtml & Utility.SessionDecryptData(Session.SessionID, Request.Item("funzione"))
                    End If
                    Me.Controls.Add(hgb)
                Else
                    hgb_vuoto = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    hgb_vuoto.InnerHtml = "$('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("idpadre")) & "_Hidden').value='';"
                    hgb_vuoto.InnerHtml = hgb_vuoto.InnerHtml & "$('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("idpadre")) & "_Stato').className='ButtonClose';"
                    Me.Controls.Add(hgb_vuoto)
                End If

            End If

            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        Finally
            'Chiusura della connessione
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

End Class
