' Builds and maintains a per-plant production calendar in dt_calendar_prz, and does date
' arithmetic over its working days. Each row holds one date for one plant, with its day type ('L',
' 'F' or 'V'), working hours, start and end times and a PROGRESSIVO counter. The counter goes up
' only on working days ('L' with hours above zero), so a non-working day repeats the number of the
' working day before it. Most public entry points come in pairs: one opens its own connection (and
' a transaction when it writes), then hands off to an overload that takes the caller's connection
' and transaction, so several steps can share one unit of work. Every failure is logged with the
' current user and turned into False, Nothing or 0, so callers must test the result.
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan

Imports System.Data
Imports System.Data.Odbc
Imports System.Linq

Partial Public Class FunzioniCalendario

    ''' <summary>
    ''' Inserts the calendar row for one plant and date, deriving everything it needs. The day type
    ''' comes from dt_calendar_fest, the hours and times come from the weekday settings in
    ''' Parametri, and the key and counter come from the rows already stored. It returns True only
    ''' when exactly one row was inserted.
    ''' </summary>
    Private Function GeneraCalendarioProduzione_InserisciRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Impianto As String, ByVal Data As DateTime, ByVal Parametri As ParametriCalendario) As Boolean
        Try
            'leggo se in dt_calendar_fest esiste il giorno in oggetto e in caso di festa o ferie rispecchio il dato, altrimento è lavorativo
            Dim TipoGiorno As TipoGiornoCalendario = TipoGiornoCalendario.Lavorativo
            ' A row matches either on a recurring month and day or on an exact yyyyMMdd date.
            ' ExecuteScalar reads only the first column of the first matching row.
            Dim Sql As String = "SELECT TIPOFESTIVITA FROM dt_calendar_fest WHERE (MESE=" & Data.Month & " AND GIORNO=" & Data.Day & ")" & _
            " OR DATA=" & Data.ToString("yyyyMMdd")
            Dim Cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Appending "" turns a missing row (Nothing) or a DBNull into an empty string, so an
            ' unmatched date stays Lavorativo.
            Dim TipoFest As String = Cmd.ExecuteScalar() & ""
            ' Festivity codes 'A' and 'V' both become Festa, which is stored below as 'V'. Any
            ' code other than 'A', 'V' or 'F' leaves the day as Lavorativo.
            If TipoFest = "A" OrElse TipoFest = "V" Then
                TipoGiorno = TipoGiornoCalendario.Festa
            ElseIf TipoFest = "F" Then
                TipoGiorno = TipoGiornoCalendario.Ferie
            End If

            '*** verifico nei Parametri per il giorno lavorativo

            'bo dei parametri orari controllo per il giorno della settimana in corso le ore lavorative e setto ora inizio e fine
            Dim ORELAV As Integer = 0
            Dim oraIni As TimeSpan
            Dim oraFine As TimeSpan
            ' The day's hours and start/end times come only from the weekday. A holiday or
            ' vacation day therefore still stores that weekday's configured hours, and only its
            ' type marks it as non-working.
            Select Case Data.DayOfWeek
                Case DayOfWeek.Monday
                    ORELAV = Parametri.OreLavorativeLun
                    oraIni = Parametri.oraInizioLun
                    oraFine = Parametri.oraFineLun
                Case DayOfWeek.Tuesday
                    ORELAV = Parametri.OreLavorativeMar
                    oraIni = Parametri.oraInizioMar
                    oraFine = Parametri.oraFineMar
                Case DayOfWeek.Wednesday
                    ORELAV = Parametri.OreLavorativeMer
                    oraIni = Parametri.oraInizioMer
                    oraFine = Parametri.oraFineMer
                Case DayOfWeek.Thursday
                    ORELAV = Parametri.OreLavorativeGio
                    oraIni = Parametri.oraInizioGio
                    oraFine = Parametri.oraFineGio
                Case DayOfWeek.Friday
                    ORELAV = Parametri.OreLavorativeVen
                    oraIni = Parametri.oraInizioVen
                    oraFine = Parametri.oraFineVen
                Case DayOfWeek.Saturday
                    ORELAV = Parametri.OreLavorativeSab
                    oraIni = Parametri.oraInizioSab
                    oraFine = Parametri.oraFineSab
                Case DayOfWeek.Sunday
                    ORELAV = Parametri.OreLavorativeDom
                    oraIni = Parametri.oraInizioDom
                    oraFine = Parametri.oraFineDom
            End Select

            '*** inserisco il record
            'Setto la chiave automatica
            Dim ChiaveRiga As Integer = 1
            ' CHIAVE is the highest key in the whole table plus one, across all plants, or 1 when
            ' the table is empty.
            Sql = "SELECT MAX(CHIAVE) FROM dt_calendar_prz"
            Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim ChiaveStr As String = Cmd.ExecuteScalar() & ""
            If ChiaveStr <> "" Then ChiaveRiga = Integer.Parse(ChiaveStr) + 1
            'verifico se devo calcolare il progressivo
            Dim Progressivo As Integer = 1
            ' The counter starts from the highest PROGRESSIVO for this plant, whatever its date.
            ' It therefore follows date order only when days are inserted in ascending date order.
            Sql = "SELECT MAX(PROGRESSIVO) FROM dt_calendar_prz WHERE IMPIANTO=?"
            Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
            Dim ProgrStr As String = Cmd.ExecuteScalar() & ""
            If ProgrStr <> "" Then Progressivo = Integer.Parse(ProgrStr)
            ' Example: if the current maximum is 41, a working Monday with 8 hours gets 42. A
            ' Saturday with 0 hours, or a holiday, gets 41. When the plant has no rows yet, the
            ' first working day gets 2 and a first non-working day gets 1.
            If TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso ORELAV > 0 Then Progressivo += 1

            ' The ? placeholders are positional under ODBC and bind in the order the parameters
            ' are added below: user, program, company, then IMPIANTO. The parameter names do not
            ' matter.
            Sql = "INSERT INTO dt_calendar_prz (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql += "CHIAVE,DATA,ANNO,SETTIMANA,TIPOGIORNO,ORELAVORATIVE,PROGRESSIVO,IMPIANTO,ORAINIZIO,ORAFINE)"
            Sql += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Sql += ChiaveRiga & ","
            Sql += Data.ToString("yyyyMMdd") & ","
            Sql += Data.Year & ","
            Sql += Utility.WeekOfYear(Data) & ","
            Select Case TipoGiorno
                Case TipoGiornoCalendario.Lavorativo : Sql += "'L',"
                Case TipoGiornoCalendario.Ferie : Sql += "'F',"
                Case TipoGiornoCalendario.Festa : Sql += "'V',"
            End Select
            Sql += ORELAV & ","
            Sql += Progressivo & ","
            Sql += "?,"
            ' Times are written from the Hours and Minutes components without padding, so 08:05
            ' becomes '8:5:00'. Seconds are always written as zero.
            Sql += "'" & oraIni.Hours & ":" & oraIni.Minutes & ":00',"
            Sql += "'" & oraFine.Hours & ":" & oraFine.Minutes & ":00')"
            Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
            ' A row count other than 1 is raised as an exception, so it takes the same logging and
            ' False path as any database error.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_insert_dt_calendario_produzione")

            Return True

        Catch ex As Exception
            ' Nothing is rolled back here. Whether the partial insert is discarded depends on the
            ' caller not committing DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a calendar row with values the caller supplies, instead of values derived from
    ''' dt_calendar_fest and Parametri. PROGRESSIVO is stored exactly as passed and nothing later in
    ''' the table is renumbered, so the caller keeps the counter consistent.
    ''' </summary>
    Private Function GeneraCalendarioProduzione_InserisciRiga_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Impianto As String, ByVal Data As DateTime, ByVal TipoGiorno As TipoGiornoCalendario, ByVal OreLavorative As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, ByVal Progressivo As Integer, Optional ByVal ChiaveRiga As Integer = -1) As Boolean
        Try
            'Setto la chiave automatica se non m'arriva
            Dim Sql As String = ""
            Dim Cmd As Odbc.OdbcCommand
            ' A ChiaveRiga of zero or below, including the default -1, means the key is computed
            ' as the table-wide maximum plus one. This lets a caller that inserts many rows pass
            ' keys it tracks itself.
            If ChiaveRiga <= 0 Then
                ChiaveRiga = 1
                Sql = "SELECT MAX(CHIAVE) FROM dt_calendar_prz"
                Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                Dim ChiaveStr As String = Cmd.ExecuteScalar() & ""
                If ChiaveStr <> "" Then ChiaveRiga = Integer.Parse(ChiaveStr) + 1
            End If

            'inserimento record
            Sql = "INSERT INTO dt_calendar_prz (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql += "CHIAVE,DATA,ANNO,SETTIMANA,TIPOGIORNO,ORELAVORATIVE,PROGRESSIVO,IMPIANTO,ORAINIZIO,ORAFINE)"
            Sql += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Sql += ChiaveRiga & ","
            Sql += Data.ToString("yyyyMMdd") & ","
            Sql += Data.Year & ","
            Sql += Utility.WeekOfYear(Data) & ","
            Select Case TipoGiorno
                Case TipoGiornoCalendario.Lavorativo : Sql += "'L',"
                Case TipoGiornoCalendario.Ferie : Sql += "'F',"
                Case TipoGiornoCalendario.Festa : Sql += "'V',"
            End Select
            Sql += OreLavorative & ","
            ' Hours and counter go in as literal integers. The time strings use the same unpadded
            ' H:M:00 form as the derived insert.
            Sql += Progressivo & ","
            Sql += "?,"
            Sql += "'" & OraInizio.Hours & ":" & OraInizio.Minutes & ":00',"
            Sql += "'" & OraFine.Hours & ":" & OraFine.Minutes & ":00')"
            Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_insert_dt_calendario_produzione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes one day inside a transaction of its own. It commits only when the shared overload
    ''' succeeds; any failure is logged and returns False without a commit.
    ''' </summary>
    Public Function ModificaGGCalendarioProduzione(ByVal Data As Integer, ByVal Impianto As String, ByVal TipoGiorno As TipoGiornoCalendario, ByVal OreLav As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' Data is the date as a yyyyMMdd integer, the same form stored in the DATA column.
            If Not ModificaGGCalendarioProduzione(DBdata, DBdataTran, Data, Impianto, TipoGiorno, OreLav, OraInizio, OraFine) Then
                Throw New Exception("er_ModificaGGCalendarioProduzione")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The connection is closed on both paths. An error thrown before Commit therefore
            ' leaves the transaction uncommitted.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the row for Data and Impianto, then keeps PROGRESSIVO consistent when the day's
    ''' working status changed. The current row is read first, because its old type and hours decide
    ''' whether renumbering is needed.
    ''' </summary>
    Public Function ModificaGGCalendarioProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Data As Integer, ByVal Impianto As String, ByVal TipoGiorno As TipoGiornoCalendario, ByVal OreLav As Integer, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan) As Boolean
        Try
            ' A Chiave of zero or below means no row was found for that date and plant. Editing
            ' then fails with an error that names both.
            Dim Giorno As GiornoCalendarioProduzione = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, Data, Impianto)
            If Giorno.Chiave <= 0 Then
                Throw New Exception("er_GG_" & Data & "_" & Impianto)
            End If

            Dim Sql = "UPDATE dt_calendar_prz"
            Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE=?,"
            Sql += " PWPROGRAMMA=?,"
            Select Case TipoGiorno
                Case TipoGiornoCalendario.Lavorativo : Sql += " TIPOGIORNO='L',"
                Case TipoGiornoCalendario.Ferie : Sql += " TIPOGIORNO='F',"
                Case TipoGiornoCalendario.Festa : Sql += " TIPOGIORNO='V',"
            End Select
            Sql += " ORELAVORATIVE=" & OreLav & ","
            ' Unlike the insert methods, this writes the TimeSpan's default text, so 8 hours 5
            ' minutes is stored as '08:05:00'.
            Sql += " ORAINIZIO='" & OraInizio.ToString & "',"
            Sql += " ORAFINE='" & OraFine.ToString & "'"
            Sql += " WHERE CHIAVE=" & Giorno.Chiave
            Dim Cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_update_dt_calendario_produzione_" & Giorno.Chiave)
            ' A change of day type, or of OreLav between zero and above zero, triggers renumbering.
            ' The edited day first gets its number from the previous days, since the recount
            ' starts from it.
            If TipoGiorno <> Giorno.TipoGiorno OrElse (OreLav > 0) <> (Giorno.OreLavorative > 0) Then
                Dim ProgrGiorno As Integer = 1
                ' Only rows dated strictly before Data are considered, so the edited day's own old
                ' number does not count. Example: a day becomes working and the earlier maximum is
                ' 41, so it gets 42; if it becomes non-working, it keeps 41.
                Sql = "SELECT MAX(PROGRESSIVO) FROM dt_calendar_prz WHERE IMPIANTO=? AND DATA<?"
                Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
                Cmd.Parameters.AddWithValue("@DATA", Data)
                Dim ProgrStr As String = Cmd.ExecuteScalar() & ""
                If ProgrStr <> "" Then ProgrGiorno = Integer.Parse(ProgrStr)
                If TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso OreLav > 0 Then ProgrGiorno += 1
                Sql = "UPDATE dt_calendar_prz SET PROGRESSIVO=? WHERE CHIAVE=?"
                Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@PROGRESSIVO", ProgrGiorno)
                Cmd.Parameters.AddWithValue("@CHIAVE", Giorno.Chiave)
                If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_update_dt_calendario_produzione_" & Giorno.Chiave)
                ' The recount reads the edited day's new number as its seed and renumbers every
                ' later day of the plant from it.
                If Not RicalcolaProgressivoCalendario(DBdata, DBdataTran, Data, Impianto) Then Throw New Exception("er_RicalcolaProgressivoCalendario")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the renumbering for one plant from Data onward inside a transaction of its own. It
    ''' commits only on success.
    ''' </summary>
    Public Function RicalcolaProgressivoCalendario(ByVal Data As Integer, ByVal Impianto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not RicalcolaProgressivoCalendario(DBdata, DBdataTran, Data, Impianto) Then
                Throw New Exception("er_RicalcolaProgressivoCalendario")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Renumbers PROGRESSIVO for all rows of the plant dated on or after Data, in date order. Only
    ''' rows whose DITTA is empty or equal to the current company are included.
    ''' </summary>
    Public Function RicalcolaProgressivoCalendario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Data As Integer, ByVal Impianto As String) As Boolean

        Try
            'Ricostruisco il progressivo dei giorni da ricalcolare
            Dim Progressivo As Integer = 1
            ' Data is inserted into the SQL as a yyyyMMdd integer, so the >= comparison and ORDER
            ' BY follow calendar order.
            Dim Sql As String = "SELECT * FROM dt_calendar_prz WHERE (DITTA='' OR DITTA=?)"
            Sql += " AND IMPIANTO=?"
            Sql += " AND DATA>=" & Data & " ORDER BY DATA"

            Dim Cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
            Dim Da As New Odbc.OdbcDataAdapter(Cmd)
            Dim Tab As New DataTable

            ' All rows are loaded into a DataTable first. The loop below then reads from memory
            ' while it issues UPDATEs on the same connection and transaction.
            Da.Fill(Tab)
            Dim Rec As IDataReader = Tab.CreateDataReader

            While Rec.Read
                ' The row for Data itself is never rewritten: its stored number seeds the count.
                ' If no row exists on exactly Data, counting starts from 1.
                If Rec("DATA") = Data Then
                    Progressivo = Rec("PROGRESSIVO")
                Else
                    ' Each later working day with hours above zero moves the counter up by one
                    ' before it is written, and non-working days get the same number as the
                    ' previous day. Example: seed 41, then Sat 0h, Sun 0h, Mon 8h are written as
                    ' 41, 41, 42. Every later row is updated, even when its number is unchanged.
                    If Rec("TIPOGIORNO") = "L" AndAlso (Rec("ORELAVORATIVE") > 0) Then Progressivo += 1
                    Sql = "UPDATE dt_calendar_prz"
                    Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
                    Sql += " PWUTENTE=?,"
                    Sql += " PWPROGRAMMA=?,"
                    Sql += " PROGRESSIVO=" & Progressivo
                    Sql += " WHERE CHIAVE=" & Rec("CHIAVE")
                    Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                    Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                    Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                    If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_update_dt_calendario_produzione_" & Rec("CHIAVE"))
                End If
            End While
            Rec.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns the year-to-plants table, or Nothing
    ''' when it fails.
    ''' </summary>
    Public Function RecuperaHashImpiantiConCalendario() As Hashtable
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Hash = RecuperaHashImpiantiConCalendario(DBdata, DBdataTran)
            DBdata.Close()
            Return Hash

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable that maps each ANNO value to an ArrayList of the plants that have
    ''' calendar rows in that year.
    ''' </summary>
    Public Function RecuperaHashImpiantiConCalendario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction) As Hashtable
        Try
            Dim TabDati As New Hashtable
            Dim Sql As String = "SELECT DISTINCT ANNO,IMPIANTO FROM dt_calendar_prz ORDER BY ANNO,IMPIANTO"
            Dim Cmd As OdbcCommand = Nothing
            ' A transaction is attached only when one is supplied. This lets the standalone
            ' wrapper pass Nothing.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim Da As New Odbc.OdbcDataAdapter(Cmd)
            Dim Tab As New DataTable
            Da.Fill(Tab)
            Dim rec As IDataReader = Tab.CreateDataReader
            While rec.Read()
                ' DISTINCT ensures each plant appears once per year. Because of ORDER BY, each
                ' list is filled in ascending plant order.
                If TabDati.ContainsKey(rec("ANNO")) Then
                    TabDati(rec("ANNO")).Add(rec("IMPIANTO"))
                Else
                    Dim Lista As New ArrayList
                    Lista.Add(rec("IMPIANTO"))
                    TabDati.Add(rec("ANNO"), Lista)
                End If
            End While
            rec.Close()

            Return TabDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and returns the date reached after the given number of working days. On
    ''' error it returns Nothing, which for a Date is its default value.
    ''' </summary>
    Public Function RecuperaDataTermineDaIntervalloGGlavorativi(ByVal DataPartenza As Date, ByVal GiorniLavorativi As Integer, ByVal ContaAntecedenti As Boolean) As Date
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Rit As Date = RecuperaDataTermineDaIntervalloGGlavorativi(DBdata, DBdataTran, DataPartenza, GiorniLavorativi, ContaAntecedenti)
            DBdata.Close()
            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same calculation on the caller's connection, with no transaction.
    ''' </summary>
    Public Function RecuperaDataTermineDaIntervalloGGlavorativi(ByRef DBData As OdbcConnection, ByVal DataPartenza As Date, ByVal GiorniLavorativi As Integer, ByVal ContaAntecedenti As Boolean) As Date
        Try
            Return RecuperaDataTermineDaIntervalloGGlavorativi(DBData, Nothing, DataPartenza, GiorniLavorativi, ContaAntecedenti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks day by day away from DataPartenza, forward or, when ContaAntecedenti is True,
    ''' backward, and returns the date of the Nth working day. DataPartenza itself is never counted.
    ''' A day counts only if its calendar row exists, is Lavorativo and has hours above zero.
    ''' </summary>
    Public Function RecuperaDataTermineDaIntervalloGGlavorativi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal DataPartenza As Date, ByVal GiorniLavorativi As Integer, ByVal ContaAntecedenti As Boolean) As Date
        Dim DataFine As Date
        Try
            ' With zero or negative GiorniLavorativi the loop never runs, and the uninitialised
            ' Date default is returned.
            If GiorniLavorativi > 0 Then

                Dim GG As Integer = GiorniLavorativi
                Dim Count As Integer = 1
                ' Count is the offset in calendar days being examined, starting at 1. GG is how
                ' many working days are still needed.
                While GG > 0
                    'Estraggo il giorno lavorativo corrente
                    Dim Giorno As New GiornoCalendarioProduzione
                    If DBdataTran Is Nothing Then
                        If ContaAntecedenti Then
                            ' Without a transaction, the overload that takes no transaction is
                            ' used. Both branches pass an empty plant argument.
                            Giorno = RecuperaGiornoCalendarioProduzioneDaData(DBdata, CInt(DataPartenza.AddDays(-Count).ToString("yyyyMMdd")), "")
                        Else
                            Giorno = RecuperaGiornoCalendarioProduzioneDaData(DBdata, CInt(DataPartenza.AddDays(Count).ToString("yyyyMMdd")), "")
                        End If
                    Else
                        If ContaAntecedenti Then
                            Giorno = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CInt(DataPartenza.AddDays(-Count).ToString("yyyyMMdd")), "")
                        Else
                            Giorno = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CInt(DataPartenza.AddDays(Count).ToString("yyyyMMdd")), "")
                        End If
                    End If

                    'Se è giorno lavorativo scalo un giorno
                    If Giorno.Chiave > 0 AndAlso Giorno.TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso Giorno.OreLavorative > 0 Then
                        ' When the last needed working day is reached, the loop exits without
                        ' incrementing Count. Count then equals that day's offset.
                        If GG > 1 Then
                            'Controllo se è l'ultimo giorno lavorativo, se lo è esco dal ciclo
                            GG -= 1
                        Else
                            Exit While
                        End If
                    ElseIf Giorno.Chiave <= 0 Then
                        ' A date with no calendar row stops the walk with an error that names that
                        ' date. The error is caught below, so the method returns the default Date.
                        If ContaAntecedenti Then
                            Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataPartenza.AddDays(-Count).ToString("yyyyMMdd"))
                        Else
                            Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataPartenza.AddDays(Count).ToString("yyyyMMdd"))
                        End If
                    End If

                    ' Non-working days advance the offset without reducing GG.
                    Count += 1
                End While

                'Mi restituisce la data del ciclo precedente alla corrente
                If ContaAntecedenti Then
                    ' Example: start on a Friday, 2 working days forward, weekend at 0 hours.
                    ' Offsets Sat(1) and Sun(2) are skipped, Mon(3) reduces GG to 1 and Tue(4)
                    ' exits, so the result is Friday + 4 = Tuesday.
                    DataFine = DataPartenza.AddDays(-Count)
                Else
                    DataFine = DataPartenza.AddDays(Count)
                End If
            End If

            Return DataFine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On any error the result is the default Date. Callers cannot tell it apart from the
            ' result for a non-positive count.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and returns how many calendar days are needed to cover the given number
    ''' of working days. It returns 0 on error.
    ''' </summary>
    Public Function RecuperaGGEffettiviDaGGlavorativi(ByVal DataPartenza As Date, ByVal GiorniLavorativi As Integer, ByVal ContaAntecedenti As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim GGEffettivi = RecuperaGGEffettiviDaGGlavorativi(DBdata, DBdataTran, DataPartenza, GiorniLavorativi, ContaAntecedenti)
            DBdata.Close()
            Return GGEffettivi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same calculation on the caller's connection, with no transaction.
    ''' </summary>
    Public Function RecuperaGGEffettiviDaGGlavorativi(ByRef DBdata As OdbcConnection, ByVal DataPartenza As Date, ByVal GiorniLavorativi As Integer, ByVal ContaAntecedenti As Boolean) As Integer
        Try
            Return RecuperaGGEffettiviDaGGlavorativi(DBdata, Nothing, DataPartenza, GiorniLavorativi, ContaAntecedenti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the same walk as RecuperaDataTermineDaIntervalloGGlavorativi, but returns the offset
    ''' reached instead of the date. In the Friday-plus-2-working-days example the result is 4.
    ''' </summary>
    Public Function RecuperaGGEffettiviDaGGlavorativi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal DataPartenza As Date, ByVal GiorniLavorativi As Integer, ByVal ContaAntecedenti As Boolean) As Integer
        Dim GGEffettivi As Integer = 0
        Try
            If GiorniLavorativi > 0 Then

                Dim GG As Integer = GiorniLavorativi
                Dim Count As Integer = 1
                While GG > 0
                    'Estraggo il giorno lavorativo corrente
                    Dim Giorno As New GiornoCalendarioProduzione
                    ' The transaction overload is called even when DBdataTran is Nothing.
                    If ContaAntecedenti Then
                        Giorno = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CInt(DataPartenza.AddDays(-Count).ToString("yyyyMMdd")), "")
                    Else
                        Giorno = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CInt(DataPartenza.AddDays(Count).ToString("yyyyMMdd")), "")
                    End If

                    'Se è giorno lavorativo scalo un giorno
                    If Giorno.Chiave > 0 AndAlso Giorno.TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso Giorno.OreLavorative > 0 Then
                        If GG > 1 Then
                            'Controllo se è l'ultimo giorno lavorativo, se lo è esco dal ciclo
                            GG -= 1
                        Else
                            Exit While
                        End If
                    ElseIf Giorno.Chiave <= 0 Then
                        If ContaAntecedenti Then
                            Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataPartenza.AddDays(-Count).ToString("yyyyMMdd"))
                        Else
                            Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataPartenza.AddDays(Count).ToString("yyyyMMdd"))
                        End If
                    End If

                    Count += 1
                End While

                ' Count is the calendar-day offset of the Nth working day, counted from
                ' DataPartenza and excluding it.
                GGEffettivi = Count
            End If

            Return GGEffettivi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing from an Integer function yields 0, the same value as for a
            ' non-positive GiorniLavorativi.
            Return Nothing
        End Try
    End Function

    'NOTA: DataInizio compresa, DataFine esclusa
    Public Function RecuperaGGlavorativiTraDate(ByVal DataPartenza As Date, ByVal DataFine As Date) As Integer
        ' Counts working days between two dates on a connection of its own. Unlike the other
        ' wrappers, it logs and then rethrows on error instead of returning a default value.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim GGLavorativi = RecuperaGGlavorativiTraDate(DBdata, DBdataTran, DataPartenza, DataFine)
            DBdata.Close()
            Return GGLavorativi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The Finally block still closes the connection when the exception propagates.
            Throw ex
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
