' Reads and writes two equipment tables: dt_attr_coman_ril, whose rows are fetched by key or by
' CHIAVECONTROLLO and also inserted, updated or deleted, and dt_attr_comandaeff, whose rows are
' fetched by key, by product code or by plan key. Each operation comes in layered overloads. The
' outermost opens its own connection from Login.DBAziendaString and closes it in Finally. A middle
' read overload reuses the caller's connection with no transaction, and the innermost runs the SQL
' on the given connection and optional transaction. Write wrappers open a transaction and commit
' only when the inner call reports success, otherwise rolling back. Every method logs exceptions
' through Utility.LogRecord and returns a sentinel (Nothing, an empty object, -1 or False) instead
' of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniAttrezzature
#Region "Rilevazione analisi controllo attrezzatura"
    ''' <summary>
    ''' Opens a connection just for this read and delegates with no transaction. On an exception it
    ''' returns a new empty instance, while the innermost overload returns Nothing when no row
    ''' matches, so callers may receive either.
    ''' </summary>
    Public Function RecuperaRilevazioneAnalisiControlloAttrezzatura(ByVal Chiave As Integer) As RilevazioneAnalisiControlloAttrezzatura
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaRilevazioneAnalisiControlloAttrezzatura(myConnection, myTrans, Chiave)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return New RilevazioneAnalisiControlloAttrezzatura
        Finally
            ' State 0 is ConnectionState.Closed, so Close runs only when Open succeeded and the
            ' connection is still open. It runs after the Return value has already been computed.
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reuses a connection the caller already opened and leaves it open. No transaction is
    ''' attached, so this overload cannot run while a local transaction is pending on that
    ''' connection, because ADO.NET commands must then carry that transaction.
    ''' </summary>
    Public Function RecuperaRilevazioneAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RilevazioneAnalisiControlloAttrezzatura
        Try
            Dim myConnection As OdbcConnection = DBdata
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaRilevazioneAnalisiControlloAttrezzatura(myConnection, myTrans, Chiave)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return New RilevazioneAnalisiControlloAttrezzatura
        End Try
    End Function

    ''' <summary>
    ''' Fetches the row with the given CHIAVE. The loop keeps the last row mapped, so with a unique
    ''' key the result is that row, and with no match retStru stays Nothing.
    ''' </summary>
    Public Function RecuperaRilevazioneAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RilevazioneAnalisiControlloAttrezzatura
        Try
            Dim retStru As RilevazioneAnalisiControlloAttrezzatura = Nothing
            ' SELECT NOME CAMPI
            Dim stringaSQL As String = "SELECT * FROM dt_attr_coman_ril WHERE CHIAVE=" & Chiave
            Dim cmd As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be enlisted in it, so the
            ' transaction is attached only when one was passed in.
            If (DBdataTran Is Nothing) Then
                cmd = New OdbcCommand(stringaSQL, DBdata)
            Else
                cmd = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            End If
            Dim dataAdapter As New OdbcDataAdapter(cmd)
            Dim dataTable As New DataTable
            ' Fill loads the whole result into memory. Each DataRow is then handed to the mapping
            ' function through the enumerator, which reads it via Current.
            dataAdapter.Fill(dataTable)
            Dim righeDati As IEnumerator = dataTable.Rows.GetEnumerator
            While righeDati.MoveNext
                retStru = RiempiStrutturaRilevazioneAnalisiControlloAttrezzatura(righeDati)
            End While
            Return retStru
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return New RilevazioneAnalisiControlloAttrezzatura
        End Try
    End Function

    ''' <summary>
    ''' Returns every row for one control key. Nothing signals an error, while an empty ArrayList
    ''' means no rows matched.
    ''' </summary>
    Public Function RecuperaListaRilevazioniAnalisiControlloAttrezzatura(ChiaveControllo As Integer) As ArrayList
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaListaRilevazioniAnalisiControlloAttrezzatura(myConnection, myTrans, ChiaveControllo)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        Finally
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaRilevazioniAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ChiaveControllo As Integer) As ArrayList
        Try
            Dim myConnection As OdbcConnection = DBdata
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaListaRilevazioniAnalisiControlloAttrezzatura(myConnection, myTrans, ChiaveControllo)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaRilevazioniAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveControllo As Integer) As ArrayList
        Try
            Dim retList As New ArrayList
            ' SELECT NOME CAMPI
            Dim stringaSQL As String = "SELECT * FROM dt_attr_coman_ril WHERE CHIAVECONTROLLO=" & ChiaveControllo
            Dim cmd As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                cmd = New OdbcCommand(stringaSQL, DBdata)
            Else
                cmd = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            End If
            Dim dataAdapter As New OdbcDataAdapter(cmd)
            Dim dataTable As New DataTable
            dataAdapter.Fill(dataTable)
            Dim righeDati As IEnumerator = dataTable.Rows.GetEnumerator
            While righeDati.MoveNext
                retList.Add(RiempiStrutturaRilevazioneAnalisiControlloAttrezzatura(righeDati))
            End While
            Return retList
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction. The inner call logs its own failures and returns -1
    ''' instead of throwing, so the check on retInteger is what turns a failure into a rollback.
    ''' </summary>
    Public Function InserisciRilevazioneAnalisiControlloAttrezzatura(ChiaveAnalisi As Integer, ChiaveControllo As Integer,
                           ByVal ValoreNumerico As Decimal, ValoreText As String, ByVal Esito As EsitoRilevazioneAnalisiControlloAttrezzatura,
                           ByVal Nota As String, ByVal DataOraCreazione As Date, ByVal DipendenteCreazione As String,
                           ChiaveTestataLottoOrigine As Integer, ByVal QuantitaCampione As Decimal) As Integer
        Dim myConnection As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            myTrans = myConnection.BeginTransaction()
            Dim retInteger As Integer = InserisciRilevazioneAnalisiControlloAttrezzatura(myConnection, myTrans, ChiaveAnalisi, ChiaveControllo, ValoreNumerico,
                           ValoreText, Esito, Nota, DataOraCreazione, DipendenteCreazione)
            If (retInteger <= 0) Then
                Throw New Exception("er_InserisciRilevazioneAnalisiControlloAttrezzatura")
            End If
            ' Commit precedes the explicit Close; the Finally block then finds the connection
            ' closed and does nothing.
            myTrans.Commit()
            myConnection.Close()
            Return retInteger
        Catch exception As Exception
            ' myTrans is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction was actually started.
            If (Not (myTrans) Is Nothing) Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(exception, Login.Utente)
            Return -1
        Finally
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Computes the new key as the table's highest CHIAVE plus one, reading it through the caller's
    ''' connection and transaction, then inserts one row. Returns the new key, or -1 after logging
    ''' when either step fails.
    ''' </summary>
    Public Function InserisciRilevazioneAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveAnalisi As Integer, ChiaveControllo As Integer, ByVal ValoreNumerico As Decimal, ValoreText As String, ByVal Esito As EsitoRilevazioneAnalisiControlloAttrezzatura, ByVal Nota As String, ByVal DataOraCreazione As Date, ByVal DipendenteCreazione As String) As Integer
        Try
            Dim progressivo As Integer = 1
            Dim stringaSQL As String = "SELECT MAX(CHIAVE) FROM dt_attr_coman_ril"
            Dim cmd As New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a DBNull maximum (empty table) into "", so
            ' progressivo stays 1. For example, a current maximum of 41 gives a new key of 42.
            Dim app As String = cmd.ExecuteScalar & ""
            If (app <> "") Then
                progressivo = Integer.Parse(app) + 1
            End If
            stringaSQL = "INSERT INTO dt_attr_coman_ril (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            stringaSQL &= "CHIAVE,CHIAVEANALISI,CHIAVECONTROLLO,VALORENUMERICO,VALORETEXT,ESITO,NOTA,DATAORACREAZIONE,DIPENDENTECREAZIONE)"
            ' Housekeeping columns get fixed values: INUSE 0, blank lock, program and STATO
            ' fields, and PWUTENTE and DITTA taken from the current login.
            stringaSQL = stringaSQL & " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            stringaSQL = stringaSQL & progressivo & ","
            stringaSQL = stringaSQL & ChiaveAnalisi & ","
            stringaSQL = stringaSQL & ChiaveControllo & ","
            ' Rounding to six decimals and swapping the comma for a dot keep the literal valid
            ' under a comma-separator culture. For example, 3.14159265 rounds to 3.141593, prints
            ' as 3,141593 under Italian settings, and is sent as 3.141593.
            stringaSQL = stringaSQL & Math.Round(ValoreNumerico, 6).ToString.Replace(",", ".") & ","
            ' The & "" turns Nothing into an empty string before Utility.ValidateString with
            ' ALFANUM_NULL processes the text that is then quoted.
            stringaSQL = stringaSQL & "'" & Utility.ValidateString(ValoreText & "", TelnoVan.TelnoVan.MatchType.ALFANUM_NULL) & "',"
            ' The enum is stored as its underlying integer value.
            stringaSQL = stringaSQL & CInt(Esito) & ","
            stringaSQL = stringaSQL & "'" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.ALFANUM_NULL) & "',"
            ' The invariant culture and a fixed year-month-day, 24-hour pattern keep the timestamp
            ' text independent of regional settings.
            stringaSQL = stringaSQL & "'" & DataOraCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            stringaSQL = stringaSQL & "'" & Utility.ValidateString(DipendenteCreazione & "", TelnoVan.TelnoVan.MatchType.ALFANUM_NULL) & "')"
            cmd = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            ' Exactly one affected row counts as success; any other count is logged and reported
            ' as -1.
            If (cmd.ExecuteNonQuery <> 1) Then
                Throw New Exception("er_InserisciRilevazioneAnalisiControlloAttrezzatura")
            End If
            Return progressivo
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs one update in its own transaction and commits only if the inner method returns True;
    ''' otherwise it rolls back and returns False.
    ''' </summary>
    Public Function ModificaRilevazioneAnalisiControlloAttrezzatura(ByVal Chiave As Integer, ByVal ValoreNumerico As Decimal, ValoreText As String, ByVal Esito As EsitoRilevazioneAnalisiControlloAttrezzatura, ByVal Nota As String, ByVal DataOraCreazione As Date, ByVal DipendenteCreazione As String) As Boolean
        Dim myConnection As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            myTrans = myConnection.BeginTransaction()
            If (Not (ModificaRilevazioneAnalisiControlloAttrezzatura(myConnection, myTrans, Chiave, ValoreNumerico, ValoreText, Esito, Nota, DataOraCreazione, DipendenteCreazione))) Then
                Throw New Exception("er_ModificaRilevazioneAnalisiControlloAttrezzatura")
            End If
            myTrans.Commit()
            myConnection.Close()
            Return True
        Catch exception As Exception
            If (Not (myTrans) Is Nothing) Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(exception, Login.Utente)
            Return False
        Finally
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Confirms the row exists, reading it on the same connection and transaction, before updating
    ''' it. ChiaveAnalisi and ChiaveControllo are not changed here; only the values, outcome, note,
    ''' creation fields and audit columns are.
    ''' </summary>
    Public Function ModificaRilevazioneAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ValoreNumerico As Decimal, ValoreText As String, ByVal Esito As EsitoRilevazioneAnalisiControlloAttrezzatura, ByVal Nota As String, ByVal DataOraCreazione As Date, ByVal DipendenteCreazione As String) As Boolean
        Try
            Dim recRilevazioneAnalisiControlloAttrezzatura As RilevazioneAnalisiControlloAttrezzatura = RecuperaRilevazioneAnalisiControlloAttrezzatura(DBdata, DBdataTran, Chiave)
            ' Only a record with a positive Chiave counts as found; otherwise the method logs and
            ' returns False.
            If (recRilevazioneAnalisiControlloAttrezzatura.Chiave <= 0) Then
                Throw New Exception("er_RecuperaRilevazioneAnalisiControlloAttrezzatura")
            End If
            Dim stringaSQL As String = "UPDATE dt_attr_coman_ril"
            ' PWDATA comes from the database clock, while PWUTENTE and PWPROGRAMMA record the
            ' current user and Login.ApplicazioneDelTab.
            stringaSQL = stringaSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            stringaSQL = stringaSQL & " PWUTENTE='" & Login.Utente & "',"
            stringaSQL = stringaSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            stringaSQL = stringaSQL & " VALORENUMERICO=" & Math.Round(ValoreNumerico, 6).ToString.Replace(",", ".") & ","
            stringaSQL = stringaSQL & " VALORETEXT='" & Utility.ValidateString(ValoreText & "", TelnoVan.TelnoVan.MatchType.ALFANUM_NULL) & "',"
            stringaSQL = stringaSQL & " ESITO=" & CInt(Esito) & ","
            stringaSQL = stringaSQL & " NOTA='" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.ALFANUM_NULL) & "',"
            stringaSQL = stringaSQL & " DATAORACREAZIONE='" & DataOraCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            stringaSQL = stringaSQL & " DIPENDENTECREAZIONE='" & Utility.ValidateString(DipendenteCreazione & "", TelnoVan.TelnoVan.MatchType.ALFANUM_NULL) & "'"
            stringaSQL = stringaSQL & " WHERE CHIAVE=" & Chiave
            Dim cmd As New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            ' The WHERE on CHIAVE must touch exactly one row for the update to count as
            ' successful.
            If (cmd.ExecuteNonQuery <> 1) Then
                Throw New Exception("er_ModificaRilevazioneAnalisiControlloAttrezzatura")
            End If
            Return True
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one record inside its own transaction. CStr passes the integer key to the inner
    ''' overload as text.
    ''' </summary>
    Public Function EliminaRilevazioneAnalisiControlloAttrezzatura(ByVal Chiave As Integer) As Boolean
        Dim myConnection As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            myTrans = myConnection.BeginTransaction()
            If (Not (EliminaRilevazioneAnalisiControlloAttrezzatura(myConnection, myTrans, CStr(Chiave)))) Then
                Throw New Exception("er_EliminaRilevazioneAnalisiControlloAttrezzatura")
            End If
            myTrans.Commit()
            myConnection.Close()
            Return True
        Catch exception As Exception
            If (Not (myTrans) Is Nothing) Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(exception, Login.Utente)
            Return False
        Finally
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The key arrives as a string. CInt converts it for the existence check, and the same text
    ''' forms the CHIAVE condition given to Utility.DeleteRecord.
    ''' </summary>
    Public Function EliminaRilevazioneAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim RilevazioneAnalisiControlloAttrezzatura As RilevazioneAnalisiControlloAttrezzatura = Me.RecuperaRilevazioneAnalisiControlloAttrezzatura(DBdata, DBdataTran, CInt(Chiave))
            If (RilevazioneAnalisiControlloAttrezzatura.Chiave <= 0) Then
                Throw New Exception("er_RilevazioneAnalisiControlloAttrezzatura")
            End If
            Dim listaWhere As New Specialized.StringCollection
            listaWhere.Add("CHIAVE=" & Chiave)
            ' Success requires Utility.DeleteRecord to report exactly one row; any other count
            ' throws, and the wrapper then rolls back.
            If (Utility.DeleteRecord(DBdata, DBdataTran, "dt_attr_coman_ril", listaWhere, True) <> 1) Then
                Throw New Exception("er_DeleteRecord")
            End If
            Return True
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Contr_manutenzione da effettuare"
    ''' <summary>
    ''' Copies the current DataRow's columns into a new ContrManutenDaEffettuare, with column
    ''' TIPOCONTRMANUTEN feeding TipoControllo. Values are read late-bound and converted implicitly,
    ''' except the plan key, which goes through CInt. A value that cannot convert makes the method
    ''' log and return an empty instance instead of a partly filled one.
    ''' </summary>
    Private Function RiempiStrutturaContrManutenDaEffettuare(RigheDati As IEnumerator) As ContrManutenDaEffettuare
        Try
            Dim retStru As New ContrManutenDaEffettuare
            With retStru
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiavePianoContrManuten = CInt(RigheDati.Current("CHIAVEPIANOCONTRMANUTEN"))
                .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                .TipoControllo = RigheDati.Current("TIPOCONTRMANUTEN")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .Data = RigheDati.Current("DATA")
                .Dipendente = RigheDati.Current("DIPENDENTE")
            End With
            Return retStru
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return New ContrManutenDaEffettuare
        End Try
    End Function

    ''' <summary>
    ''' Uses the same three-layer connection pattern as the readings above, here against
    ''' dt_attr_comandaeff.
    ''' </summary>
    Public Function RecuperaContrManutenDaEffettuare(ByVal Chiave As Integer) As ContrManutenDaEffettuare
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaContrManutenDaEffettuare(myConnection, myTrans, Chiave)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return New ContrManutenDaEffettuare
        Finally
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    Public Function RecuperaContrManutenDaEffettuare(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ContrManutenDaEffettuare
        Try
            Dim myConnection As OdbcConnection = DBdata
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaContrManutenDaEffettuare(myConnection, myTrans, Chiave)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return New ContrManutenDaEffettuare
        End Try
    End Function

    ''' <summary>
    ''' Returns the last row matching the key, or Nothing when none exists. Unlike the two list
    ''' queries below, this lookup does not filter by DITTA.
    ''' </summary>
    Public Function RecuperaContrManutenDaEffettuare(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ContrManutenDaEffettuare
        Try
            Dim retStru As ContrManutenDaEffettuare = Nothing
            ' SELECT NOME CAMPI
            Dim stringaSQL As String = "SELECT * FROM dt_attr_comandaeff WHERE CHIAVE=" & Chiave
            Dim cmd As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                cmd = New OdbcCommand(stringaSQL, DBdata)
            Else
                cmd = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            End If
            Dim dataAdapter As New OdbcDataAdapter(cmd)
            Dim dataTable As New DataTable
            dataAdapter.Fill(dataTable)
            Dim righeDati As IEnumerator = dataTable.Rows.GetEnumerator
            While righeDati.MoveNext
                retStru = RiempiStrutturaContrManutenDaEffettuare(righeDati)
            End While
            Return retStru
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return New ContrManutenDaEffettuare
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates, and closes it in Finally. Returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaListaContrManutenDaEffettuare(ByVal CodiceProdotto As String) As ArrayList
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaListaContrManutenDaEffettuare(myConnection, myTrans, CodiceProdotto)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        Finally
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaContrManutenDaEffettuare(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As ArrayList
        Try
            Dim myConnection As OdbcConnection = DBdata
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaListaContrManutenDaEffettuare(myConnection, myTrans, CodiceProdotto)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the entries for one product within the current company. Nothing means an error, and an
    ''' empty list means no rows.
    ''' </summary>
    Public Function RecuperaListaContrManutenDaEffettuare(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As ArrayList
        Try
            Dim retList As New ArrayList
            ' SELECT NOME CAMPI
            Dim stringaSQL As String = "SELECT * FROM dt_attr_comandaeff WHERE DITTA=? AND " &
                " CODICEPRODOTTO=?"
            Dim cmd As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                cmd = New OdbcCommand(stringaSQL, DBdata)
            Else
                cmd = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position and ignores the names, so these two calls must
            ' stay in the same order as DITTA and CODICEPRODOTTO in the SQL. The & "" sends an
            ' empty string instead of Nothing.
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            Dim dataAdapter As New OdbcDataAdapter(cmd)
            Dim dataTable As New DataTable
            dataAdapter.Fill(dataTable)
            Dim righeDati As IEnumerator = dataTable.Rows.GetEnumerator
            While righeDati.MoveNext
                retList.Add(RiempiStrutturaContrManutenDaEffettuare(righeDati))
            End While
            Return retList
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for the plan-key listing and closes it in Finally. A failure
    ''' anywhere yields Nothing.
    ''' </summary>
    Public Function RecuperaListaContrManutenDaEffettuareDaChiavePiano(ByVal ChiavePiano As Integer) As ArrayList
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Me.Login.DBAziendaString
            myConnection.Open()
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaListaContrManutenDaEffettuareDaChiavePiano(myConnection, myTrans, ChiavePiano)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        Finally
            If (myConnection.State <> 0) Then
                myConnection.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaContrManutenDaEffettuareDaChiavePiano(ByRef DBdata As OdbcConnection, ByVal ChiavePiano As Integer) As ArrayList
        Try
            Dim myConnection As OdbcConnection = DBdata
            Dim myTrans As OdbcTransaction = Nothing
            Return RecuperaListaContrManutenDaEffettuareDaChiavePiano(myConnection, myTrans, ChiavePiano)
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the entries belonging to one maintenance plan key, limited to the current company.
    ''' Each row is mapped by RiempiStrutturaContrManutenDaEffettuare, so a row that fails
    ''' conversion appears as an empty instance in the list.
    ''' </summary>
    Public Function RecuperaListaContrManutenDaEffettuareDaChiavePiano(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePiano As Integer) As ArrayList
        Try
            Dim retList As New ArrayList
            ' SELECT NOME CAMPI
            Dim stringaSQL As String = "SELECT * FROM dt_attr_comandaeff WHERE DITTA='" & Login.Azienda & "' AND " &
                " CHIAVEPIANOCONTRMANUTEN=" & ChiavePiano
            Dim cmd As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                cmd = New OdbcCommand(stringaSQL, DBdata)
            Else
                cmd = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            End If
            Dim dataAdapter As New OdbcDataAdapter(cmd)
            Dim dataTable As New DataTable
            dataAdapter.Fill(dataTable)
            Dim righeDati As IEnumerator = dataTable.Rows.GetEnumerator
            While righeDati.MoveNext
                retList.Add(RiempiStrutturaContrManutenDaEffettuare(righeDati))
            End While
            Return retList
        Catch exception As Exception
            Utility.LogRecord(exception, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
