' Reads records from an_prz_pause and maps each row to a PausaProduzione, either one by code or
' all of them into a SortedList keyed by code. Each lookup has three overloads: one opens and
' closes its own connection from Login.DBAziendaString, one uses a connection the caller supplies,
' and both pass on to the overload that also takes a transaction. Rows are limited to those shared
' by all companies (DITTA null or blank) plus those of Login.Azienda. Errors are logged with
' Login.Utente and returned as Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagrafiche
    ''' <summary>
    ''' Copies one row into a new PausaProduzione. If reading any column fails, the error is logged
    ''' and Nothing is returned for that row.
    ''' </summary>
    Private Function RiempiStrutturaPausaProduzione(ByVal DBRead As IDataReader) As PausaProduzione
        Try
            Dim PP As New PausaProduzione
            With PP
                .Codice = DBRead("CODICE")
                ' Appending "" turns a DBNull description into an empty string.
                .Descrizione = DBRead("DESCRIZIONE") & ""

                ' A null or blank TIPOPAUSA becomes "" after the append and trim. The match is
                ' case-sensitive: only "S" gives Straordinaria, while "s", "O", "" or any other
                ' value gives Ordinaria.
                Select Case (DBRead("TIPOPAUSA") & "").trim
                    Case "O" : .TipoPausa = TipoPausaProduzione.Ordinaria
                    Case "S" : .TipoPausa = TipoPausaProduzione.Straordinaria
                    Case Else : .TipoPausa = TipoPausaProduzione.Ordinaria
                End Select
            End With
            Return PP
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaPausaProduzione(ByVal Codice As String) As PausaProduzione
        ' This overload owns its connection. It opens it here and closes it on success, and
        ' Finally closes it again if an exception left it open.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RM As PausaProduzione = RecuperaPausaProduzione(DBdata, Nothing, Codice)
            DBdata.Close()
            Return RM
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaPausaProduzione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As PausaProduzione
        Try
            Return RecuperaPausaProduzione(DBdata, Nothing, Codice)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaPausaProduzione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As PausaProduzione
        Try
            ' This object is returned unchanged when no row matches. A missing code therefore
            ' gives an empty PausaProduzione, while Nothing signals an error.
            Dim RM As New PausaProduzione
            Dim strSQL As String

            strSQL = "SELECT * FROM an_prz_pause WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL &= " AND CODICE=?"

            Dim Comando As OdbcCommand
            ' A command on a connection with a pending transaction must be enlisted in that
            ' transaction, so the transaction is attached when one is supplied.
            If Not DBTran Is Nothing Then
                Comando = New OdbcCommand(strSQL, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(strSQL, DBdata)
            End If
            ' ODBC binds ? placeholders by position, not by name, so these two additions must stay
            ' in the same order as DITTA and CODICE in the SQL. A Nothing Login.Azienda becomes
            ' "", and then only shared rows match.
            Comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("CODICE", If(Codice, ""))
            Dim adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            adapter.Fill(Tabella)
            Dim DBRead As IDataReader = Tabella.CreateDataReader()
            ' If a shared row and a company row carry the same code, the last row read wins. With
            ' no ORDER BY, the database decides that order.
            While DBRead.Read
                RM = RiempiStrutturaPausaProduzione(DBRead)
            End While
            DBRead.Close()
            Return RM
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashPauseProduzione() As SortedList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Valore As SortedList = RecuperaHashPauseProduzione(DBdata, Nothing)
            DBdata.Close()
            Return Valore
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaHashPauseProduzione(ByRef DBdata As OdbcConnection) As SortedList
        Try
            Return RecuperaHashPauseProduzione(DBdata, Nothing)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashPauseProduzione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As SortedList
        Try
            Dim ElencoPausePrz As New SortedList
            Dim strSQL As String

            strSQL = "SELECT * FROM an_prz_pause WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            Dim Comando As OdbcCommand
            If Not DBTran Is Nothing Then
                Comando = New OdbcCommand(strSQL, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(strSQL, DBdata)
            End If
            Comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            adapter.Fill(Tabella)
            Dim DBRead As IDataReader = Tabella.CreateDataReader()
            While DBRead.Read
                ' Rows whose CODICE is null or blank are skipped.
                If (DBRead("CODICE") & "").Trim <> "" Then
                    ' A code present both as shared and for this company keeps the company row.
                    If Not ElencoPausePrz.ContainsKey(DBRead("CODICE")) OrElse (DBRead("DITTA") & "").Trim <> "" Then
                        ' The indexer adds or overwrites. If a shared P1 is read before the
                        ' company P1, the company row overwrites it. If the company P1 comes
                        ' first, the later shared P1 fails both tests and is skipped.
                        ElencoPausePrz(DBRead("CODICE")) = RiempiStrutturaPausaProduzione(DBRead)
                    End If
                End If

            End While
            DBRead.Close()
            Return ElencoPausePrz
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
