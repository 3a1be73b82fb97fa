' Reads attendance records from dt_timbr_eff (or dt_timbr_eff_sto for the historical variants) and
' counts alert rows in dt_timbr_recap. Every query is limited to rows of the current company
' (Login.Azienda) or with no company, and to rows whose STATO is null or empty. Each lookup comes
' as three overloads: one opens its own connection from Login.DBAziendaString, one takes an open
' connection, and both delegate to the one that also takes a transaction. Rows become TimbrEff
' objects through RiempiStrutturaTimbrEff, which is handed the enumerator positioned on the
' current row. Errors are logged with Utility.LogRecord and never rethrown, so callers must test
' for Nothing (lists, hashtable, single record) or -1 (counts).
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "Timbr Eff"

    ''' <summary>
    ''' Lists records whose DATA lies between DataInizio and DataFine, both bounds included. A blank
    ''' or Nothing Dipendente means all employees, and RisultatoPresenza.Nessuno means no filter on
    ''' RISULTATO.
    ''' </summary>
    Public Function RecuperaListaTimbrEff(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                                  , DataInizio As Integer, DataFine As Integer _
                                                  , Optional Dipendente As String = "" _
                                                  , Optional Risultato As RisultatoPresenza = RisultatoPresenza.Nessuno _
                                                  ) As ArrayList
        Try

            ' The company condition also admits rows with DITTA null or empty, so records without
            ' a company appear for every company; the STATO condition leaves out any row that
            ' carries a state.
            Dim sSQL As String = "SELECT * FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' Appending "" turns a Nothing Dipendente into an empty string, so Trim cannot fail
            ' and a missing employee simply skips this filter.
            If (Dipendente & "").Trim <> "" Then sSQL &= " AND DIPENDENTE  = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.Assoluto) & "'"
            ' CStr on the enum writes its numeric value into the SQL, so RISULTATO is compared as
            ' a number.
            If Risultato <> RisultatoPresenza.Nessuno Then sSQL &= " AND RISULTATO = " & CStr(Risultato)
            ' For Sforo the RISULTATO filter above stays in place, and only rows with no linked
            ' justification (KGIUSTIF = 0) and a raised alert are kept.
            If Risultato = RisultatoPresenza.Sforo Then sSQL &= " AND KGIUSTIF = 0 AND ALERT = 1"

            sSQL &= " AND DATA >= " & DataInizio
            sSQL &= " AND DATA <= " & DataFine

            Dim TimbrEffEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            If TimbrEffEnum Is Nothing Then
                ' This exception is caught below, so the failing query text reaches the log and
                ' the caller receives Nothing.
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            Dim TimbrEff As New ArrayList()

            ' When no rows match, the method returns an empty list, not Nothing, so callers can
            ' tell "no records" apart from a failure.
            While TimbrEffEnum.MoveNext
                TimbrEff.Add(RiempiStrutturaTimbrEff(TimbrEffEnum))
            End While
            Return TimbrEff

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it is opened here, and the Finally block closes it even when the query
    ''' fails, so no connection is left open.
    ''' </summary>
    Public Function RecuperaListaTimbrEffDipendenteData(Dipendente As String, Data As Integer) As ArrayList
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As ArrayList = RecuperaListaTimbrEffDipendenteData(myCon, Nothing, Dipendente, Data)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The explicit Close in the Try has already run on success, so this check only acts
            ' when an exception left the connection open.
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the query runs outside any transaction on the caller's
    ''' connection, and the caller keeps ownership of that connection.
    ''' </summary>
    Public Function RecuperaListaTimbrEffDipendenteData(ByRef DBData As OdbcConnection, Dipendente As String, Data As Integer) As ArrayList
        Try
            Return RecuperaListaTimbrEffDipendenteData(DBData, Nothing, Dipendente, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every record of one employee on one exact DATA value, with no ordering.
    ''' </summary>
    Public Function RecuperaListaTimbrEffDipendenteData(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                          , Dipendente As String, Data As Integer) As ArrayList
        Try

            Dim sSQL As String = "SELECT * FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            sSQL &= " AND DATA = " & Data
            ' Unlike the range query, this filter is always added, so a blank Dipendente matches
            ' only rows whose DIPENDENTE is an empty string, not all employees.
            sSQL &= " AND DIPENDENTE  = '" & Utility.ValidateString(((Dipendente & "").Trim), MatchType.Assoluto) & "'"

            Dim TimbrEffEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            If TimbrEffEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            Dim TimbrEff As New ArrayList()

            While TimbrEffEnum.MoveNext
                TimbrEff.Add(RiempiStrutturaTimbrEff(TimbrEffEnum))
            End While
            Return TimbrEff

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Recupero timbr eff con alert"

    ''' <summary>
    ''' Wrapper for callers without a connection. A blank Dipendente returns alerts for every
    ''' employee in the range.
    ''' </summary>
    Public Function RecuperaListaAnomalie(DataInizio As Integer, DataFine As Integer, Optional Dipendente As String = "") As ArrayList
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As ArrayList = RecuperaListaAnomalie(myCon, Nothing, DataInizio, DataFine, Dipendente)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaAnomalie(ByRef DBData As OdbcConnection, DataInizio As Integer, DataFine As Integer, Optional Dipendente As String = "") As ArrayList
        Try
            Return RecuperaListaAnomalie(DBData, Nothing, DataInizio, DataFine, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every alerted record in the inclusive DATA range, whatever its RISULTATO or
    ''' KGIUSTIF. The Sforo query in RecuperaListaTimbrEff is narrower, because it also requires
    ''' KGIUSTIF = 0.
    ''' </summary>
    Public Function RecuperaListaAnomalie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                          , DataInizio As Integer, DataFine As Integer _
                                          , Optional Dipendente As String = "") As ArrayList
        Try

            Dim sSQL As String = "SELECT * FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            If (Dipendente & "").Trim <> "" Then sSQL &= " AND DIPENDENTE  = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.Assoluto) & "'"

            sSQL &= " AND DATA >= " & DataInizio
            sSQL &= " AND DATA <= " & DataFine

            ' ALERT = 1 is the only condition that sets an anomaly apart from the plain range
            ' listing.
            sSQL &= " AND ALERT = 1"

            Dim TimbrEffEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            If TimbrEffEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            Dim TimbrEff As New ArrayList()

            While TimbrEffEnum.MoveNext
                TimbrEff.Add(RiempiStrutturaTimbrEff(TimbrEffEnum))
            End While
            Return TimbrEff

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns every record linked to the given justification key, with no date or employee limit.
    ''' </summary>
    Public Function RecuperaListaTimbrEffDaGiustif(KGiustif As Integer) As ArrayList
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As ArrayList = RecuperaListaTimbrEffDaGiustif(myCon, Nothing, KGiustif)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaTimbrEffDaGiustif(ByRef DBData As OdbcConnection, KGiustif As Integer) As ArrayList
        Try
            Return RecuperaListaTimbrEffDaGiustif(DBData, Nothing, KGiustif)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaTimbrEffDaGiustif(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                          , KGiustif As Integer) As ArrayList
        Try

            ' With KGiustif = 0 this returns all records that have no justification, which can be
            ' a large set.
            Dim sSQL As String = "SELECT * FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND KGIUSTIF = " & KGiustif

            Dim TimbrEffEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            If TimbrEffEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            Dim TimbrEff As New ArrayList()

            While TimbrEffEnum.MoveNext
                TimbrEff.Add(RiempiStrutturaTimbrEff(TimbrEffEnum))
            End While
            Return TimbrEff

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the single record whose start and end times equal the given values exactly.
    ''' IsStorico switches the query to the _sto table.
    ''' </summary>
    Public Function RecuperaTimbrEffDaDate(Dipendente As String, DataInizio As DateTime, DataFine As DateTime, IsStorico As Boolean) As TimbrEff
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As TimbrEff = RecuperaTimbrEffDaDate(myCon, Nothing, Dipendente, DataInizio, DataFine, IsStorico)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    Public Function RecuperaTimbrEffDaDate(ByRef DBData As OdbcConnection, Dipendente As String, DataInizio As DateTime, DataFine As DateTime, IsStorico As Boolean) As TimbrEff
        Try
            Return RecuperaTimbrEffDaDate(DBData, Nothing, Dipendente, DataInizio, DataFine, IsStorico)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Start and end are compared for equality, so both must match to the second as they are
    ''' stored.
    ''' </summary>
    Public Function RecuperaTimbrEffDaDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                           , Dipendente As String, DataInizio As DateTime, DataFine As DateTime _
                                           , IsStorico As Boolean _
                                           ) As TimbrEff
        Try

            ' The "_sto" suffix is appended to the table name, so the historical table must have
            ' the same columns for RiempiStrutturaTimbrEff to read it.
            Dim sSQL As String = "SELECT * FROM dt_timbr_eff" & If(IsStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "

            sSQL &= " AND DIPENDENTE = '" & Utility.ValidateString(((Dipendente & "").Trim), MatchType.Assoluto) & "'"
            ' The invariant culture and the fixed "yyyy-MM-dd HH:mm:ss" pattern keep the literal
            ' the same on any machine locale. Fractions of a second are dropped, so a stored value
            ' with milliseconds will not match.
            sSQL &= " AND DATAINIZIO = '" & DataInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sSQL &= " AND DATAFINE = '" & DataFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

            Dim TimbrEffEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            If TimbrEffEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            ' When no row matches, an empty TimbrEff is returned instead of Nothing, so Nothing
            ' here means only that an error occurred.
            Dim TimbrEff As New TimbrEff

            ' If several rows match, each one overwrites the last and the final row read wins.
            ' There is no ORDER BY, so which row that is depends on the database.
            While TimbrEffEnum.MoveNext
                TimbrEff = RiempiStrutturaTimbrEff(TimbrEffEnum)
            End While
            Return TimbrEff
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaTimbrEffDaDateTraOre(Dipendente As String, DataInizio As DateTime, DataFine As DateTime _
                                                  , IsStorico As Boolean) As ArrayList
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As ArrayList = RecuperaListaTimbrEffDaDateTraOre(myCon, Nothing, Dipendente, DataInizio, DataFine, IsStorico)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaTimbrEffDaDateTraOre(ByRef DBData As OdbcConnection, Dipendente As String, DataInizio As DateTime, DataFine As DateTime _
                                                  , IsStorico As Boolean) As ArrayList
        Try
            Return RecuperaListaTimbrEffDaDateTraOre(DBData, Nothing, Dipendente, DataInizio, DataFine, IsStorico)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the employee's records that lie wholly inside the window, ordered by start time.
    ''' </summary>
    Public Function RecuperaListaTimbrEffDaDateTraOre(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                          , Dipendente As String, DataInizio As DateTime, DataFine As DateTime _
                                          , IsStorico As Boolean) As ArrayList
        Try

            Dim sSQL As String = "SELECT * FROM dt_timbr_eff" & If(IsStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            sSQL &= " AND DIPENDENTE = '" & Utility.ValidateString(((Dipendente & "").Trim), MatchType.Assoluto) & "'"
            ' The start must be at or after DataInizio and the end at or before DataFine. A record
            ' that only partly overlaps the window, for example one that starts before it, is left
            ' out.
            sSQL &= " AND DATAINIZIO >= '" & DataInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sSQL &= " AND DATAFINE <= '" & DataFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

            ' Ascending start order lets callers walk the records in time sequence without sorting
            ' them again.
            sSQL &= " ORDER BY DATAINIZIO ASC"

            Dim TimbrEffEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            If TimbrEffEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            Dim TimbrEff As New ArrayList

            While TimbrEffEnum.MoveNext
                TimbrEff.Add(RiempiStrutturaTimbrEff(TimbrEffEnum))
            End While
            Return TimbrEff
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of alerted recap rows in one calendar month, or -1 on failure, so zero
    ''' alerts and an error stay distinct.
    ''' </summary>
    Public Function RecuperaPresenzaAnomalie(Anno As Integer, Mese As Integer, FiltraDipConMatricola As Boolean) As Integer
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As Integer = RecuperaPresenzaAnomalie(myCon, Nothing, Anno, Mese, FiltraDipConMatricola)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction; the result and the -1 error value
    ''' are the same as in the other overloads.
    ''' </summary>
    Public Function RecuperaPresenzaAnomalie(ByRef DBData As OdbcConnection, Anno As Integer, Mese As Integer, FiltraDipConMatricola As Boolean) As Integer
        Try
            Return RecuperaPresenzaAnomalie(DBData, Nothing, Anno, Mese, FiltraDipConMatricola)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts rows of dt_timbr_recap, not dt_timbr_eff, so the result follows the recap table.
    ''' </summary>
    Public Function RecuperaPresenzaAnomalie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                          , Anno As Integer, Mese As Integer, FiltraDipConMatricola As Boolean) As Integer
        Try

            ' DaysInMonth gives the last day, so a February in a leap year ends on day 29. An
            ' out-of-range Mese or Anno makes the Date constructor throw, and the caller then
            ' receives -1.
            Dim DataInizio As New Date(Anno, Mese, 1)
            Dim DataFine As New Date(Anno, Mese, Date.DaysInMonth(Anno, Mese))

            Dim sSQL As String = "SELECT COUNT(*) FROM dt_timbr_recap" & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' Both bounds are written as eight-digit yyyyMMdd numbers and compared with DATA as
            ' plain numbers, inclusively.
            sSQL &= " AND DATA >= " & DataInizio.ToString("yyyyMMdd")
            sSQL &= " AND DATA <= " & DataFine.ToString("yyyyMMdd")

            ' In SQL, NULL <> '' is not true, so employees whose MATRICOLA is NULL are excluded
            ' just like those with an empty one.
            If FiltraDipConMatricola Then
                sSQL &= " AND DIPENDENTE IN (SELECT CODICE FROM an_hr_dipendenti WHERE MATRICOLA <> '')"
            End If

            sSQL &= " AND ALERT = 1"

            Dim myCommand As OdbcCommand = Nothing
            ' The command joins the caller's transaction when one is passed, so the count sees
            ' data written earlier in that transaction.
            If DBDataTran Is Nothing Then
                myCommand = New OdbcCommand(sSQL, DBData)
            Else
                myCommand = New OdbcCommand(sSQL, DBData, DBDataTran)

            End If
            ' COUNT(*) returns one scalar, converted here to Integer.
            Return CInt(myCommand.ExecuteScalar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same monthly alert count, limited to one employee, on a connection opened and closed here.
    ''' </summary>
    Public Function RecuperaPresenzaAnomalieDipendente(Anno As Integer, Mese As Integer, Dipendente As String) As Integer
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As Integer = RecuperaPresenzaAnomalieDipendente(myCon, Nothing, Anno, Mese, Dipendente)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction and returns -1 on any error.
    ''' </summary>
    Public Function RecuperaPresenzaAnomalieDipendente(ByRef DBData As OdbcConnection, Anno As Integer, Mese As Integer, Dipendente As String) As Integer
        Try
            Return RecuperaPresenzaAnomalieDipendente(DBData, Nothing, Anno, Mese, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' A blank Dipendente is not skipped: it is compared as an empty string, so it counts only rows
    ''' with an empty DIPENDENTE.
    ''' </summary>
    Public Function RecuperaPresenzaAnomalieDipendente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                                       , Anno As Integer, Mese As Integer, Dipendente As String) As Integer
        Try

            Dim DataInizio As New Date(Anno, Mese, 1)
            Dim DataFine As New Date(Anno, Mese, Date.DaysInMonth(Anno, Mese))

            Dim sSQL As String = "SELECT COUNT(*) FROM dt_timbr_recap" & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            sSQL &= " AND DIPENDENTE = '" & Utility.ValidateString(((Dipendente & "").Trim), MatchType.Assoluto) & "'"
            sSQL &= " AND DATA >= " & DataInizio.ToString("yyyyMMdd")
            sSQL &= " AND DATA <= " & DataFine.ToString("yyyyMMdd")

            sSQL &= " AND ALERT = 1"

            Dim myCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                myCommand = New OdbcCommand(sSQL, DBData)
            Else
                myCommand = New OdbcCommand(sSQL, DBData, DBDataTran)

            End If
            Return CInt(myCommand.ExecuteScalar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that owns its connection. It returns Nothing on failure, otherwise a table of alert
    ''' counts per day.
    ''' </summary>
    Public Function RecuperaHashPresenzaAnomalieDipendente(Anno As Integer, Mese As Integer, Dipendente As String) As Hashtable
        Dim myCon As New OdbcConnection
        Try
            myCon.ConnectionString = Login.DBAziendaString
            myCon.Open()
            Dim Risultato As Hashtable = RecuperaHashPresenzaAnomalieDipendente(myCon, Nothing, Anno, Mese, Dipendente)
            myCon.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myCon.State <> ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction on the caller's connection.
    ''' </summary>
    Public Function RecuperaHashPresenzaAnomalieDipendente(ByRef DBData As OdbcConnection, Anno As Integer, Mese As Integer, Dipendente As String) As Hashtable
        Try
            Return RecuperaHashPresenzaAnomalieDipendente(DBData, Nothing, Anno, Mese, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Groups one employee's alerted recap rows by DATA, giving one entry per day in the month that
    ''' has at least one alert.
    ''' </summary>
    Public Function RecuperaHashPresenzaAnomalieDipendente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                                       , Anno As Integer, Mese As Integer, Dipendente As String) As Hashtable
        Try

            Dim DataInizio As New Date(Anno, Mese, 1)
            Dim DataFine As New Date(Anno, Mese, Date.DaysInMonth(Anno, Mese))

            Dim sSQL As String = "SELECT DATA, COUNT(*) as NUM FROM dt_timbr_recap" & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            sSQL &= " AND DIPENDENTE = '" & Utility.ValidateString(((Dipendente & "").Trim), MatchType.Assoluto) & "'"
            sSQL &= " AND DATA >= " & DataInizio.ToString("yyyyMMdd")
            sSQL &= " AND DATA <= " & DataFine.ToString("yyyyMMdd")

            sSQL &= " AND ALERT = 1"
            ' GROUP BY DATA yields one row per day, and NUM is that day's alert count.
            sSQL &= " GROUP BY DATA"

            Dim timbrEffEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)

            If timbrEffEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            ' Keys are the DATA values in whatever boxed type the driver returns, so a lookup must
            ' use a key of that same type to find an entry.
            Dim hash = New Hashtable

            While timbrEffEnum.MoveNext
                ' GROUP BY already makes each DATA unique. The ContainsKey guard still stops
                ' Hashtable.Add from throwing on a repeated key, and days with NUM of zero are
                ' never stored.
                If Not hash.ContainsKey(timbrEffEnum.Current.Item("DATA")) AndAlso timbrEffEnum.Current.Item("NUM") > 0 Then
                    hash.Add(timbrEffEnum.Current.Item("DATA"), timbrEffEnum.Current.Item("NUM"))
                End If
            End While


            ' A month without alerts returns an empty hashtable, while Nothing means the query
            ' failed.
            Return hash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
