' Data access for three tables: the delivery-date order settings in pw_setdtconsord (delete,
' restore, lock, unlock and renumbering of ORDINE positions), the transmission document types in
' an_tipodoc_trasm, and a job type lookup. Most operations come as overloads. The outer overload
' opens a connection on Login.DBAziendaString, and for writes begins a transaction. It then
' delegates to the overload that takes an open connection and transaction, and commits or rolls
' back. The inner overloads let a caller chain several steps in one transaction. Failures are
' logged through Utility.LogRecord against Login.Utente and reported as False, Nothing or an empty
' string instead of being thrown.
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports TelnoVan
Imports PWPasswordManager
Imports ConvalidateSerialKey
Imports Siberix.ReportWriter

Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Deletes one pw_setdtconsord row by key in a transaction of its own. Commit only happens when
    ''' the inner overload reports True; otherwise the thrown exception goes to the Catch, which
    ''' logs, rolls back and returns False.
    ''' </summary>
    Public Function EliminaDataConsegnaOrdini(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction is begun on the same connection and handed to the inner overload,
            ' which runs its commands under it but never commits or closes.
            DBDataTran = DBData.BeginTransaction

            ' The inner overload already logs its own failure before returning False, so a failed
            ' delete is logged once there and once more here.
            If Not EliminaDataConsegnaOrdini(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaDataConsegnaOrdini_" & Chiave)
            End If

            DBDataTran.Commit()

            DBData.Close()

            EliminaDataConsegnaOrdini = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' only attempted once a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection on any path that
            ' left it open, such as an exception between Open and the explicit Close.
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Works inside the caller's connection and transaction. Because the key is an Integer,
    ''' concatenating it into the filter can only produce digits and an optional minus sign.
    ''' </summary>
    Public Function EliminaDataConsegnaOrdini(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            Dim FilterFields As New Collections.Specialized.StringCollection
            FilterFields.Add("CHIAVE=" & Chiave)

            ' Any result other than 1 counts as failure and comes back as False, so the caller can
            ' roll back its transaction.
            If Utility.DeleteRecord(DBData, DBDataTran, "pw_setdtconsord", FilterFields, True) <> 1 Then
                Throw New Exception("er_EliminaDataConsegnaOrdini_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same transaction wrapper as the delete, around the STATO update of the inner overload.
    ''' </summary>
    Public Function RipristinaDataConsegnaOrdini(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not RipristinaDataConsegnaOrdini(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_RipristinaDataConsegnaOrdini_" & Chiave)
            End If

            DBDataTran.Commit()

            DBData.Close()

            RipristinaDataConsegnaOrdini = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Calls Utility.SetFlag on pw_setdtconsord with an empty first value and column STATO, for the
    ''' single row with this key; as with the delete, the call must report exactly 1.
    ''' </summary>
    Public Function RipristinaDataConsegnaOrdini(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            Dim FilterFields As New Collections.Specialized.StringCollection
            FilterFields.Add("CHIAVE=" & Chiave)

            If Utility.SetFlag(DBData, DBDataTran, "pw_setdtconsord", "", "STATO", FilterFields) <> 1 Then
                Throw New Exception("er_RipristinaDataConsegnaOrdini_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Releases locks on pw_setdtconsord rows in its own transaction; with the default SessionID
    ''' argument the current session's locks are the target.
    ''' </summary>
    Public Function SbloccaRecordDataConsegnaOrdini(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not SbloccaRecordDataConsegnaOrdini(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordConsegnaOrdini")
            End If

            DBDataTran.Commit()

            DBData.Close()

            SbloccaRecordDataConsegnaOrdini = True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Function

    Public Function SbloccaRecordDataConsegnaOrdini(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try

            Dim FilterFields As New Collections.Specialized.StringCollection

            ' Releasing the whole login uses a LIKE prefix match on Login.IDLogin, so every
            ' USERINUSE value that begins with it is included, covering all sessions of that
            ' login.
            If SbloccaInteroLogin Then
                FilterFields.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is the optional parameter's default and acts as a marker
                ' for the caller's own Login.SessionID. Any other value is used as given, with
                ' single quotes doubled so it stays inside the SQL string literal.
                If SessionID = "SessionID" Then
                    FilterFields.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    FilterFields.Add("USERINUSE='" & Replace(SessionID & "", "'", "''") & "'")
                End If
            End If

            ' Limits the release to locks taken by GestioneAnagrafiche, so locks on the same rows
            ' held by other programs are left in place.
            FilterFields.Add("PRGINUSE='GestioneAnagrafiche'")

            ' The False argument is the opposite of the True that BloccaRecordDataConsegnaOrdini
            ' passes when taking a lock.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_setdtconsord", FilterFields, False, "GestioneAnagrafiche", "", True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Takes a lock on one pw_setdtconsord row inside its own transaction; the lock is only kept
    ''' once Commit succeeds.
    ''' </summary>
    Public Function BloccaRecordDataConsegnaOrdini(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not BloccaRecordDataConsegnaOrdini(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_BloccaRecord")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            BloccaRecordDataConsegnaOrdini = True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    Public Function BloccaRecordDataConsegnaOrdini(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            Dim FilterFields As New Collections.Specialized.StringCollection

            ' The integer key goes through alphanumeric validation and is then compared as a
            ' quoted string.
            FilterFields.Add("CHIAVE='" & Utility.ValidateString(Chiave, TelnoVan.TelnoVan.MatchType.Alphanumeric) & "'")
            ' A lock is requested only when IsDBRecordLock does not already report the row as
            ' locked. Both paths return True, so True means the row ends up marked as locked, not
            ' that this call marked it.
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, FilterFields, "pw_setdtconsord", True).isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_setdtconsord", FilterFields, True, "SessionID", "GestioneAnagrafiche", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the ORDINE renumbering in a transaction of its own, so the multi-row UPDATE is applied
    ''' entirely or not at all.
    ''' </summary>
    Public Function RicalcolaOrdine(ByVal Chiave As Integer, ByVal Ordine As Integer, ByVal NomeTabella As String, ByVal Verso As VersoRicalcolo) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not RicalcolaOrdine(DBData, DBDataTran, Chiave, Ordine, NomeTabella, Verso) Then
                Throw New Exception("er_RicalcolaOrdine")
            End If

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Same close-if-open check as the other wrappers, written with ConnectionState.Closed
            ' instead of 0.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Shifts ORDINE by one for the rows of pw_setdtconsord that share NomeTabella; rows of other
    ''' NOMETABELLA values are never touched. Ordine is an Integer, so it is concatenated directly,
    ''' while the table name is bound as a parameter.
    ''' </summary>
    Public Function RicalcolaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Ordine As Integer, ByVal NomeTabella As String, ByVal Verso As VersoRicalcolo) As Boolean

        Try

            Dim strSQL As String = ""

            Select Case Verso

                ' Closes the gap at position Ordine: with rows at 1, 2, 3, 4 and Ordine 2, the
                ' rows at 3 and 4 become 2 and 3.
                Case VersoRicalcolo.Decrementa
                    strSQL = "UPDATE pw_setdtconsord SET ORDINE = ORDINE - 1 WHERE ORDINE > " & Ordine & " AND NOMETABELLA = ?"
                ' Opens a slot at position Ordine: with rows at 1, 2, 3, Ordine 2 and Chiave 7,
                ' the rows at 2 and 3 move to 3 and 4, and row 7 is excluded so it is not shifted
                ' with them. Chiave 0 shifts every matching row.
                Case VersoRicalcolo.Incrementa
                    strSQL = "UPDATE pw_setdtconsord SET ORDINE = ORDINE + 1 WHERE ORDINE >= " & Ordine & " AND NOMETABELLA = ?" _
                        & If(Chiave <> 0, " AND CHIAVE <> " & Chiave, "")
            End Select

            ' Any other Verso value leaves strSQL empty, so nothing runs and the method still
            ' returns True.
            If (strSQL).Trim <> "" Then
                Dim DBComm As New OdbcCommand(strSQL, DBdata, DBdataTran)
                ' ODBC binds ? markers by position, so the name is only a label; appending ""
                ' turns a Nothing table name into an empty string.
                DBComm.Parameters.AddWithValue("@NOMETABELLA", NomeTabella & "")
                Dim RetVal As Integer
                RetVal = DBComm.ExecuteNonQuery

                ' ExecuteNonQuery returns the number of rows changed, so 0 (nothing to shift, for
                ' example when Ordine is past the last position) is accepted; only a negative
                ' result is treated as failure.
                If RetVal < 0 Then
                    Throw New Exception("er_RicalcolaOrdine")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Tabella Tipi Documento Trasmissione"

    ''' <summary>
    ''' Maps the current row to a TipoDocTrasm, converting FLUSSO to the FlussoDocTrasm enumeration.
    ''' If a column can't be converted, the error is logged and Nothing is returned for that row,
    ''' while the caller's loop goes on.
    ''' </summary>
    Private Function RiempiStrutturaTipoDocTrasm(ByVal DBRead As IDataReader) As TipoDocTrasm
        Try
            RiempiStrutturaTipoDocTrasm = New TipoDocTrasm With
                {
                    .Codice = DBRead("CODICE"),
                    .Descrizione = DBRead("DESCRIZIONE"),
                    .FlussoDocTrasm = CType(DBRead("FLUSSO"), FunzioniAnagrafiche.FlussoDocTrasm)
                }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' A read with no transaction: DBDataTran stays Nothing, so the full overload builds a command
    ''' without one.
    ''' </summary>
    Public Function RecuperaTipoDocTrasm(ByVal Codice As String) As TipoDocTrasm

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim RetValue As TipoDocTrasm

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RetValue = RecuperaTipoDocTrasm(DBData, DBDataTran, Codice)

            DBData.Close()

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Lets a caller that holds an open connection but no transaction reuse the full overload.
    ''' </summary>
    Public Function RecuperaTipoDocTrasm(ByRef DBdata As OdbcConnection, ByVal Codice As String) As TipoDocTrasm
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            Return RecuperaTipoDocTrasm(DBdata, DBDataTran, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaTipoDocTrasm(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As TipoDocTrasm

        Try

            ' Starts as an empty instance, which is what the caller receives when no row matches;
            ' Nothing is returned only on an error.
            Dim RetValue As New TipoDocTrasm
            Dim strSQL As String

            ' Matches rows shared by all companies (null or empty DITTA) and rows for the current
            ' company. The code is validated before being put into the SQL text.
            strSQL = "SELECT * FROM an_tipodoc_trasm WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQL &= " AND CODICE='" & Utility.ValidateString((Codice) & "", TelnoVan.TelnoVan.MatchType.Alphanumeric) & "'"

            Dim DBCommand As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBdata, DBTran)
            Else
                DBCommand = New OdbcCommand(strSQL, DBdata)
            End If

            ' The adapter loads all matching rows into the DataTable, so the reader below walks
            ' memory and does not hold the connection.
            Dim da As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable
            Dim DBRead As IDataReader

            da.Fill(dt)
            DBRead = dt.CreateDataReader

            ' Every matching row is mapped and the last one read is kept. If a shared row and a
            ' company row carry the same code, the query sets no order, so which one wins depends
            ' on the database.
            While DBRead.Read
                RetValue = RiempiStrutturaTipoDocTrasm(DBRead)
            End While

            DBRead.Close()

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the visible transmission document types, or only the one whose code is
    ''' FiltroTipoDocTrasm when that is not empty, as a SortedList keyed and ordered by CODICE.
    ''' </summary>
    Public Function RecuperaHashTipoDocTrasm(ByVal FiltroTipoDocTrasm As String) As SortedList

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RetValue As SortedList = RecuperaHashTipoDocTrasm(DBdata, DBdataTran, FiltroTipoDocTrasm)

            DBdata.Close()

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    Public Function RecuperaHashTipoDocTrasm(ByRef DBdata As OdbcConnection, ByVal FiltroTipoDocTrasm As String) As SortedList

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            Return RecuperaHashTipoDocTrasm(DBdata, DBdataTran, FiltroTipoDocTrasm)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Unlike the flow-based lookups below, this query does not filter on STATO.
    ''' </summary>
    Public Function RecuperaHashTipoDocTrasm(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal FiltroTipoDocTrasm As String) As SortedList

        Try

            Dim RetValue As New SortedList
            Dim strSQL As String

            strSQL = "SELECT * FROM an_tipodoc_trasm WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            ' The condition and its parameter are added under the same test, keeping the single ?
            ' marker and the single parameter in step.
            If FiltroTipoDocTrasm <> "" Then strSQL &= " AND CODICE=?"

            Dim DBCommand As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBdata, DBTran)
            Else
                DBCommand = New OdbcCommand(strSQL, DBdata)
            End If

            If FiltroTipoDocTrasm <> "" Then DBCommand.Parameters.AddWithValue("@CODICE", FiltroTipoDocTrasm)

            Dim da As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable
            Dim DBRead As IDataReader

            da.Fill(dt)
            DBRead = dt.CreateDataReader

            While DBRead.Read
                ' SortedList.Add throws on a repeated key, so a code found both as a shared row
                ' and as a company row makes the whole call log and return Nothing. Keys are
                ' stored as read, without trimming.
                RetValue.Add(DBRead("CODICE"), RiempiStrutturaTipoDocTrasm(DBRead))
            End While

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#Region "Flusso"

    ''' <summary>
    ''' Loads the active transmission document types whose FLUSSO is in the comma-separated
    ''' ListaFlussi into a Hashtable keyed by trimmed CODICE.
    ''' </summary>
    Public Function RecuperaHashTipoDocTrasmDaFlusso(ByVal ListaFlussi As String) As Hashtable

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RetValue As Hashtable = RecuperaHashTipoDocTrasmDaFlusso(DBdata, DBdataTran, ListaFlussi)

            DBdata.Close()

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    Public Function RecuperaHashTipoDocTrasmDaFlusso(ByRef DBdata As OdbcConnection, ByVal ListaFlussi As String) As Hashtable
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            Return RecuperaHashTipoDocTrasmDaFlusso(DBdata, DBdataTran, ListaFlussi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaHashTipoDocTrasmDaFlusso(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal ListaFlussi As String) As Hashtable

        Try

            Dim RetValue As New Hashtable
            Dim strSQL As String

            ' Active means STATO is null or empty; the same test is used by the code-list query
            ' below.
            strSQL = "SELECT * FROM an_tipodoc_trasm WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"

            Dim DBCommand As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBdata, DBTran)
            Else
                DBCommand = New OdbcCommand(strSQL, DBdata)
            End If

            ' AggiungiParametriFlussi adds one parameter per value to this same command and
            ' returns the matching markers. It must therefore run after the command is created and
            ' before Fill; the markers go last in the text, so their positions match the
            ' parameters.
            DBCommand.CommandText &= " AND FLUSSO IN (" & AggiungiParametriFlussi(DBCommand, ListaFlussi) & ")"

            Dim da As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable
            Dim DBRead As IDataReader

            da.Fill(dt)
            DBRead = dt.CreateDataReader

            While DBRead.Read
                ' Codes are trimmed before being used as keys, so "A " and "A" collide;
                ' Hashtable.Add then throws and the call returns Nothing.
                RetValue.Add((DBRead("CODICE") & "").trim, RiempiStrutturaTipoDocTrasm(DBRead))
            End While

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the active codes for the given flows as one comma-separated string, for example rows
    ''' "A " and "B" give "A,B"; an empty string is returned when nothing matches or on error.
    ''' </summary>
    Public Function RecuperaListaCodTipoDocTrasmDaFlusso(ByVal ListaFlussi As String) As String

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaListaCodTipoDocTrasmDaFlusso = RecuperaListaCodTipoDocTrasmDaFlusso(DBdata, DBdataTran, ListaFlussi)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    Public Function RecuperaListaCodTipoDocTrasmDaFlusso(ByRef DBdata As OdbcConnection, ByVal ListaFlussi As String) As String
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            Return RecuperaListaCodTipoDocTrasmDaFlusso(DBdata, DBdataTran, ListaFlussi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    Public Function RecuperaListaCodTipoDocTrasmDaFlusso(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal ListaFlussi As String) As String

        Try

            Dim RetValue As String = ""
            Dim strSQL As String

            ' Only CODICE is selected because the result is just the joined codes.
            strSQL = "SELECT CODICE FROM an_tipodoc_trasm WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"

            Dim DBCommand As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBdata, DBTran)
            Else
                DBCommand = New OdbcCommand(strSQL, DBdata)
            End If

            DBCommand.CommandText &= " AND FLUSSO IN (" & AggiungiParametriFlussi(DBCommand, ListaFlussi) & ")"

            Dim da As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable
            Dim DBRead As IDataReader

            da.Fill(dt)
            DBRead = dt.CreateDataReader

            While DBRead.Read
                RetValue &= (DBRead("CODICE") & "").trim & ","
            End While

            ' Each code is followed by a comma, so the trailing one is stripped here. With no rows
            ' the string stays empty and is returned as is.
            If (RetValue & "").trim.EndsWith(",") Then
                RetValue = (RetValue & "").trim.TrimEnd(CChar(","))
            End If

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Unlike the outer overload, which returns "" on error, this one returns Nothing, and
            ' the two-argument overload passes that through.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns a list such as 1, '2', 'A''B', into three parameters (1, 2 and A'B) and returns
    ''' "?,?,?". Surrounding single quotes are removed and doubled quotes undone, so values written
    ''' as SQL literals still work. Empty entries are skipped, and values that parse as Integer are
    ''' bound as Integer, the rest as strings.
    ''' </summary>
    Private Function AggiungiParametriFlussi(ByVal DBCommand As OdbcCommand, ByVal ListaFlussi As String) As String
        Dim Segnaposti As String = ""
        For Each Elemento As String In (ListaFlussi & "").Split(","c)
            Dim Valore As String = Elemento.Trim
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Valore = Valore.Substring(1, Valore.Length - 2).Replace("''", "'")
            End If
            If Valore = "" Then Continue For
            Segnaposti &= If(Segnaposti = "", "?", ",?")
            Dim ValoreNumerico As Integer
            If Integer.TryParse(Valore, ValoreNumerico) Then
                ' Naming by the current parameter count keeps names distinct even when the command
                ' already holds parameters; ODBC ignores the names and binds in order.
                DBCommand.Parameters.AddWithValue("@FLUSSO" & DBCommand.Parameters.Count, ValoreNumerico)
            Else
                DBCommand.Parameters.AddWithValue("@FLUSSO" & DBCommand.Parameters.Count, Valore)
            End If
        Next
        Return Segnaposti
    End Function

#End Region

#End Region

#Region "Tabella Tipi Commessa"
    ''' <summary>
    ''' Reads the element at RigheDati.Current, so the caller must already have advanced the
    ''' enumerator with a successful MoveNext. Columns are looked up by name through late binding on
    ''' that element; on any failure it logs and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTipoCommessa(ByVal RigheDati As System.Collections.IEnumerator) As TipoCommessa
        Try
            RiempiStrutturaTipoCommessa = New TipoCommessa With
                {.Codice = RigheDati.Current("CODICE"),
                 .Descrizione = RigheDati.Current("DESCRIZIONE"),
                 .Progettazione = RigheDati.Current("PROGETTAZIONE"),
                 .Montaggio = RigheDati.Current("MONTAGGIO"),
                 .Stoccaggio = RigheDati.Current("STOCCAGGIO")
                }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and treats a result whose Codice is blank as not
    ''' found, throwing so the miss is logged; every failure ends in Nothing.
    ''' </summary>
    Public Function RecuperaTipoCommessa(ByVal Codice As String) As TipoCommessa

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim RetValue As TipoCommessa

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RetValue = RecuperaTipoCommessa(DBData, DBDataTran, Codice)
            If (RetValue.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaTipoCommessa_" & Codice)
            End If

            DBData.Close()

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Function

#End Region

End Class
