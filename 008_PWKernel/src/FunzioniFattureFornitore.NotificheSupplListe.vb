Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports TelnoVan.CaratteriSpecialiString
Imports System.Data.OleDb
Imports System.IO

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Opens its own connection to Login.DBAziendaString and closes it on every path, failure
    ''' included.
    ''' </summary>
    Public Function RecuperaListaNotificaSupplDaPIvaFornitore(ByVal PIva As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Returnvalue As ArrayList = RecuperaListaNotificaSupplDaPIvaFornitore(DBData, PIva)

            DBData.Close()

            Return Returnvalue

        Catch ex As Exception
            ' Errors are logged and turned into Nothing, so callers must tell Nothing (failure)
            ' apart from an empty list (no notices).
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' State is a ConnectionState and Closed is 0, so any other state reads as True here.
            ' Calling Close again after the Try already closed the connection is harmless.
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's connection without a transaction. The connection stays the caller's and
    ''' is not closed here.
    ''' </summary>
    Public Function RecuperaListaNotificaSupplDaPIvaFornitore(ByRef DBData As OdbcConnection, ByVal PIva As String) As ArrayList
        Try
            Return RecuperaListaNotificaSupplDaPIvaFornitore(DBData, Nothing, PIva)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaNotificaSupplDaPIvaFornitore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal PIva As String) As ArrayList
        Try
            ' Every query in this class treats rows with no DITTA as shared by all companies and
            ' drops rows with any STATO set.
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" &
                                        " AND FORNITORE LIKE ?"

            Dim cmd As OdbcCommand = Nothing
            ' When the connection has a pending transaction, the command must be enlisted in it or
            ' execution fails. The overloads without a transaction pass Nothing.
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            ' ODBC binds the ? marks by position, not by name, so values must be added in the
            ' order the marks appear in strSQL. When Login.Azienda is Nothing, only rows with a
            ' null or empty DITTA match; otherwise the company's own rows match as well.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' The supplier VAT number goes through ValidateString before the LIKE, and a Nothing
            ' result becomes an empty pattern.
            cmd.Parameters.AddWithValue("@FORNITORE", If(Utility.ValidateString(PIva, TelnoVan.TelnoVan.MatchType.Both), ""))

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim PassRows As IEnumerator = dt.Rows.GetEnumerator()

            Dim Returnvalue As New ArrayList

            Do While (PassRows.MoveNext())
                ' The enumerator itself is passed, positioned on the current row.
                Returnvalue.Add(RiempiStrutturaNotificaFattEleSuppl(PassRows))
            Loop

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaNotificheFattEle() As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Returnvalue As ArrayList = RecuperaListaNotificheFattEle(DBData)

            DBData.Close()

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaNotificheFattEle(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaNotificheFattEle(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaNotificheFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            Dim cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim PassRows As IEnumerator = dt.Rows.GetEnumerator()

            Dim Returnvalue As New ArrayList

            Do While (PassRows.MoveNext())
                Returnvalue.Add(RiempiStrutturaNotificaFattEleSuppl(PassRows))
            Loop

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNotificaSupplNonLette() As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Returnvalue As ArrayList = RecuperaNotificaSupplNonLette(DBData)

            DBData.Close()

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaNotificaSupplNonLette(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaNotificaSupplNonLette(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNotificaSupplNonLette(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND VISUALIZZATA = " & 0

            Dim cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim PassRows As IEnumerator = dt.Rows.GetEnumerator()

            Dim Returnvalue As New ArrayList

            Do While (PassRows.MoveNext())
                Returnvalue.Add(RiempiStrutturaNotificaFattEleSuppl(PassRows))
            Loop

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNotificaSupplNonRegistrate(ByVal EscludiSemplificate As Boolean) As String
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Returnvalue As String = RecuperaNotificaSupplNonRegistrate(DBData, Nothing, EscludiSemplificate)

            DBData.Close()

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaNotificaSupplNonRegistrate(ByRef DBData As OdbcConnection, ByVal EscludiSemplificate As Boolean) As String
        Try
            Return RecuperaNotificaSupplNonRegistrate(DBData, Nothing, EscludiSemplificate)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the CHIAVE values as one comma-separated string instead of a list;
    ''' RecuperaNotificaSupplNonAnalizzate splits it again.
    ''' </summary>
    Public Function RecuperaNotificaSupplNonRegistrate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal EscludiSemplificate As Boolean) As String
        Try
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND VISUALIZZATA NOT IN( " &
                4 & "," &
                2 &
                ")"
            ' When EscludiSemplificate is True, notices of document types TD07, TD08 and TD09 are
            ' left out as well.
            If EscludiSemplificate = True Then strSQL += " AND TIPODOC NOT IN('TD07', 'TD08', 'TD09')"


            Dim cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim PassRows As IEnumerator = dt.Rows.GetEnumerator()

            Dim Returnvalue As String = ""

            Do While (PassRows.MoveNext())
                Returnvalue &= (PassRows.Current("CHIAVE") & ",")
            Loop


            ' Drops the trailing comma, so keys 5 and 12 give "5,12," and then "5,12". With no
            ' rows the result is "", while Nothing means an error was logged.
            If If(Returnvalue, "").Trim.EndsWith(",") Then Returnvalue = If(Returnvalue, "").Trim.TrimEnd(","c).Trim()

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNotificaSupplNonAnalizzate() As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Returnvalue As ArrayList = RecuperaNotificaSupplNonAnalizzate(DBData, Nothing)

            DBData.Close()

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaNotificaSupplNonAnalizzate(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaNotificaSupplNonAnalizzate(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the keys of unregistered notices, with TD07, TD08 and TD09 excluded, that have no
    ''' row in tm_fattele_suppl_rows, then those with none in tm_fattele_suppl_scad, then those with
    ''' none in tm_fattele_suppl_iva. A key missing from several tables appears once per table, so
    ''' the result can hold duplicates. Items are strings, and Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaNotificaSupplNonAnalizzate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try

            ' True drops TD07, TD08 and TD09 before any detail table is checked.
            Dim listaNonAnalizzate As String = RecuperaNotificaSupplNonRegistrate(DBData, DBDataTran, True)
            ' Each list is wrapped in commas so a key is always matched as ",key,". With
            ' ",5,12,112,", removing 12 replaces ",12," and leaves ",5,112,"; a bare "12" would
            ' also hit 112. The three copies are consumed independently by the three queries
            ' below.
            Dim listatotale As String = "," & If(listaNonAnalizzate, "").Trim & ","
            Dim listaScadenze As String = "," & If(listaNonAnalizzate, "").Trim & ","
            Dim listaIVA As String = "," & If(listaNonAnalizzate, "").Trim & ","


            Dim ListaChiaviTest As New ArrayList
            Dim ListaChiaviScad As New ArrayList
            Dim ListaChiaviIva As New ArrayList

            Dim Returnvalue As New ArrayList

            Dim strSQL As String 'QUERY PER ESTRARRE LE CHIAVI PRESENTI IN QUESTA TABELLA
            Dim cmd As OdbcCommand = Nothing 'COMMAND BUILDER PER DBDATA O DBDATATRAN
            Dim da As OdbcDataAdapter = Nothing 'DATA ADAPTER DEL RECORDSET
            Dim dt As DataTable = Nothing 'DATATABLE DEL RECORDSET
            Dim PassRows As IEnumerator = Nothing 'PER LOOPARE IL DATATABLE

            ' The comma list becomes a quoted IN list, so "5,12" gives ('5','12'). With no
            ' unregistered keys it is (''), and the wrapped list ",," trims to empty, so nothing
            ' is added.
            strSQL = "SELECT KNOTIF FROM tm_fattele_suppl_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" &
                " AND KNOTIF IN ('" & If(listaNonAnalizzate, "").Trim.Replace(",", "','") & "')"

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData)
            Else
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            da = New OdbcDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)

            PassRows = dt.Rows.GetEnumerator()
            Do While (PassRows.MoveNext())
                ' Several detail rows with the same KNOTIF do no harm. After the first removal
                ' Contains fails, so later rows change nothing.
                If If(listatotale, "").Trim.Contains("," & PassRows.Current("KNOTIF") & ",") Then
                    listatotale = If(listatotale, "").Trim.Replace("," & PassRows.Current("KNOTIF") & ",", ",")
                End If
            Loop

            ' Boundary commas are stripped before splitting, so ",5,112," becomes "5,112".
            If If(listatotale, "").Trim.StartsWith(",") Then listatotale = If(listatotale, "").Trim.TrimStart(","c).Trim()
            If If(listatotale, "").Trim.EndsWith(",") Then listatotale = If(listatotale, "").Trim.TrimEnd(","c).Trim()

            Dim lista1() As String = If(listatotale, "").Trim.Split(","c)
            For Each StringaAppoggio As String In lista1
                ' Splitting an empty string yields one empty element, which is skipped here.
                If If(StringaAppoggio, "").Trim = "" Then Continue For
                ListaChiaviTest.Add(If(StringaAppoggio, "").Trim)
            Next

            Dim strSQL2 As String = "SELECT KNOTIF FROM tm_fattele_suppl_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" &
                " AND KNOTIF IN ('" & If(listaNonAnalizzate, "").Trim.Replace(",", "','") & "')"

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL2, DBData)
            Else
                cmd = New OdbcCommand(strSQL2, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            da = New OdbcDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)

            PassRows = dt.Rows.GetEnumerator()
            Do While (PassRows.MoveNext())
                If If(listaScadenze, "").Trim.Contains("," & PassRows.Current("KNOTIF") & ",") Then
                    listaScadenze = If(listaScadenze, "").Trim.Replace("," & PassRows.Current("KNOTIF") & ",", ",")
                End If
            Loop

            If If(listaScadenze, "").Trim.StartsWith(",") Then listaScadenze = If(listaScadenze, "").Trim.TrimStart(","c).Trim()
            If If(listaScadenze, "").Trim.EndsWith(",") Then listaScadenze = If(listaScadenze, "").Trim.TrimEnd(","c).Trim()

            Dim lista2() As String = If(listaScadenze, "").Trim.Split(","c)
            For Each StringaAppoggio As String In lista2
                If If(StringaAppoggio, "").Trim = "" Then Continue For
                ListaChiaviScad.Add(If(StringaAppoggio, "").Trim)
            Next

            Dim strSQL3 As String = "SELECT KNOTIF FROM tm_fattele_suppl_iva WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" &
                " AND KNOTIF IN ('" & If(listaNonAnalizzate, "").Trim.Replace(",", "','") & "')"

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL3, DBData)
            Else
                cmd = New OdbcCommand(strSQL3, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            da = New OdbcDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)

            PassRows = dt.Rows.GetEnumerator()
            Do While (PassRows.MoveNext())
                If If(listaIVA, "").Trim.Contains("," & PassRows.Current("KNOTIF") & ",") Then
                    listaIVA = If(listaIVA, "").Trim.Replace("," & PassRows.Current("KNOTIF") & ",", ",")
                End If
            Loop

            If If(listaIVA, "").Trim.StartsWith(",") Then listaIVA = If(listaIVA, "").Trim.TrimStart(","c).Trim()
            If If(listaIVA, "").Trim.EndsWith(",") Then listaIVA = If(listaIVA, "").Trim.TrimEnd(","c).Trim()

            Dim lista3() As String = If(listaIVA, "").Trim.Split(","c)
            For Each StringaAppoggio As String In lista3
                If If(StringaAppoggio, "").Trim = "" Then Continue For
                ListaChiaviIva.Add(If(StringaAppoggio, "").Trim)
            Next


            ' The result keeps this order: keys missing from rows first, then scad, then iva.
            Returnvalue.AddRange(ListaChiaviTest.ToArray().Where(Function(x)
                                                                     Return (
                                                                            If(x, "").Trim <> "")
                                                                 End Function).ToList)
            Returnvalue.AddRange(ListaChiaviScad.ToArray().Where(Function(x)
                                                                     Return (
                                                                            If(x, "").Trim <> "")
                                                                 End Function).ToList)
            Returnvalue.AddRange(ListaChiaviIva.ToArray().Where(Function(x)
                                                                    Return (
                                                                           If(x, "").Trim <> "")
                                                                End Function).ToList)


            Return Returnvalue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNotificheDaArchiviare() As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Returnvalue As ArrayList = RecuperaNotificheDaArchiviare(DBData)

            DBData.Close()

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaNotificheDaArchiviare(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaNotificheDaArchiviare(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNotificheDaArchiviare(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try

            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl"

            strSQL += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            ' Besides the state test below, a notice qualifies only if at least one of these file
            ' conditions holds.
            strSQL += " AND ((XMLFILEPATH <> '' AND KDOCXML = 0) OR (ASSOSWFILEPATH <> '' AND KDOCASSOSW = 0) OR (ORDINARIOFILEPATH <> '' AND KDOCORDINARIO = 0))"

            ' VISUALIZZATA 4 counts only with a positive CHIAVEFATTURA, while VISUALIZZATA 1
            ' counts whatever CHIAVEFATTURA holds.
            strSQL += " AND ((CHIAVEFATTURA > 0 AND VISUALIZZATA = " & 4 & ") OR VISUALIZZATA = " & 1 & ")"



            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData)
            Else
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim PassRows As IEnumerator = dt.Rows.GetEnumerator()

            Dim Returnvalue As New ArrayList

            Do While (PassRows.MoveNext())
                Returnvalue.Add(RiempiStrutturaNotificaFattEleSuppl(PassRows))
            Loop


            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoNotifica(ByVal Chiave As Integer) As AllegatoNotifica
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Returnvalue As AllegatoNotifica = RecuperaAllegatoNotifica(DBData, Chiave)

            DBData.Close()

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaAllegatoNotifica(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As AllegatoNotifica
        Try
            Return RecuperaAllegatoNotifica(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoNotifica
        Try
            ' Chiave is an Integer written into the text as digits, and DITTA stays the only ?
            ' parameter.
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl_al WHERE (DITTA IS NULL OR DITTA  = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" &
                                        " AND CHIAVE =" & Chiave

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData)
            Else
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim PassRows As IEnumerator = dt.Rows.GetEnumerator()

            Dim Returnvalue As AllegatoNotifica = Nothing

            ' If several rows share the key, the last one read wins. With no row the result is
            ' Nothing, the same as after an error.
            Do While (PassRows.MoveNext())
                Returnvalue = RiempiStrutturaAllegatoNotifica(PassRows)
            Loop

            Return Returnvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
