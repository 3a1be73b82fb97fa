' Reads and writes hour recordings in dt_ordprz_ril for production orders: it lists the recordings
' for a department, employee, order and component over a date range, checks that a start date and
' time falls before an end, totals the cost of a component's recordings, and inserts new
' recordings. Overloads without connection arguments open their own. The read overload passes no
' transaction. The insert overloads open a transactional write connection and a separate read
' connection, delegate, commit only on a positive ID and roll back otherwise. Integer dates are
' yyyyMMdd and are joined with hours and minutes into DateTime values before delegation. Errors
' are logged for Login.Utente and returned as Nothing, False, -1.0 or -1.
Option Strict Off
Option Explicit On

Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Globalization

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Overload for callers with no open transaction; the other overload then builds its command on
    ''' the connection alone.
    ''' </summary>
    Public Function RecuperaRilevazioniDaRepartoDipendenteCommessaDate(ByRef DBdata As OdbcConnection,
                                                                   ByVal Reparto As String,
                                                                   ByVal CodiceDipendente As String,
                                                                   ByVal CodiceCommessa As String,
                                                                   ByVal ChiaveComponente As Integer,
                                                                   ByVal DataInizio As Integer,
                                                                   ByVal DataFine As Integer) As List(Of FunzioniOrdiniProduzione.RilevazioneOre)
        Try
            ' A variable is needed because the other overload takes the transaction ByRef.
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaRilevazioniDaRepartoDipendenteCommessaDate(DBdata, DBdataTran, Reparto, CodiceDipendente, CodiceCommessa, ChiaveComponente, DataInizio, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing, not an empty list, signals failure; the inner overload also returns Nothing
            ' on its own errors.
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRilevazioniDaRepartoDipendenteCommessaDate(ByRef DBdata As OdbcConnection,
                                                                   ByRef DBdataTran As OdbcTransaction,
                                                                   ByVal Reparto As String,
                                                                   ByVal CodiceDipendente As String,
                                                                   ByVal CodiceCommessa As String,
                                                                   ByVal ChiaveComponente As Integer,
                                                                   ByVal DataInizio As Integer,
                                                                   ByVal DataFine As Integer) As List(Of FunzioniOrdiniProduzione.RilevazioneOre)
        Try
            Dim ListaRilevazioniOre As New List(Of RilevazioneOre)
            Dim Sql As String

            ' ODBC placeholders are positional, so the AddWithValue calls below must follow the
            ' order of the ? marks; their names are not matched. Rows with a null or empty DITTA
            ' match every company as well as the logged-in one.
            Sql = "SELECT * FROM dt_ordprz_ril WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            Sql = Sql & " AND REPARTO=?"
            Sql = Sql & " AND CODICEDIPENDENTE=?"
            Sql = Sql & " AND CODICECOMMESSA=?"
            ' ChiaveComponente is an Integer, so concatenating it yields only digits.
            Sql = Sql & " AND CHIAVECOMPONENTE=" & CStr(ChiaveComponente)
            ' Only the date part of DATAORAINIZIO is compared, so a recording starting at any time
            ' on DataInizio's day is included.
            Sql = Sql & " AND " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & " >= " & Utility.SQL_IntToDate(CStr(DataInizio))
            ' The end bound is inclusive on DATAORAFINE's date, so a recording must both start on
            ' or after DataInizio and end on or before DataFine; one running past DataFine is left
            ' out.
            Sql = Sql & " AND " & Utility.SQL_DateTimeToDate("DATAORAFINE") & " <=" & Utility.SQL_IntToDate(CStr(DataFine))
            Sql = Sql & " ORDER BY DATAORAINIZIO,DATAORAFINE"
            Dim Cmd As OdbcCommand = Nothing
            ' With a transaction pending on the connection, the command is enlisted in it so the
            ' read runs inside the caller's unit of work.
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(Sql, DBdata)
            End If
            ' Null strings become empty, so a Nothing argument matches only rows whose column
            ' holds an empty string.
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@REPARTO", If(Reparto, ""))
            Cmd.Parameters.AddWithValue("@CODICEDIPENDENTE", If(CodiceDipendente, ""))
            Cmd.Parameters.AddWithValue("@CODICECOMMESSA", If(CodiceCommessa, ""))
            Dim Da As New OdbcDataAdapter(Cmd)
            ' definizione datasource
            Dim Ds As New DataTable
            ' Fill opens the connection if it is closed and restores its earlier state afterwards.
            Da.Fill(Ds)

            'caricamento dati in struttura dati

            For Each Rilevazione As DataRow In Ds.Rows
                ' No matching rows gives an empty list, which is distinct from the Nothing
                ' returned on error.
                ListaRilevazioniOre.Add(RiempiStrutturaRilevazioneOre(Rilevazione))
            Next
            Return ListaRilevazioniOre
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' There is no As clause, so under Option Strict Off the result is a boxed Boolean typed as
    ''' Object. It is True only when the start is strictly earlier than the end.
    ''' </summary>
    Public Function ControllaValiditaDataOra(ByVal DataInizio As Integer,
                                             ByVal OraInizio As Integer,
                                             ByVal MinutiInizio As Integer,
                                             ByVal DataFine As Integer,
                                             ByVal OraFine As Integer,
                                             ByVal MinutiFine As Integer)
        Try
            ' For example, hour 8 and minute 5 become "08:05:00" after the date digits. A date
            ' that is not eight valid yyyyMMdd digits, or an hour or minute out of range, makes
            ' ParseExact throw, and the catch turns that into False.
            Dim DataOraInizio As DateTime = DateTime.ParseExact(DataInizio & " " & OraInizio.ToString.PadLeft(2, "0"c) & ":" & MinutiInizio.ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())
            Dim DataOraFine As DateTime = DateTime.ParseExact(DataFine & " " & OraFine.ToString.PadLeft(2, "0"c) & ":" & MinutiFine.ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())

            ' Equal start and end give False, so zero-length intervals are rejected.
            If DataOraInizio < DataOraFine Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sums CostoOrario × TotaleOre over the component's recordings; for example, 2.5 h at 20 plus
    ''' 1 h at 30 gives 80. Recordings with zero or negative hours add nothing, and -1.0 separates
    ''' failure from a genuine total of 0.
    ''' </summary>
    Private Function CalcolaPrezzoTotaleRilevazioniSuComponente(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal CodiceCommessa As String,
                                                                ByVal ChiaveComponente As Integer) As Double
        Try
            Dim CostoTotaleRilevazioni As Double = 0.0
            Dim ListaRilevazioniSulComponente As ArrayList = RecuperaRilevazioniSulComponente(DBdata, DBdataTran, CodiceCommessa, ChiaveComponente, Nothing)

            ' Under Option Strict Off, each ArrayList element is cast to RilevazioneOre at run
            ' time; an element of another type throws and ends in the -1.0 path.
            For Each Rilevazione As RilevazioneOre In ListaRilevazioniSulComponente
                If Rilevazione.TotaleOre > 0.0 Then
                    CostoTotaleRilevazioni += Rilevazione.CostoOrario * Rilevazione.TotaleOre
                End If
            Next
            Return CostoTotaleRilevazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1.0
        End Try
    End Function
    Public Function InserisciRilevazioneOreCYVINOR(ByVal DataInizio As Integer,
                                 ByVal OraInizio As Integer,
                                 ByVal MinutiInizio As Integer,
                                 ByVal DataFine As Integer,
                                 ByVal OraFine As Integer,
                                 ByVal MinutiFine As Integer,
                                 ByVal CodiceDipendente As String,
                                 ByVal CodiceCommessa As String,
                                 ByVal ChiaveComponente As Integer,
                                 ByVal CodiceCentroDiLavoro As String,
                                 ByVal Nota As String,
                                 ByVal AggiornaOrdine As Boolean,
                                 ByVal AggiornaFase As Boolean,
                                 ByVal InserisciRichieste As Boolean) As Integer
        ' Two connections from the same string: DBdata carries the transaction for writes, and
        ' DBdataRead serves reads outside it.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection


        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts before delegating, so every write made by the inner overload
            ' commits or rolls back together.
            DBdataTran = DBdata.BeginTransaction


            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            Dim IDNuovaRilevazione As Integer = InserisciRilevazioneOreCYVINOR(DBdataRead, DBdata, DBdataTran, DataInizio, OraInizio, MinutiInizio, DataFine, OraFine, MinutiFine, CodiceDipendente, CodiceCommessa, ChiaveComponente, CodiceCentroDiLavoro, Nota, AggiornaOrdine, AggiornaFase, InserisciRichieste)

            ' A non-positive ID is turned into an exception so the catch rolls the transaction
            ' back.
            If IDNuovaRilevazione <= 0 Then
                Throw New Exception("er_InserisciRilevazioneOreCYVINOR")
            End If

            DBdataTran.Commit()

            DBdata.Close()
            DBdataRead.Close()
            Return IDNuovaRilevazione
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction threw, so there is nothing
            ' to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes whatever the exception path left open; after a normal return both are already
            ' closed and the state checks skip them.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's connections and transaction and never commits or rolls back, so the caller
    ''' owns the outcome. A -1 result makes the wrapping overloads roll back.
    ''' </summary>
    Public Function InserisciRilevazioneOreCYVINOR(ByRef DBdataRead As OdbcConnection,
                                                 ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction,
                                                 ByVal DataInizio As Integer,
                                                 ByVal OraInizio As Integer,
                                                 ByVal MinutiInizio As Integer,
                                                 ByVal DataFine As Integer,
                                                 ByVal OraFine As Integer,
                                                 ByVal MinutiFine As Integer,
                                                 ByVal CodiceDipendente As String,
                                                 ByVal CodiceCommessa As String,
                                                 ByVal ChiaveComponente As Integer,
                                                 ByVal CodiceCentroDiLavoro As String,
                                                 ByVal Nota As String,
                                                 ByVal AggiornaOrdine As Boolean,
                                                 ByVal AggiornaFase As Boolean,
                                                 ByVal InserisciRichieste As Boolean) As Integer

        Try
            ' Same conversion as ControllaValiditaDataOra; a malformed date or time returns -1
            ' before any database work.
            Dim DataOraInizio As DateTime = DateTime.ParseExact(DataInizio & " " & OraInizio.ToString.PadLeft(2, "0"c) & ":" & MinutiInizio.ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())
            Dim DataOraFine As DateTime = DateTime.ParseExact(DataFine & " " & OraFine.ToString.PadLeft(2, "0"c) & ":" & MinutiFine.ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())

            Return InserisciRilevazioneOreCYVINOR(DBdataRead, DBdata, DBdataTran, DataOraInizio, DataOraFine, CodiceDipendente, CodiceCommessa, ChiaveComponente, CodiceCentroDiLavoro, Nota, AggiornaOrdine, AggiornaFase, InserisciRichieste)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' DateTime entry point with the same open, delegate, commit or rollback sequence as the
    ''' integer overload, skipping the string parsing.
    ''' </summary>
    Public Function InserisciRilevazioneOreCYVINOR(ByVal DataOraInizio As DateTime,
                                                 ByVal DataOraFine As DateTime,
                                 ByVal CodiceDipendente As String,
                                 ByVal CodiceCommessa As String,
                                 ByVal ChiaveComponente As Integer,
                                 ByVal CodiceCentroDiLavoro As String,
                                 ByVal Nota As String,
                                 ByVal AggiornaOrdine As Boolean,
                                 ByVal AggiornaFase As Boolean,
                                 ByVal InserisciRichieste As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction


            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            Dim IDNuovaRilevazione As Integer = InserisciRilevazioneOreCYVINOR(DBdataRead, DBdata, DBdataTran, DataOraInizio, DataOraFine, CodiceDipendente, CodiceCommessa, ChiaveComponente, CodiceCentroDiLavoro, Nota, AggiornaOrdine, AggiornaFase, InserisciRichieste)

            ' As in the integer overload, a non-positive ID forces a rollback through the catch.
            If IDNuovaRilevazione <= 0 Then
                Throw New Exception("er_InserisciRilevazioneOreCYVINOR")
            End If

            DBdataTran.Commit()

            DBdata.Close()
            DBdataRead.Close()
            Return IDNuovaRilevazione
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try

    End Function

End Class

End Namespace
