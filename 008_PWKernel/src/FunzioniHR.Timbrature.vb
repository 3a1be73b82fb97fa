' Reads, inserts, edits, cancels and restores employee time-clock records (rows of dt_timbr and
' its history table dt_timbr_sto) for the current company, by building SQL strings and running
' them over ODBC. Most operations come as overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection and passes Nothing as the transaction, and
' the last builds and runs the SQL. The write operations begin a transaction in their outer
' overload and commit only when the inner one reports success. Every read filters to the logged-in
' company or a blank company and to a blank STATO, so a record cancelled with STATO 'A' drops out
' of lookups until it is restored. Errors are logged with Login.Utente and turned into a fallback
' result (an empty Timbratura, Nothing, an empty string, 0 or False) instead of being thrown to
' the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "Timbratura"

    ''' <summary>
    ''' Looks up one record by key in the history table dt_timbr_sto only, with the same company and
    ''' blank-STATO filter as the other reads. When several rows match, the loop overwrites the
    ''' result each time, so the last row returned wins. With no match, or on any error, the caller
    ''' gets a new empty Timbratura, so an empty object rather than Nothing is the not-found signal.
    ''' </summary>
    Public Function RecuperaTimbraturaORI(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Timbratura
        Try
            Dim strSQL As String
            strSQL = "SELECT * FROM dt_timbr_sto WHERE " & _
                        "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                        " AND (STATO IS NULL OR STATO = '')" & _
                        " AND CHIAVE = " & Chiave
            Dim Enum1 As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            ' A Nothing enumerator from Utility.GetIEnumerator counts as a failed query; the
            ' exception text carries the SQL, so the logged record shows what was run.
            If IsNothing(Enum1) Then
                Throw New Exception("er_GetIEnumerator_" & strSQL)
            End If
            Dim ObjTimbratura = New Timbratura
            While Enum1.MoveNext()
                ObjTimbratura = RiempiStrutturaTimbratura(Enum1)
            End While
            Return ObjTimbratura

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return New Timbratura
        End Try
    End Function

    ''' <summary>
    ''' This overload owns its connection: it opens it, delegates with no transaction, and closes
    ''' it. The Finally block closes it again only if State is not Closed (0), which covers the path
    ''' where an exception skips the explicit Close.
    ''' </summary>
    Public Function RecuperaTimbraturaDaData(Dipendente As String, Data As Date, isStorico As Boolean) As Timbratura
        Dim DBData = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ObjTimbratura = RecuperaTimbraturaDaData(DBData, Nothing, Dipendente, Data, isStorico)
            DBData.Close()
            Return ObjTimbratura

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return New Timbratura

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; it neither opens nor
    ''' closes DBData.
    ''' </summary>
    Public Function RecuperaTimbraturaDaData(ByRef DBData As OdbcConnection, Dipendente As String, Data As Date, isStorico As Boolean) As Timbratura
        Try
            Return RecuperaTimbraturaDaData(DBData, Nothing, Dipendente, Data, isStorico)

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return New Timbratura

        End Try
    End Function
    ''' <summary>
    ''' Finds the record of one employee at an exact instant: DATAORA must equal Data to the second.
    ''' Data is written as 'yyyy-MM-dd HH:mm:ss' with the invariant culture, so the text does not
    ''' depend on the machine's regional settings. isStorico switches the table from dt_timbr to
    ''' dt_timbr_sto. As in the lookup by key, the last matching row wins and an empty Timbratura
    ''' means none was found.
    ''' </summary>
    Public Function RecuperaTimbraturaDaData(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, Data As Date, isStorico As Boolean) As Timbratura
        Try
            Dim strSQL As String
            strSQL = "SELECT * FROM dt_timbr" & If(isStorico, "_sto", "") & " WHERE " & _
                        "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                        " AND (STATO IS NULL OR STATO = '')"
            strSQL = strSQL & " AND DATAORA = '" & Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            ' Dipendente is trimmed and passed through Utility.ValidateString before being quoted
            ' into the SQL; appending an empty string first turns Nothing into an empty string, so
            ' Trim does not fail.
            strSQL = strSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.Stringa) & "'"
            Dim Enum1 As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            If IsNothing(Enum1) Then
                Throw New Exception("er_GetIEnumerator_" & strSQL)
            End If
            Dim ObjTimbratura = New Timbratura
            While Enum1.MoveNext()
                ObjTimbratura = RiempiStrutturaTimbratura(Enum1)
            End While
            Return ObjTimbratura

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return New Timbratura
        End Try
    End Function

    ''' <summary>
    ''' Returns the records of one employee for a work-day number, owning its connection like the
    ''' other convenience overloads. Nothing here means an error, while an empty list means no
    ''' records.
    ''' </summary>
    Public Function RecuperaListaTimbrature(Dipendente As String, GiornoLav As Integer, isStorico As Boolean) As List(Of Timbratura)
        Dim DBData = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim List = RecuperaListaTimbrature(DBData, Nothing, Dipendente, GiornoLav, isStorico)
            DBData.Close()
            Return List

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaTimbrature(ByRef DBData As OdbcConnection, Dipendente As String, GiornoLav As Integer, isStorico As Boolean) As List(Of Timbratura)
        Try
            Return RecuperaListaTimbrature(DBData, Nothing, Dipendente, GiornoLav, isStorico)

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Filters on the integer GIORNOLAV column rather than on a date range, so it finds only
    ''' records whose work day has already been written (see ModificaTimbratura_SetGiornoLav and the
    ''' GiornoLav argument of InserisciTimbratura). Rows are ordered by DATAORA ascending, so the
    ''' list is in clock order.
    ''' </summary>
    Public Function RecuperaListaTimbrature(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, GiornoLav As Integer, isStorico As Boolean) As List(Of Timbratura)
        Try
            Dim strSQL As String
            strSQL = "SELECT * FROM dt_timbr" & If(isStorico, "_sto", "") & " WHERE " & _
                        "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                        " AND (STATO IS NULL OR STATO = '')"
            strSQL = strSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.Stringa) & "'"
            strSQL = strSQL & " AND GIORNOLAV = " & GiornoLav
            strSQL = strSQL & " ORDER BY DATAORA ASC"
            Dim Enum1 As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            If IsNothing(Enum1) Then
                Throw New Exception("er_GetIEnumerator_" & strSQL)
            End If
            Dim ListTimbr As New List(Of Timbratura)
            While Enum1.MoveNext()
                ListTimbr.Add(RiempiStrutturaTimbratura(Enum1))
            End While
            Return ListTimbr

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every record of an employee that falls in a time window built from a day and a
    ''' shift. Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaListaTimbrature_SetGiornoLav(Dipendente As String, Data As Date, ObjTurno As Turno, isStorico As Boolean) As List(Of Timbratura)
        Dim DBData = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim List = RecuperaListaTimbrature_SetGiornoLav(DBData, Nothing, Dipendente, Data, ObjTurno, isStorico)
            DBData.Close()
            Return List

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaTimbrature_SetGiornoLav(ByRef DBData As OdbcConnection, Dipendente As String, Data As Date, ObjTurno As Turno, isStorico As Boolean) As List(Of Timbratura)
        Try
            Return RecuperaListaTimbrature_SetGiornoLav(DBData, Nothing, Dipendente, Data, ObjTurno, isStorico)

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Builds the window from Data's calendar date only (its time part is ignored) and from
    ''' ObjTurno. ObjTurno must not be Nothing, because its Codice is read before any check. The
    ''' result is ordered by DATAORA ascending.
    ''' </summary>
    Public Function RecuperaListaTimbrature_SetGiornoLav(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, Data As Date, ObjTurno As Turno, isStorico As Boolean) As List(Of Timbratura)
        Try
            Dim strSQL As String
            strSQL = "SELECT * FROM dt_timbr" & If(isStorico, "_sto", "") & " WHERE " & _
                        "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                        " AND (STATO IS NULL OR STATO = '')"
            ' A blank shift code means no shift: the window is the whole calendar day, from
            ' midnight of Data included to midnight of the next day excluded.
            If (ObjTurno.Codice & "").Trim = "" Then
                strSQL = strSQL & " AND DATAORA >= '" & Data.ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "'" & _
                        " AND DATAORA < '" & Data.AddDays(+1).ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                ' With a shift, the window opens 7 hours before the shift start on Data. For a
                ' shift from 08:00 to 17:00 on day D, the window runs from D 01:00 to D+1 00:00,
                ' both ends included.
                Dim DataOraIniTurno = New DateTime(Data.Year, Data.Month, Data.Day, ObjTurno.OraInizioTurno.Hours, ObjTurno.OraInizioTurno.Minutes, ObjTurno.OraInizioTurno.Seconds)
                DataOraIniTurno = DataOraIniTurno.AddHours(-7)

                Dim DataOraFinTurno = New DateTime(Data.Year, Data.Month, Data.Day, ObjTurno.OraFineTurno.Hours, ObjTurno.OraFineTurno.Minutes, ObjTurno.OraFineTurno.Seconds)
                ' An end time earlier than the start time marks a shift that crosses midnight, so
                ' the end moves to the next day. For 22:00 to 06:00 on day D, the window runs from
                ' D 15:00 to D+1 13:00.
                If ObjTurno.OraFineTurno < ObjTurno.OraInizioTurno Then
                    DataOraFinTurno = DataOraFinTurno.AddDays(+1)
                End If
                DataOraFinTurno = DataOraFinTurno.AddHours(+7)

                ' Unlike the no-shift branch, both bounds are inclusive here.
                strSQL = strSQL & " AND DATAORA >= '" & DataOraIniTurno.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'" & _
                        " AND DATAORA <= '" & DataOraFinTurno.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            strSQL = strSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.Stringa) & "'"
            strSQL = strSQL & " ORDER BY DATAORA ASC"
            Dim Enum1 As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            If IsNothing(Enum1) Then
                Throw New Exception("er_GetIEnumerator_" & strSQL)
            End If
            Dim ListTimbr As New List(Of Timbratura)
            While Enum1.MoveNext()
                ListTimbr.Add(RiempiStrutturaTimbratura(Enum1))
            End While
            Return ListTimbr

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a code from an_hr_giustif, owning its connection; an empty string means none was
    ''' found or an error occurred.
    ''' </summary>
    Public Function RecuperaCodiceGiustificativo(Festivita As Boolean, Ferie As Boolean) As String
        Dim DBData = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Codice = RecuperaCodiceGiustificativo(DBData, Nothing, Festivita, Ferie)
            DBData.Close()
            Return Codice

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaCodiceGiustificativo(ByRef DBData As OdbcConnection, Festivita As Boolean, Ferie As Boolean) As String
        Try
            Return RecuperaCodiceGiustificativo(DBData, Nothing, Festivita, Ferie)

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function
    ''' <summary>
    ''' Each true flag adds a condition. With both true, the code must carry both AUTOFEST and
    ''' AUTOFERIE; with both false, any active code of the company matches. The flags are compared
    ''' with the text 'true'. The query has no ORDER BY, so when several codes match, the one
    ''' returned is whichever row the database yields last.
    ''' </summary>
    Public Function RecuperaCodiceGiustificativo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Festivita As Boolean, Ferie As Boolean) As String
        Try
            Dim strSQL = "SELECT CODICE FROM an_hr_giustif WHERE " & _
                            "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                            " AND (STATO IS NULL OR STATO = '')"
            If Festivita Then strSQL = strSQL & " AND AUTOFEST = 'true'"
            If Ferie Then strSQL = strSQL & " AND AUTOFERIE = 'true'"
            Dim Riga As DataRow
            Dim Enum1 As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            If IsNothing(Enum1) Then
                Throw New Exception("er_GetIEnumerator_" & strSQL)
            End If
            Dim Codice As String = ""
            While Enum1.MoveNext()
                Riga = Enum1.Current
                Codice = Riga("CODICE")
            End While
            Return Codice

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inserts one record inside its own transaction and returns the new key. It returns 0, after
    ''' rolling back, when the insert or the key read-back fails.
    ''' </summary>
    Public Function InserisciTimbratura(Dipendente As String, DataOra As DateTime, DataOraTimbr As DateTime, TipoTimbr As TipoTimbratura, Manuale As OrigineTimbratura, Badge As String, Osservazioni As String, Optional GiornoLav As Integer = 0) As Integer
        Dim DBData = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim ChiaveAssociata = InserisciTimbratura(DBData, DBDataTran, Dipendente, DataOra, DataOraTimbr, TipoTimbr, Manuale, Badge, Osservazioni, GiornoLav)
            ' The inner overload signals failure with 0 instead of throwing, so this check is what
            ' turns that result into a rollback.
            If ChiaveAssociata <= 0 Then
                Throw New Exception("er_InserisciTimbratura")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveAssociata

        Catch ex As Exception
            ' Catturo le eccezioni 
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs inside the caller's connection and transaction and neither commits nor rolls back; on
    ''' failure it returns 0 and leaves the undo to the caller. The audit columns are filled from
    ''' Login, INUSE is 0 and STATO is blank, so the new row passes the blank-STATO filter of the
    ''' reads above.
    ''' </summary>
    Public Function InserisciTimbratura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, DataOra As DateTime, DataOraTimbr As DateTime, TipoTimbr As TipoTimbratura, Manuale As OrigineTimbratura, Badge As String, Osservazioni As String, Optional GiornoLav As Integer = 0) As Integer
        Try
            Dim strSQL = "INSERT INTO dt_timbr (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATAORA, DATAORATIMBR, TIPOTIMBR, MANUALE, BADGE, OSSERVAZIONI, GIORNOLAV) VALUES"
            strSQL = strSQL & " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is computed in the database as one more than the highest CHIAVE in the
            ' table, or 1 when the table is empty. The alias NEWK lets the subquery read the same
            ' table the INSERT writes.
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_timbr AS NEWK),"
            strSQL = strSQL & "'" & Utility.ValidateString((Dipendente & "").Trim, MatchType.Stringa) & "',"
            ' DataOra is the time every lookup filters on, and DataOraTimbr is stored beside it in
            ' the same invariant format. TipoTimbr and Manuale are stored as their integer enum
            ' values, and GiornoLav is written as 0 when the caller passes none.
            strSQL = strSQL & "'" & Utility.ValidateString((DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "").Trim, MatchType.Stringa) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString((DataOraTimbr.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "").Trim, MatchType.Stringa) & "',"
            strSQL = strSQL & CInt(TipoTimbr) & ","
            strSQL = strSQL & CInt(Manuale) & ","
            strSQL = strSQL & "'" & Utility.ValidateString((Badge & "").Trim, MatchType.Stringa) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString((Osservazioni & "").Trim, MatchType.Stringa) & "',"
            strSQL = strSQL & GiornoLav
            strSQL = strSQL & ");"
            Dim DBCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            ' Exactly one row must be inserted; any other count is treated as a failure.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciTimbratura")
            End If

            ' The new key is read back as the highest CHIAVE carrying this session's ID in
            ' USERINUSE, which the insert has just set. A missing, non-numeric or non-positive
            ' value counts as failure.
            strSQL = "SELECT MAX(CHIAVE) FROM dt_timbr WHERE USERINUSE = '" & Login.SessionID & "'"
            DBCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Dim Chiave As String = DBCmd.ExecuteScalar
            Dim intChiave As Integer = 0
            If Chiave Is System.DBNull.Value OrElse Not Integer.TryParse((Chiave & "").Trim, intChiave) OrElse intChiave <= 0 Then
                Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_timbr_eff WHERE USERINUSE = '" & Login.SessionID & "'")
            End If

            Return intChiave

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Edits one record in its own transaction. It returns True only when the inner update changed
    ''' exactly one row and the commit went through.
    ''' </summary>
    Public Function ModificaTimbratura(Chiave As Integer, Dipendente As String, DataOra As DateTime, TipoTimbr As TipoTimbratura, IsManuale As Boolean, Osservazioni As String) As Boolean
        Dim DBData = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Ris As Boolean = ModificaTimbratura(DBData, DBDataTran, Chiave, Dipendente, DataOra, TipoTimbr, IsManuale, Osservazioni)
            If Not Ris Then
                Throw New Exception("er_ModificaTimbratura_" & Chiave)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' Catturo le eccezioni 
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the employee, time, type and notes of the record with key Chiave, and stamps PWDATA,
    ''' PWUTENTE and PWPROGRAMMA. The WHERE clause repeats the company and STATO filters, so a
    ''' cancelled record, or one of another company, matches no row and the method returns False. It
    ''' neither commits nor rolls back.
    ''' </summary>
    Public Function ModificaTimbratura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, Dipendente As String, DataOra As DateTime, TipoTimbr As TipoTimbratura, IsManuale As Boolean, Osservazioni As String) As Boolean
        Try
            Dim strSQL = "UPDATE dt_timbr SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            strSQL = strSQL & " DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.Stringa) & "',"
            strSQL = strSQL & " DATAORA = '" & Utility.ValidateString((DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "").Trim, MatchType.Stringa) & "',"
            ' For a manual record, DATAORATIMBR is overwritten with the same new DataOra;
            ' otherwise it keeps its stored value.
            If IsManuale Then
                strSQL = strSQL & " DATAORATIMBR = '" & Utility.ValidateString((DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "").Trim, MatchType.Stringa) & "',"
            End If
            strSQL = strSQL & " TIPOTIMBR = " & CInt(TipoTimbr) & ","
            ' Notes are validated with MatchType.Testo here, while the other fields, and the notes
            ' in the insert, use MatchType.Stringa.
            strSQL = strSQL & " OSSERVAZIONI = '" & Utility.ValidateString((Osservazioni & "").Trim, MatchType.Testo) & "'"
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                                " AND (STATO IS NULL OR STATO = '')" &
                                " AND CHIAVE = " & Chiave
            Dim DBCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaTimbratura_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the work-day number of one record through Utility.SetFlag on dt_timbr, inside the
    ''' caller's connection and transaction; no overload opens its own. The condition passed holds
    ''' only the key, and the call must report exactly one row changed.
    ''' </summary>
    Public Function ModificaTimbratura_SetGiornoLav(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, GiornoLav As Integer) As Boolean
        Try
            ' Condizione
            Dim StrCondizione As New Specialized.StringCollection
            StrCondizione.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr", GiornoLav, "GIORNOLAV", StrCondizione) <> 1 Then
                Throw New Exception("er_ModificaTimbratura_SetGiornoLav_" & Chiave)
            End If
            Return True

        Catch ex As Exception
            ' Catturo le eccezioni 
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels a record in its own transaction by setting STATO to 'A'. This hides the record from
    ''' every read above and from ModificaTimbratura, all of which require a blank STATO.
    ''' </summary>
    Public Function AnnullaRegistrazione(Chiave As Integer) As Boolean
        Dim DBData = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Ris As Boolean = AnnullaRegistrazione(DBData, DBDataTran, Chiave)
            ' The inner overload rolls the transaction back itself when it fails. The Connection
            ' check in the Catch below skips a second rollback, because an ADO.NET transaction
            ' reports no connection once it has been committed or rolled back.
            If Not Ris Then
                Throw New Exception("er_AnnullaRegistrazione_" & Chiave)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' Catturo le eccezioni 
            If DBDataTran IsNot Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO to 'A' on the record with this key through Utility.SetFlag and requires exactly
    ''' one row changed. Unlike the insert and update, it rolls back the caller's transaction itself
    ''' on failure, so a caller sharing that transaction loses all of its earlier work in it when
    ''' this returns False.
    ''' </summary>
    Public Function AnnullaRegistrazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            ' Condizione
            Dim StrCondizione As New Specialized.StringCollection
            StrCondizione.Add("CHIAVE = " & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr", "A", "STATO", StrCondizione) <> 1 Then
                Throw New Exception("er_AnnullaRegistrazione_" & Chiave)
            End If
            Return True

        Catch ex As Exception
            ' Catturo le eccezioni 
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a cancelled record in its own transaction, with the same rollback handling as
    ''' AnnullaRegistrazione.
    ''' </summary>
    Public Function RipristinaRegistrazione(Chiave As Integer) As Boolean
        Dim DBData = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Ris As Boolean = RipristinaRegistrazione(DBData, DBDataTran, Chiave)
            If Not Ris Then
                Throw New Exception("er_RipristinaRegistrazione_" & Chiave)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' Catturo le eccezioni 
            If DBDataTran IsNot Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Rilascio le risorse
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO to an empty string, so the record matches the blank-STATO filter of the reads
    ''' again. Like AnnullaRegistrazione, it rolls back the caller's transaction when SetFlag does
    ''' not report exactly one row.
    ''' </summary>
    Public Function RipristinaRegistrazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            ' Condizione
            Dim StrCondizione As New Specialized.StringCollection
            StrCondizione.Add("CHIAVE = " & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr", "", "STATO", StrCondizione) <> 1 Then
                Throw New Exception("er_RipristinaRegistrazione_" & Chiave)
            End If
            Return True

        Catch ex As Exception
            ' Catturo le eccezioni 
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
