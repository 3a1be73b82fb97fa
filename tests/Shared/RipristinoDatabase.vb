' Each test leaves the test database as it found it: after the test, every table that the test (or the site it called)
' changed gets back the rows it held before the test, so the rows the test made go; the archive's files it wrote go too
' (the numbers of the documents they belong to come back with their counters)
<Assembly: RipristinoDatabase>

''' <summary>
''' Applied to the whole assembly by the attribute line above, so xUnit calls Before and After
''' around every test in it. A table's rows are copied only when its checksum differs from the
''' checksum of the copy already held, and After rewrites only the tables whose checksum moved
''' during the test.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public Class RipristinoDatabaseAttribute
    Inherits Xunit.Sdk.BeforeAfterTestAttribute

    ''' <summary>
    ''' Table name to (checksum when copied, copied rows); kept across tests, so a table that After
    ''' put back returns to the same checksum and the next Before reuses the copy instead of reading
    ''' it again.
    ''' </summary>
    Private Shared ReadOnly Copie As New Dictionary(Of String, KeyValuePair(Of Long, DataTable))
    ''' <summary>
    ''' Checksums taken by the latest Before; After compares against these, so the two calls must
    ''' come in pairs.
    ''' </summary>
    Private Shared Prima As Dictionary(Of String, Long)
    Private Shared FilePrima As HashSet(Of String)
    Private Shared ReadOnly Archivio As String = IO.Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "Archivio")

    Private Shared Function Apri() As Odbc.OdbcConnection
        Dim C As New Odbc.OdbcConnection(TestDb.ConnString)
        C.Open()
        Return C
    End Function

    ''' <summary>
    ''' Lists the base tables of the connected database, then asks for all their checksums in one
    ''' CHECKSUM TABLE statement. An empty database returns at once, before an empty table list
    ''' could be sent.
    ''' </summary>
    Private Shared Function Somme(C As Odbc.OdbcConnection) As Dictionary(Of String, Long)
        Dim Tabelle As New List(Of String)
        Using Cmd As New Odbc.OdbcCommand("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_TYPE = 'BASE TABLE'", C), R = Cmd.ExecuteReader()
            While R.Read()
                Tabelle.Add(R.GetString(0))
            End While
        End Using
        Dim S As New Dictionary(Of String, Long)
        If Tabelle.Count = 0 Then Return S
        Using Cmd As New Odbc.OdbcCommand("CHECKSUM TABLE " & String.Join(", ", Tabelle.Select(Function(T) "`" & T & "`")), C), R = Cmd.ExecuteReader()
            While R.Read()
                ' Column 0 holds "database.table"; keeping the text after the first dot leaves the
                ' bare table name, e.g. "pwnet.an_utenti" gives "an_utenti". A NULL checksum is
                ' stored as -1.
                S(CStr(R(0)).Substring(CStr(R(0)).IndexOf("."c) + 1)) = If(IsDBNull(R(1)), -1L, Convert.ToInt64(R(1)))
            End While
        End Using
        Return S
    End Function

    Private Shared Function FileArchivio() As HashSet(Of String)
        Return New HashSet(Of String)(If(IO.Directory.Exists(Archivio), IO.Directory.GetFiles(Archivio, "*", IO.SearchOption.AllDirectories), {}))
    End Function

    Public Overrides Sub Before(Metodo As Reflection.MethodInfo)
        Using C = Apri()
            Prima = Somme(C)
            For Each T In Prima
                Dim Copia As KeyValuePair(Of Long, DataTable) = Nothing
                If Copie.TryGetValue(T.Key, Copia) AndAlso Copia.Key = T.Value Then Continue For
                Dim Righe As New DataTable
                Using A As New Odbc.OdbcDataAdapter("SELECT * FROM `" & T.Key & "`", C)
                    A.Fill(Righe)
                End Using
                Copie(T.Key) = New KeyValuePair(Of Long, DataTable)(T.Value, Righe)
            Next
        End Using
        ' The archive's file list is taken after the copies, as the state After compares against.
        FilePrima = FileArchivio()
    End Sub

    Public Overrides Sub After(Metodo As Reflection.MethodInfo)
        Using C = Apri()
            ' Foreign key checks are off on this connection, so tables can be emptied and refilled
            ' in any order.
            Using Cmd As New Odbc.OdbcCommand("SET FOREIGN_KEY_CHECKS = 0", C)
                Cmd.ExecuteNonQuery()
            End Using
            For Each T In Somme(C)
                Dim Somma As Long
                If Prima.TryGetValue(T.Key, Somma) AndAlso Somma = T.Value Then Continue For
                Using Cmd As New Odbc.OdbcCommand("DELETE FROM `" & T.Key & "`", C)
                    Cmd.ExecuteNonQuery()
                End Using
                ' A table that did not exist in Before has no copy and stays empty after its rows
                ' are deleted.
                If Not Prima.ContainsKey(T.Key) Then Continue For
                Dim Righe = Copie(T.Key).Value
                Dim Colonne = Righe.Columns.Cast(Of DataColumn)()
                ' One INSERT with positional ? markers in DataTable column order; ODBC binds by
                ' position, so each row's ItemArray values, added unnamed in that same order, fill
                ' the markers.
                Dim SQL = "INSERT INTO `" & T.Key & "` (" & String.Join(", ", Colonne.Select(Function(Col) "`" & Col.ColumnName & "`")) &
                    ") VALUES (" & String.Join(", ", Colonne.Select(Function(Col) "?")) & ")"
                For Each Riga As DataRow In Righe.Rows
                    Using Cmd As New Odbc.OdbcCommand(SQL, C)
                        For Each V In Riga.ItemArray
                            Cmd.Parameters.AddWithValue("", V)
                        Next
                        Cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
        ' Only files that appeared during the test are removed; files the test deleted are not
        ' brought back.
        For Each F In FileArchivio()
            If Not FilePrima.Contains(F) Then IO.File.Delete(F)
        Next
    End Sub
End Class
