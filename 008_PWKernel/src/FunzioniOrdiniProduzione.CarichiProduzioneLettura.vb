' Reads production load rows from the dt_ordprz_prog_gg view and inserts new ones. Each reader
' comes as three overloads: one opens and closes its own connection from Login.DBAziendaString,
' one borrows an open connection, and one takes a connection plus an optional transaction and does
' the work. For every row read, that last overload runs two scalar queries for the first and last
' DATA, over the row's program when CHIAVEPROGRAMMA is above zero and over its phase otherwise. It
' passes the row and those bounds to RiempiStrutturaCaricoProduzione. Failures are logged with
' Utility.LogRecord and Login.Utente and become Nothing, or 0 for the insert, which commits only
' when a positive key comes back.
Imports System.Math
Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Partial Public Class FunzioniOrdiniProduzione

#Region "Metodi Utente"


#Region "Metodi per OrdineProduzione"

    ''' <summary>
    ''' Owns the connection for this one call: it opens it, delegates with no transaction and closes
    ''' it again. A Nothing result means an error was logged, while an empty list means the plant
    ''' has no rows on that day, so callers must test for both.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneImpianto(ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passing Nothing as the transaction makes the worker overload build plain commands
            ' bound only to the connection.
            RecuperaCaricoProduzioneImpianto = RecuperaCaricoProduzioneImpianto(DBdata, Nothing, Impianto, Data)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCaricoProduzioneImpianto = Nothing
        Finally
            ' Reached after an exception thrown between Open and the explicit Close, so the
            ' connection is not left open when the call fails.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection and never closes it, so the caller keeps ownership
    ''' of its lifetime and state.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneImpianto(ByRef DBdata As Odbc.OdbcConnection, ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Try
            Return RecuperaCaricoProduzioneImpianto(DBdata, Nothing, Impianto, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one structure per view row for the given plant and day, or Nothing if any query
    ''' fails. In that case the partly built list is thrown away. Impianto is bound as a parameter,
    ''' but Data is written into the SQL text as an integer.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneImpianto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Try
            Dim RigheOrdine As New ArrayList
            'leggo le righe della vista dt_ordprz_prog_gg
            Dim SQL As String = "SELECT * FROM dt_ordprz_prog_gg WHERE IMPIANTO=? AND DATA=" & Data
            ' DATA is fixed by the filter, so the effective order is order, phase, program, then
            ' row type descending. Among rows with equal keys, 'PP' comes before 'OR', then 'OP',
            ' then 'OL'.
            SQL = SQL & " ORDER BY DATA,CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,TIPORIGA DESC"

            Dim SQLComm As Odbc.OdbcCommand

            If DBdataTran Is Nothing Then
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' ODBC matches ? markers by position, so the name given here is not used. If(Impianto,
            ' "") turns a Nothing plant into an empty string, so the filter compares against ""
            ' instead of failing on a null value.
            SQLComm.Parameters.AddWithValue("IMPIANTO", If(Impianto, ""))
            Dim SQLDA As New Odbc.OdbcDataAdapter(SQLComm)
            Dim DTB As New DataTable
            Dim DRR As DataRow
            ' Fill runs the command on the connection given to the command, so DBdata must already
            ' be open. Inside a transaction, it also sees rows that the transaction has not
            ' committed yet.
            SQLDA.Fill(DTB)
            'per ogni riga creo la struttura
            For Each DRR In DTB.Rows
                Dim DataInizio As Integer = 0
                Dim DataFine As Integer = 0
                Dim DataMinFase As Integer = 0
                Dim DataMaxFase As Integer = 0
                ' A programmed row gets its span from the whole program and leaves the phase
                ' bounds at 0. An unprogrammed row does the reverse. Both scalar queries ignore
                ' IMPIANTO, so a span can include days worked on other plants.
                If DRR.Item("CHIAVEPROGRAMMA") > 0 Then
                    'riga programmata
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If

                    ' The Object returned by ExecuteScalar is converted implicitly to Integer.
                    ' Example: if program 15 has rows on DATA 100, 102 and 105, DataInizio becomes
                    ' 100 and the MAX query below gives DataFine 105.
                    DataInizio = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataFine = SQLComm.ExecuteScalar
                Else
                    ' For a phase with rows on DATA 200 and 204, DataMinFase is 200 and
                    ' DataMaxFase is 204, while DataInizio and DataFine stay 0.
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMinFase = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMaxFase = SQLComm.ExecuteScalar
                End If
                ' Each view row costs two extra queries, so a plant-day with 10 rows runs 21
                ' queries in total on the same connection and transaction.
                RigheOrdine.Add(RiempiStrutturaCaricoProduzione(DRR, DataInizio, DataFine, DataMinFase, DataMaxFase))
            Next
            Return RigheOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the plant reader, for every row belonging to one program key.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneDaProgramma(ByVal ChiaveProgramma As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Assigning to the function name sets the return value, so the explicit Close that
            ' follows still runs before the method exits.
            RecuperaListaCarichiProduzioneDaProgramma = RecuperaListaCarichiProduzioneDaProgramma(DBdata, Nothing, ChiaveProgramma)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaCarichiProduzioneDaProgramma = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant: the connection stays open afterwards, and Nothing signals a
    ''' logged failure.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneDaProgramma(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveProgramma As Integer) As ArrayList
        Try
            Return RecuperaListaCarichiProduzioneDaProgramma(DBdata, Nothing, ChiaveProgramma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every row returned here shares ChiaveProgramma. When that key is above zero, each row takes
    ''' the programmed branch and repeats the same MIN and MAX queries, so all the rows get
    ''' identical DataInizio and DataFine.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneDaProgramma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveProgramma As Integer) As ArrayList
        Try
            Dim RigheOrdine As New ArrayList
            'leggo le righe della vista dt_ordprz_prog_gg
            Dim SQL As String = "SELECT * FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & ChiaveProgramma


            Dim SQLComm As Odbc.OdbcCommand

            If DBdataTran Is Nothing Then
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim SQLDA As New Odbc.OdbcDataAdapter(SQLComm)
            Dim DTB As New DataTable
            Dim DRR As DataRow
            SQLDA.Fill(DTB)
            'per ogni riga creo la struttura
            For Each DRR In DTB.Rows
                Dim DataInizio As Integer = 0
                Dim DataFine As Integer = 0
                Dim DataMinFase As Integer = 0
                Dim DataMaxFase As Integer = 0
                ' For this query the test gives the same result for every row, since the WHERE
                ' clause fixes CHIAVEPROGRAMMA.
                If DRR.Item("CHIAVEPROGRAMMA") > 0 Then
                    'riga programmata
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If

                    DataInizio = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataFine = SQLComm.ExecuteScalar
                Else
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMinFase = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMaxFase = SQLComm.ExecuteScalar
                End If
                ' With N rows and a positive program key, this issues 2N identical scalar queries
                ' besides the main one.
                RigheOrdine.Add(RiempiStrutturaCaricoProduzione(DRR, DataInizio, DataFine, DataMinFase, DataMaxFase))
            Next
            Return RigheOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to read one program's rows, limited to one row type.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneDaProgrammaTipo(ByVal ChiaveProgramma As Integer, ByVal TipoRiga As TipoRigaCaricoProduzione) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaListaCarichiProduzioneDaProgrammaTipo = RecuperaListaCarichiProduzioneDaProgrammaTipo(DBdata, Nothing, ChiaveProgramma, TipoRiga)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaCarichiProduzioneDaProgrammaTipo = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant of the typed program reader. It never closes DBdata.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneDaProgrammaTipo(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveProgramma As Integer, ByVal TipoRiga As TipoRigaCaricoProduzione) As ArrayList
        Try
            Return RecuperaListaCarichiProduzioneDaProgrammaTipo(DBdata, Nothing, ChiaveProgramma, TipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same program query as the untyped reader, then narrows it by the row type code
    ''' before running it and computing spans per row.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneDaProgrammaTipo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal TipoRiga As TipoRigaCaricoProduzione) As ArrayList
        Try
            Dim RigheOrdine As New ArrayList
            'leggo le righe della vista dt_ordprz_prog_gg
            Dim SQL As String = "SELECT * FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & ChiaveProgramma
            ' Maps each enum value to its two-letter TIPORIGA code. A value matching none of the
            ' four cases adds no filter, so the call then returns every row of the program, like
            ' the untyped reader.
            Select Case TipoRiga
                Case TipoRigaCaricoProduzione.OrdineProduzioneProgrammato
                    SQL = SQL & " AND TIPORIGA='OP'"
                Case TipoRigaCaricoProduzione.OridineProduzionePrevisione
                    SQL = SQL & " AND TIPORIGA='OL'"
                Case TipoRigaCaricoProduzione.OridineProduzioneRilevato
                    SQL = SQL & " AND TIPORIGA='OR'"
                Case TipoRigaCaricoProduzione.PropostaProduzione
                    SQL = SQL & " AND TIPORIGA='PP'"
            End Select

            Dim SQLComm As Odbc.OdbcCommand

            If DBdataTran Is Nothing Then
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim SQLDA As New Odbc.OdbcDataAdapter(SQLComm)
            Dim DTB As New DataTable
            Dim DRR As DataRow
            SQLDA.Fill(DTB)
            'per ogni riga creo la struttura
            For Each DRR In DTB.Rows
                Dim DataInizio As Integer = 0
                Dim DataFine As Integer = 0
                Dim DataMinFase As Integer = 0
                Dim DataMaxFase As Integer = 0
                ' The row type filter does not change this branch: programmed rows still get the
                ' span of the whole program, counting rows of all types.
                If DRR.Item("CHIAVEPROGRAMMA") > 0 Then
                    'riga programmata
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If

                    DataInizio = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataFine = SQLComm.ExecuteScalar
                Else
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMinFase = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMaxFase = SQLComm.ExecuteScalar
                End If
                RigheOrdine.Add(RiempiStrutturaCaricoProduzione(DRR, DataInizio, DataFine, DataMinFase, DataMaxFase))
            Next
            Return RigheOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a single load row by its CHIAVE, with its own connection that is closed again in every
    ''' case.
    ''' </summary>
    Public Function RecuperaCaricoProduzione(ByVal ChiaveCaricoProd As Integer) As CaricoProduzione
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaCaricoProduzione = RecuperaCaricoProduzione(DBdata, Nothing, ChiaveCaricoProd)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing here can mean either a logged error or no row with that key, since the
            ' worker overload returns Nothing in both cases.
            RecuperaCaricoProduzione = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant of the single-row reader.
    ''' </summary>
    Public Function RecuperaCaricoProduzione(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveCaricoProd As Integer) As CaricoProduzione
        Try
            Return RecuperaCaricoProduzione(DBdata, Nothing, ChiaveCaricoProd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches the key, because Carico is only assigned inside the
    ''' loop.
    ''' </summary>
    Public Function RecuperaCaricoProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCaricoProd As Integer) As CaricoProduzione
        Try
            Dim Carico As CaricoProduzione = Nothing
            'leggo le righe della vista dt_ordprz_prog_gg
            Dim SQL As String = "SELECT * FROM dt_ordprz_prog_gg WHERE CHIAVE=" & ChiaveCaricoProd


            Dim SQLComm As Odbc.OdbcCommand

            If DBdataTran Is Nothing Then
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim SQLDA As New Odbc.OdbcDataAdapter(SQLComm)
            Dim DTB As New DataTable
            Dim DRR As DataRow
            SQLDA.Fill(DTB)
            'per ogni riga creo la struttura
            For Each DRR In DTB.Rows
                Dim DataInizio As Integer = 0
                Dim DataFine As Integer = 0
                Dim DataMinFase As Integer = 0
                Dim DataMaxFase As Integer = 0
                ' The span logic matches the list readers, so a single row gets the same bounds it
                ' would get inside a list.
                If DRR.Item("CHIAVEPROGRAMMA") > 0 Then
                    'riga programmata
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If

                    DataInizio = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEPROGRAMMA=" & DRR.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataFine = SQLComm.ExecuteScalar
                Else
                    SQL = "SELECT MIN(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMinFase = SQLComm.ExecuteScalar
                    SQL = "SELECT MAX(DATA) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=" & DRR.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata)
                    Else
                        SQLComm = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    End If
                    DataMaxFase = SQLComm.ExecuteScalar
                End If
                Carico = RiempiStrutturaCaricoProduzione(DRR, DataInizio, DataFine, DataMinFase, DataMaxFase)
            Next

            ' Carico is still Nothing here when the view held no row for ChiaveCaricoProd.
            Return Carico
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one load row in its own transaction and returns the new key. It returns 0 on any
    ''' failure, so callers should treat 0 as "not inserted".
    ''' </summary>
    Public Function InserisciCaricoProduzione(ByVal TipoRiga As FunzioniOrdiniProduzione.TipoRigaCaricoProduzione, ByVal Data As Integer, ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal ChiaveProgramma As Integer, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal TempoTotale As Decimal, ByVal Impianto As String, ByVal LineaProduzione As String, ByVal Reparto As String) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is opened before the worker overload is called, so that overload's
            ' statements commit or roll back together.
            DBdataTran = DBdata.BeginTransaction
            Dim Chiave As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, TipoRiga, Data, ChiaveOrdine, ChiaveFase, ChiaveProgramma, CodiceProdotto, UM, Quantita, TempoTotale, Impianto, LineaProduzione, Reparto)
            ' A key of zero or below counts as failure even when no exception was raised.
            If Chiave <= 0 Then
                ' Throwing sends the failure through the same Catch as database errors, so the
                ' transaction is rolled back and the message text is logged.
                Throw New Exception("er_InserisciCaricoProduzione")
            Else
                ' Commit comes before Close; closing first would leave the insert uncommitted.
                DBdataTran.Commit()
                DBdata.Close()
                Return Chiave
            End If
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so the test avoids
            ' calling Rollback on a transaction that was never started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Closes the connection on the failure path; the success path has already closed it
            ' before returning.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
#End Region

#End Region

End Class
