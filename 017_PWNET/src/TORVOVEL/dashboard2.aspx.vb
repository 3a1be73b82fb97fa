' Builds the notification search query for the logged-in user and company, and adds or removes
' dashboard tabs and icons in the pw_dashboard_tab and pw_dashboard_icon tables from request
' values. Each database method opens its own ODBC connection from Login.DBString, logs any
' exception through Utility.LogRecord and closes the connection in Finally. New rows get a key one
' above the table's current maximum CHIAVE and an order one above the maximum ORDINE in their
' group. ModificaTab checks that the tab's grid items still fit before it stores new column and
' row counts.
Imports PWNET
Imports System.Data.Odbc
Imports System.IO
Imports System.Data

Namespace Global.PWNET
Partial Public Class Desktop
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Returns the SELECT text for the current company and user, limited to rows with an empty or
    ''' null STATO, and "" if building it fails. A ModoRicerca outside the four cases adds no date
    ''' condition and no LETTO condition.
    ''' </summary>
    Private Function GeneraSqlRicerca(ByVal CercaNotifica As String, ByVal ModoRicerca As String) As String
        Try
            GeneraSqlRicerca = ""
            GeneraSqlRicerca = "SELECT CHIAVE,TITOLONOTIFICA,DESCNOTIFICA,DATAORANOTIFICA,PROGRAMMAORIGINE,LINK from vl_notifiche WHERE "
            GeneraSqlRicerca = GeneraSqlRicerca & "( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            GeneraSqlRicerca = GeneraSqlRicerca & " AND (STATO='' OR STATO IS NULL)"

            Select Case ModoRicerca
                Case "scadute"
                    ' Days are compared as eight-digit yyyyMMdd numbers, which sort in the same
                    ' order as the dates. A notification dated the day before today gives a
                    ' smaller number, so it counts as overdue when it is still unread.
                    GeneraSqlRicerca = GeneraSqlRicerca & " AND DATE_FORMAT(DATAORANOTIFICA,'%Y%m%d') <" & Date.Now.ToString("yyyyMMdd") & " AND LETTO=False"
                Case "oggi"
                    ' Matches notifications from the start of today up to, but not including,
                    ' tomorrow.
                    GeneraSqlRicerca = GeneraSqlRicerca & " AND DATE_FORMAT(DATAORANOTIFICA,'%Y%m%d') >=" & Date.Now.ToString("yyyyMMdd") & " AND DATE_FORMAT(DATAORANOTIFICA,'%Y%m%d')< " & Date.Now.AddDays(1).ToString("yyyyMMdd") & " AND LETTO=False"
                Case "domani"
                    GeneraSqlRicerca = GeneraSqlRicerca & " AND DATE_FORMAT(DATAORANOTIFICA,'%Y%m%d') >=" & Date.Now.AddDays(1).ToString("yyyyMMdd") & " AND DATE_FORMAT(DATAORANOTIFICA,'%Y%m%d')< " & Date.Now.AddDays(2).ToString("yyyyMMdd") & " AND LETTO=False"
                Case "altre"
                    ' The strict > against tomorrow leaves out tomorrow itself, which belongs to
                    ' "domani", so this bucket starts the day after tomorrow.
                    GeneraSqlRicerca = GeneraSqlRicerca & " AND DATE_FORMAT(DATAORANOTIFICA,'%Y%m%d') >" & Date.Now.AddDays(1).ToString("yyyyMMdd") & " AND LETTO=False"
            End Select

            ' String.Concat turns a Nothing term into "" so Trim cannot fail, and a blank term
            ' adds no text filter.
            If String.Concat(CercaNotifica, "").Trim <> "" Then
                ' Backslashes and single quotes are doubled so the term stays inside its quoted
                ' LIKE literal. Any % or _ in the term still acts as a wildcard.
                Dim CercaSicura As String = CercaNotifica.Replace("\", "\\").Replace("'", "''")
                GeneraSqlRicerca = GeneraSqlRicerca & " AND (TITOLONOTIFICA like '%" & CercaSicura & "%' or DESCNOTIFICA like '%" & CercaSicura & "%')"
            End If

            GeneraSqlRicerca = GeneraSqlRicerca & " AND UTENTENOTIFICA='" & Login.Utente & "'"


            ' Sorts oldest first. Notifications with the same timestamp are sorted by
            ' PROGRAMMAORIGINE in descending order.
            GeneraSqlRicerca = GeneraSqlRicerca & " ORDER BY DATAORANOTIFICA,PROGRAMMAORIGINE DESC"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
End Function

    ''' <summary>
    ''' Adds the program named by the "programma" request item as an icon on the tab in
    ''' TabSelezionato. Failures are only logged, so the caller is not told about them.
    ''' </summary>
    Private Sub AggiungiIcona()

        Dim ConnettoreWE As New OdbcConnection
        Dim Comando As OdbcCommand
        Dim lstr_Sql As String
        Dim Chiave As String
        Dim Ordine As String
        Try


            ConnettoreWE.ConnectionString = Login.DBString
            ConnettoreWE.Open()


            lstr_Sql = "SELECT MAX(CHIAVE) FROM pw_dashboard_icon"
            lstr_Sql = lstr_Sql & ";"
            Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)

            ' An empty table makes MAX return NULL, which comes back as "" after the concatenation
            ' and so leads to the first-key branch.
            Chiave = Comando.ExecuteScalar & ""

            If Chiave = "" Then
                Chiave = 1
            Else
                Chiave = (Integer.Parse(Chiave) + 1).ToString
            End If


            ' ORDINE is counted within the selected tab only, while CHIAVE above is counted over
            ' the whole table.
            lstr_Sql = "SELECT MAX(ORDINE) FROM pw_dashboard_icon WHERE CHIAVETAB='" & TabSelezionato & "'"
            lstr_Sql = lstr_Sql & ";"
            Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)

            Ordine = Comando.ExecuteScalar & ""

            If Ordine = "" Then
                ' The first icon on a tab gets order 0. If a tab already holds orders 0, 1 and 2,
                ' the MAX is 2 and the new icon gets 3.
                Ordine = 0
            Else
                Ordine = (Integer.Parse(Ordine) + 1).ToString
            End If


            lstr_Sql = "INSERT INTO pw_dashboard_icon(STATO,INUSE,USERINUSE,PRGINUSE,DITTA,PWUTENTE,PWDATA,CHIAVE,ORDINE,CHIAVETAB,PROGRAMMA) VALUES "

            ' Chiave, Ordine and TabSelezionato are written without quotes as numbers. PWDATA
            ' stores today's date as yyyyMMdd.
            lstr_Sql = lstr_Sql & "('',0,'','','" & Login.Azienda & "','" & Login.IDLogin & "','" & Date.Now.ToString("yyyyMMdd") & "'," & Chiave & "," & Ordine & "," & TabSelezionato & ",?)"

            Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)
            ' ODBC parameters are matched by position to the ? marks, so the name given here has
            ' no effect.
            Comando.Parameters.AddWithValue("programma", String.Concat(Request.Item("programma"), ""))
            Comando.ExecuteNonQuery()


            ConnettoreWE.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection even when an exception was raised before the Close call in the
            ' Try block.
            If ConnettoreWE.State <> ConnectionState.Closed Then
                ConnettoreWE.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the icon whose key is in the "chiave" request item.
    ''' </summary>
    Private Sub EliminaIcona()
        Dim ConnettoreWE As New OdbcConnection
        Try

            ConnettoreWE.ConnectionString = Login.DBString
            ConnettoreWE.Open()

            Dim lstr_Sql As String
            Dim Comando As OdbcCommand

            ' The subquery limits the delete to icons on tabs owned by the current company and
            ' user, so a key on another user's tab deletes nothing.
            lstr_Sql = "DELETE FROM pw_dashboard_icon WHERE CHIAVE=? AND CHIAVETAB IN (SELECT CHIAVE FROM pw_dashboard_tab WHERE DITTA=? AND UTENTE=?)"

            Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)
            ' The parameters are added in the same order as the three ? marks: key, company, user.
            Comando.Parameters.AddWithValue("chiave", String.Concat(Request.Item("chiave"), ""))
            Comando.Parameters.AddWithValue("ditta", Login.Azienda)
            Comando.Parameters.AddWithValue("utente", Login.Utente)
            Comando.ExecuteNonQuery()

            ConnettoreWE.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If ConnettoreWE.State <> ConnectionState.Closed Then
                ConnettoreWE.Close()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Creates a tab for the current company, user and group. It returns "" on success and "errore"
    ''' on any failure, including a missing "valore".
    ''' </summary>
    Private Function AggiungiTab() As String
        Dim ConnettoreWE As New OdbcConnection
        Try
            If String.Concat(Request.Item("valore"), "") <> "" Then
                ConnettoreWE.ConnectionString = Login.DBString
                ConnettoreWE.Open()

                Dim lstr_Sql As String
                Dim Comando As OdbcCommand
                Dim Chiave As String
                Dim Ordine As String

                ' The new tab key is the largest key over the whole table plus one, or 1 when the
                ' table is empty.
                lstr_Sql = "SELECT MAX(CHIAVE) FROM pw_dashboard_tab"
                lstr_Sql = lstr_Sql & ";"
                Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)

                Chiave = Comando.ExecuteScalar & ""

                If Chiave = "" Then
                    Chiave = 1
                Else
                    Chiave = (Integer.Parse(Chiave) + 1).ToString
                End If

                ' Tab order is counted per company, user and group, so each user's first tab gets
                ' order 0.
                lstr_Sql = "SELECT MAX(ORDINE) FROM pw_dashboard_tab WHERE DITTA='" & Login.Azienda & "' AND UTENTE='" & Login.Utente & "' AND GRUPPO='" & Login.Gruppo & "'"
                lstr_Sql = lstr_Sql & ";"
                Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)

                Ordine = Comando.ExecuteScalar & ""

                If Ordine = "" Then
                    Ordine = 0
                Else
                    Ordine = (Integer.Parse(Ordine) + 1).ToString
                End If

                lstr_Sql = "INSERT INTO pw_dashboard_tab(STATO,INUSE,USERINUSE,PRGINUSE,DITTA,PWUTENTE,PWDATA,CHIAVE,DESCRIZIONE,ORDINE,UTENTE,GRUPPO,COLONNE,RIGHE) VALUES "

                ' The description is the "valore" request item passed through
                ' Utility.ValidateString with char_name. Columns and rows are bound to the two ?
                ' marks in that order.
                lstr_Sql = lstr_Sql & "('',0,'','','" & Login.Azienda & "','" & Login.IDLogin & "','" & Date.Now.ToString("yyyyMMdd") & "'," & Chiave & ",'" & Utility.ValidateString(String.Concat(Request.Item("valore"), ""), TelnoVan.TelnoVan.MatchType.char_name) & "'," & Ordine & ",'" & Login.Utente & "','" & Login.Gruppo & "',?,?)"


                Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)
                Comando.Parameters.AddWithValue("colonne", String.Concat(Request.Item("colonne"), ""))
                Comando.Parameters.AddWithValue("righe", String.Concat(Request.Item("righe"), ""))
                Comando.ExecuteNonQuery()

                ConnettoreWE.Close()
            Else
                ' A blank "valore" ends up in the Catch block, so the caller gets "errore".
                Throw New Exception("errore")
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "errore"
        Finally
            If ConnettoreWE.State <> ConnectionState.Closed Then
                ConnettoreWE.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Renames a tab and resizes its grid. The new size is refused if any placed item would lie
    ''' outside it. The function returns "" on success and "errore" on failure.
    ''' </summary>
    Private Function ModificaTab() As String
        Dim ConnettoreWE As New OdbcConnection
        Try
            If String.Concat(Request.Item("valore"), "") <> "" Then
                ConnettoreWE.ConnectionString = Login.DBString
                ConnettoreWE.Open()


                Dim Comando As OdbcCommand
                Dim tabella As DataTable
                Dim dati As Odbc.OdbcDataAdapter
                Dim Sql As String
                Dim risultato As Object
                Dim coordinata As String
                Dim dimensione As String
                Dim maxx As Integer = 0
                Dim maxy As Integer = 0
                Dim x As Integer
                Dim y As Integer

                ' Only grid items with a non-empty DIMENSIONE count toward the space that is in
                ' use.
                Sql = "SELECT * FROM pw_dashboard_gri WHERE CHIAVETAB=? AND DIMENSIONE <>''"
                Sql = Sql & ";"
                dati = New Odbc.OdbcDataAdapter(Sql, ConnettoreWE)
                dati.SelectCommand.Parameters.AddWithValue("chiave", String.Concat(Request.Item("chiave"), ""))
                tabella = New DataTable
                dati.Fill(tabella)
                For Each risultato In tabella.Rows
                    coordinata = risultato("COORDINATA")
                    dimensione = risultato("DIMENSIONE")
                    ' COORDINATA and DIMENSIONE are both "column,row" pairs, and adding them gives
                    ' the item's far edge. For example, coordinate "2,1" with size "3,2" gives x=5
                    ' and y=3.
                    x = Integer.Parse(coordinata.Split(",")(0)) + Integer.Parse(dimensione.Split(",")(0))
                    y = Integer.Parse(coordinata.Split(",")(1)) + Integer.Parse(dimensione.Split(",")(1))
                    If maxx < x Then
                        maxx = x
                    End If
                    If maxy < y Then
                        maxy = y
                    End If
                Next
                ' With that item, a request for 4 columns is refused because 5 > 4. When the tab
                ' has no sized items, both maxima stay 0 and any non-negative size passes. A
                ' non-numeric "colonne" or "righe" also throws, which leads to "errore".
                If maxx > Integer.Parse(Request.Item("colonne")) Then
                    Throw New Exception("errore")
                End If
                If maxy > Integer.Parse(Request.Item("righe")) Then
                    Throw New Exception("errore")
                End If
                Comando = New Odbc.OdbcCommand(Sql, ConnettoreWE)

                ' The key, company and user conditions limit the update to a tab owned by the
                ' current user.
                Sql = "UPDATE pw_dashboard_tab SET COLONNE=" & Request.Item("colonne") & ",RIGHE=" & Request.Item("righe") & ",DESCRIZIONE='" & Utility.ValidateString(String.Concat(Request.Item("valore"), ""), TelnoVan.TelnoVan.MatchType.char_name) & "' WHERE CHIAVE=? AND DITTA=? AND UTENTE=?"
                Comando = New OdbcCommand(Sql, ConnettoreWE)
                Comando.Parameters.AddWithValue("chiave", String.Concat(Request.Item("chiave"), ""))
                Comando.Parameters.AddWithValue("ditta", Login.Azienda)
                Comando.Parameters.AddWithValue("utente", Login.Utente)
                Comando.ExecuteNonQuery()

                ConnettoreWE.Close()
            Else
                Throw New Exception("errore")
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "errore"
        Finally
            If ConnettoreWE.State <> ConnectionState.Closed Then
                ConnettoreWE.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes the tab in the "chiave" request item, but only when it belongs to the current
    ''' company and user. This method issues no delete against pw_dashboard_icon.
    ''' </summary>
    Private Sub EliminaTab()
        Dim ConnettoreWE As New OdbcConnection
        Try

            ConnettoreWE.ConnectionString = Login.DBString
            ConnettoreWE.Open()

            Dim lstr_Sql As String
            Dim Comando As OdbcCommand

            lstr_Sql = "DELETE FROM pw_dashboard_tab WHERE CHIAVE=? AND DITTA=? AND UTENTE=?"

            Comando = New OdbcCommand(lstr_Sql, ConnettoreWE)
            Comando.Parameters.AddWithValue("chiave", String.Concat(Request.Item("chiave"), ""))
            Comando.Parameters.AddWithValue("ditta", Login.Azienda)
            Comando.Parameters.AddWithValue("utente", Login.Utente)
            Comando.ExecuteNonQuery()

            ConnettoreWE.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If ConnettoreWE.State <> ConnectionState.Closed Then
                ConnettoreWE.Close()
            End If
        End Try

    End Sub

End Class
End Namespace
