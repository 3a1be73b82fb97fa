' Stores, reads, edits and deletes medical-visit notices in two tables. In dt_hr_vismed_avv each
' row is keyed to a personal record through CHIAVEANAGRAFICA. In dt_hr_dip_vismed_avv each row
' belongs to a visit through CHIAVEVISITA and can point to a default notice through
' CHIAVEAVVISODEF. Overloads without a connection open one from Login.DBAziendaString, start a
' transaction when they write, call the overload that takes a connection and transaction, then
' commit or roll back; the connection-taking overloads leave commit and close to the caller. Every
' method catches its own exceptions, logs them with Utility.LogRecord and reports failure through
' its return value instead of rethrowing.
Imports System.Runtime.CompilerServices
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniPaghe
Imports System.IO
Imports System.IO.Compression
Imports Ionic.Zip
Imports PWPasswordManager.PasswordManager
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports Siberix.ReportViewer.SR2010

Partial Public Class FunzioniHR

#Region "Variabili generali"
#End Region

#Region "Avvisi Visita Medica"

   ''' <summary>
   ''' Returns True only when the row was inserted and committed. An inner result of 0 (its failure
   ''' value) or any exception rolls back and returns False, so this overload never hands the new
   ''' key to the caller.
   ''' </summary>
   Public Function InserisciAvvisoAnagraficaVisita(ByVal ChiaveAnagrafica As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
      Dim bRes As Boolean

      Dim DBData As New Odbc.OdbcConnection
      Dim DBDataTran As Odbc.OdbcTransaction = Nothing

      Try
         'apro le connessioni
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()

         'inizio la transazione
         DBDataTran = DBData.BeginTransaction

         If InserisciAvvisoAnagraficaVisita(DBData, DBDataTran, ChiaveAnagrafica, TipoAvviso, Periodo, TipoPeriodo, Messaggio) <= 0 Then
            Throw New Exception("er_InserisciAvvisoAnagraficaVisita_" & ChiaveAnagrafica)
         End If

         DBDataTran.Commit()

         DBData.Close()
         bRes = True
      Catch ex As Exception
         ' Guarded because Open or BeginTransaction can fail before a transaction exists. A
         ' Rollback that throws here would escape the method, although Finally still closes the
         ' connection.
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         Utility.LogRecord(ex, Login.Utente)
         bRes = False
      Finally
         ' Closes the connection when a failure skipped the Close inside the Try block.
         If DBData.State <> ConnectionState.Closed Then DBData.Close()
      End Try

      Return bRes
   End Function

   ''' <summary>
   ''' Inserts one notice for the given personal-record key inside the caller's transaction and
   ''' returns its new CHIAVE, or 0 on any failure. The caller must commit.
   ''' </summary>
   Public Function InserisciAvvisoAnagraficaVisita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAnagrafica As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Integer
      Dim k As Integer
      Try
         'inserimento avviso
         Dim strSQLAvviso As String = "INSERT INTO dt_hr_vismed_avv (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEANAGRAFICA, TIPOAVVISO, PERIODO, TIPOPERIODO, MESSAGGIO) VALUES "
         ' The four ? markers fill USERINUSE, PWUTENTE, PWPROGRAMMA and DITTA in that order. ODBC
         ' binds markers by position, so the AddWithValue calls below must keep this order
         ' whatever names they carry.
         strSQLAvviso += " (0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
         ' The key is computed inside the statement as the current maximum plus one. With a
         ' highest CHIAVE of 41 the new row gets 42, and on an empty table COALESCE turns the NULL
         ' maximum into 1.
         strSQLAvviso += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_vismed_avv AS NEWK),"
         strSQLAvviso += " " & ChiaveAnagrafica & ","
         ' Enum values joined with & are written as their numeric values, so TIPOAVVISO and
         ' TIPOPERIODO hold integers.
         strSQLAvviso += " " & TipoAvviso & ","
         strSQLAvviso += " " & Periodo & ","
         strSQLAvviso += " " & TipoPeriodo & ","
         ' Appending an empty string turns a Nothing message into a string before Trim, so a
         ' missing message does not throw here.
         strSQLAvviso += " '" & Utility.ValidateString((Messaggio & "").Trim, MatchType.String_Sql) & "'"
         strSQLAvviso += ");"

         Dim CmdAvviso As New Odbc.OdbcCommand(strSQLAvviso, DBData, DBDataTran)
         CmdAvviso.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
         CmdAvviso.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
         CmdAvviso.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
         CmdAvviso.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
         ' Exactly one inserted row is required; any other count jumps to the Catch and the method
         ' returns 0.
         If CmdAvviso.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAvvisoAnagraficaVisita_" & ChiaveAnagrafica)

         'recupero la chiave
         k = 0
         ' The new key is read back as the highest CHIAVE carrying this session's USERINUSE value.
         ' That is the row just written as long as this session has no row with a higher key. The
         ' query runs in the same transaction, so the uncommitted row is visible to it.
         strSQLAvviso = "SELECT MAX(CHIAVE) FROM dt_hr_vismed_avv WHERE USERINUSE = ?"
         CmdAvviso = New Odbc.OdbcCommand(strSQLAvviso, DBData, DBDataTran)
         CmdAvviso.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
         k = CType(CmdAvviso.ExecuteScalar, Integer)

         Return k

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return 0
      End Try
   End Function

   ''' <summary>
   ''' Rewrites the type, period, period unit and message of one notice by CHIAVE, leaving PWDATA
   ''' and STATO untouched. Returns False unless exactly one row changed, so an unknown key counts
   ''' as failure.
   ''' </summary>
   Public Function ModificaAvvisoAnagraficaVisita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
      Try
         'modifico l'avviso
         Dim strSQLUpdate As String = "UPDATE dt_hr_vismed_avv SET "
         strSQLUpdate += " TIPOAVVISO = " & TipoAvviso & ","
         strSQLUpdate += " PERIODO = " & Periodo & ","
         strSQLUpdate += " TIPOPERIODO = " & TipoPeriodo & ","
         strSQLUpdate += " MESSAGGIO = '" & Utility.ValidateString((Messaggio & "").Trim, MatchType.String_Sql) & "'"
         strSQLUpdate += " WHERE CHIAVE = " & ChiaveAvviso

         Dim cmdeleuing As New Odbc.OdbcCommand(strSQLUpdate, DBData, DBDataTran)
         If cmdeleuing.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaAvvisoAnagraficaVisita_" & ChiaveAvviso)

         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Deletes one personal-record notice in its own transaction. Any failure of the inner overload
   ''' rolls back and returns False.
   ''' </summary>
   Public Function EliminaAvvisoAnagraficaVisita(ByVal ChiaveAvviso As Integer) As Boolean
      Dim res As Boolean

      Dim DBData As New Odbc.OdbcConnection
      Dim DBDataTran As Odbc.OdbcTransaction = Nothing

      Try
         'apro le connessioni
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()

         'inizio la transazione
         DBDataTran = DBData.BeginTransaction

         If Not EliminaAvvisoAnagraficaVisita(DBData, DBDataTran, ChiaveAvviso) Then Throw New Exception("er_EliminaAvvisoAnagraficaVisita_" & ChiaveAvviso)

         DBDataTran.Commit()

         DBData.Close()

         res = True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         res = False
      Finally
         If DBData.State <> ConnectionState.Closed Then DBData.Close()
      End Try

      Return res
   End Function

   ''' <summary>
   ''' Deletes by CHIAVE only, with no DITTA condition, inside the caller's transaction.
   ''' </summary>
   Public Function EliminaAvvisoAnagraficaVisita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer) As Boolean
      Try
         'elimino l'avvviso 
         Dim wc As New Specialized.StringCollection
         wc.Add("CHIAVE = " & ChiaveAvviso)
         ' More than one deleted row, or the error value -1, counts as failure. A key that
         ' matches nothing still returns True.
         Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_vismed_avv", wc, True)
         If Righe > 1 OrElse Righe < 0 Then Throw New Exception("er_EliminaAvvisoAnagraficaVisita_" & ChiaveAvviso)

         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Tells whether any notice rows exist for the personal record, counting rows of the current
   ''' company and rows with no company set. An error also yields False, so False alone does not
   ''' prove there are none.
   ''' </summary>
   Public Function PresentiAvvisiAnagraficaVisita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAnag As Integer) As Boolean
      Try
         Dim SQL As String
         SQL = "SELECT COUNT(*) FROM dt_hr_vismed_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND CHIAVEANAGRAFICA=" & ChiaveAnag
         Dim CMD As Odbc.OdbcCommand
         ' The transaction is optional here. ADO.NET rejects a command that runs on a connection
         ' with a pending transaction unless that transaction is attached, so callers inside one
         ' must pass it.
         If DBDataTran Is Nothing Then
            CMD = New Odbc.OdbcCommand(SQL, DBData)
         Else
            CMD = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
         End If
         CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
         ' COUNT(*) always yields one row, so k is 0 when nothing matches.
         Dim k As Integer = CMD.ExecuteScalar
         Return (k > 0)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Builds one notice from the row the enumerator currently points at, so the caller must already
   ''' have called MoveNext. Integer, Boolean and enum columns go through CType, so a NULL in any of
   ''' them throws and the method returns Nothing instead of a partly filled object. The
   ''' CHIAVEVISITA and CHIAVEAVVISODEF columns it reads come from dt_hr_dip_vismed_avv rows.
   ''' </summary>
   Private Function RiempiStrutturaAvvisoVisitaMedica(ByVal RigheDati As System.Collections.IEnumerator) As AvvisoVisitaMedica
      Try
         Dim info As New AvvisoVisitaMedica _
            With {.Inuse = CType(RigheDati.Current("INUSE"), Boolean), _
            .UserInuse = RigheDati.Current("USERINUSE"), _
            .PrgInuse = RigheDati.Current("PRGINUSE"), _
            .PWData = RigheDati.Current("PWDATA"), _
            .PWUtente = RigheDati.Current("PWUTENTE"), _
            .PWProgramma = RigheDati.Current("PWPROGRAMMA"), _
            .Stato = RigheDati.Current("STATO"), _
            .Ditta = RigheDati.Current("DITTA"), _
            .Chiave = CType(RigheDati.Current("CHIAVE"), Integer), _
            .ChiaveVisita = CType(RigheDati.Current("CHIAVEVISITA"), Integer), _
            .TipoAvviso = CType(RigheDati.Current("TIPOAVVISO"), TipoAvvisoCorso), _
            .Periodo = CType(RigheDati.Current("PERIODO"), Integer), _
            .TipoPeriodo = CType(RigheDati.Current("TIPOPERIODO"), TipoPeriodo), _
            .Messaggio = RigheDati.Current("MESSAGGIO"), _
            .ChiaveAvvisoDefault = CType(RigheDati.Current("CHIAVEAVVISODEF"), Integer) _
            }
         Return info
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Opens its own connection and reads without a transaction. Returns Nothing both when no row
   ''' matches and on error.
   ''' </summary>
   Public Function RecuperaAvvisoVisitaMedica(ByVal Chiave As Integer) As AvvisoVisitaMedica
      Dim DBData As New Odbc.OdbcConnection
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         Dim info As AvvisoVisitaMedica
         info = RecuperaAvvisoVisitaMedica(DBData, Nothing, Chiave)
         DBData.Close()
         Return info
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      Finally
         If DBData.State <> ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   ''' <summary>
   ''' Uses a connection the caller has already opened, without a transaction, and leaves it open.
   ''' </summary>
   Public Function RecuperaAvvisoVisitaMedica(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AvvisoVisitaMedica
      Try
         Dim info As AvvisoVisitaMedica
         info = RecuperaAvvisoVisitaMedica(DBdata, Nothing, Chiave)
         Return info
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Looks up one visit notice by CHIAVE. Rows with an empty or NULL DITTA match for every
   ''' company, alongside rows of Login.Azienda.
   ''' </summary>
   Public Function RecuperaAvvisoVisitaMedica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AvvisoVisitaMedica
      Try
         Dim info As AvvisoVisitaMedica
         Dim StrSql As String
         StrSql = "SELECT * FROM dt_hr_dip_vismed_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave
         Dim DBInfo As Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql, Nothing)
         ' A Nothing enumerator means the query itself failed. Throwing here gets it logged and
         ' reported as a Nothing result.
         If DBInfo Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSql)
         'riempio la struttura
         info = Nothing
         ' Each matching row overwrites info, so if several rows share the key the last one
         ' enumerated is returned. With no rows, info stays Nothing.
         While DBInfo.MoveNext
            info = RiempiStrutturaAvvisoVisitaMedica(DBInfo)
         End While
         Return info
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Opens its own connection; the Corso argument is passed on as the visit key of the full
   ''' overload.
   ''' </summary>
   Public Function RecuperaListaAvvisiVisitaMedica(ByVal Corso As Integer, ByVal Personalizzati As Boolean) As Collections.Generic.List(Of AvvisoVisitaMedica)
      Dim DBData As New Odbc.OdbcConnection
      Try
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()
         Dim info As Collections.Generic.List(Of AvvisoVisitaMedica)
         info = RecuperaListaAvvisiVisitaMedica(DBData, Nothing, Corso, Personalizzati)
         DBData.Close()
         Return info
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      Finally
         If DBData.State <> ConnectionState.Closed Then DBData.Close()
      End Try
   End Function
   Public Function RecuperaListaAvvisiVisitaMedica(ByRef DBdata As Odbc.OdbcConnection, ByVal Corso As Integer, ByVal Personalizzati As Boolean) As Collections.Generic.List(Of AvvisoVisitaMedica)
      Try
         Return RecuperaListaAvvisiVisitaMedica(DBdata, Nothing, Corso, Personalizzati)
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Lists the notices of one visit. Personalizzati True keeps rows whose CHIAVEAVVISODEF is 0,
   ''' and False keeps rows with any other value. For example, True appends " AND CHIAVEAVVISODEF =
   ''' 0".
   ''' </summary>
   Public Function RecuperaListaAvvisiVisitaMedica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Visita As Integer, ByVal Personalizzati As Boolean) As Collections.Generic.List(Of AvvisoVisitaMedica)
      Try
         Dim StrSql As String
         StrSql = "SELECT * FROM dt_hr_dip_vismed_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVEVISITA = '" & Visita & "'"
         StrSql &= " AND CHIAVEAVVISODEF " & If(Personalizzati, "=", "<>") & " 0"
         Dim DBInfo As Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql, Nothing)
         If DBInfo Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSql)
         'riempio la struttura
         Dim ListaInfo As New Collections.Generic.List(Of AvvisoVisitaMedica)
         Dim InfoSing As AvvisoVisitaMedica
         ' An empty result is an empty list, while Nothing means the query or the loop failed. A
         ' row that RiempiStrutturaAvvisoVisitaMedica cannot convert is added as a Nothing entry,
         ' so callers may meet Nothing items.
         While DBInfo.MoveNext
            InfoSing = RiempiStrutturaAvvisoVisitaMedica(DBInfo)
            ListaInfo.Add(InfoSing)
         End While
         Return ListaInfo
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Inserts one visit notice, optionally linked to a default notice through ChiaveAvvisoDefault,
   ''' and returns its new CHIAVE. Failure returns -1, not the 0 used by the personal-record insert,
   ''' so each result must be tested against its own failure value.
   ''' </summary>
   Public Function InserisciAvvisoVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveVisita As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String, ByVal ChiaveAvvisoDefault As Integer) As Integer
      Dim k As Integer
      Try

         'inserimento avviso 
         Dim strSQLAvviso As String = "INSERT INTO dt_hr_dip_vismed_avv (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEVISITA, TIPOAVVISO, PERIODO, TIPOPERIODO, MESSAGGIO, CHIAVEAVVISODEF) VALUES "
         strSQLAvviso += " (0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
         ' Same max-plus-one scheme as the other table. Keys are counted per table, so both tables
         ' can hold a CHIAVE of 1.
         strSQLAvviso += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_dip_vismed_avv AS NEWK),"
         strSQLAvviso += " " & ChiaveVisita & ","
         strSQLAvviso += " " & TipoAvviso & ","
         strSQLAvviso += " " & Periodo & ","
         strSQLAvviso += " " & TipoPeriodo & ","
         strSQLAvviso += " '" & Utility.ValidateString((Messaggio & "").Trim, MatchType.String_Sql) & "',"
         strSQLAvviso += " " & ChiaveAvvisoDefault
         strSQLAvviso += ");"

         Dim CmdAvviso As New Odbc.OdbcCommand(strSQLAvviso, DBData, DBDataTran)
         CmdAvviso.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
         CmdAvviso.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
         CmdAvviso.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
         CmdAvviso.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
         If CmdAvviso.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAvvisoVisitaMedica_" & ChiaveVisita)

         'recupero la chiave
         k = 0
         ' Read back by session as in the personal-record insert; this relies on the uncommitted
         ' row being visible in the open transaction.
         strSQLAvviso = "SELECT MAX(CHIAVE) FROM dt_hr_dip_vismed_avv WHERE USERINUSE = ?"
         CmdAvviso = New Odbc.OdbcCommand(strSQLAvviso, DBData, DBDataTran)
         CmdAvviso.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
         k = CType(CmdAvviso.ExecuteScalar, Integer)

         Return k

      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return -1
      End Try
   End Function

   ''' <summary>
   ''' Edits one visit notice by CHIAVE, also stamping PWDATA with the current time and clearing
   ''' STATO. Exactly one affected row is required, so an unknown key returns False.
   ''' </summary>
   Public Function ModificaAvvisoVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
      Try
         'modifico l'avviso 
         Dim strSQLUpdate As String = "UPDATE dt_hr_dip_vismed_avv SET"
         strSQLUpdate &= " PWDATA = CURRENT_TIMESTAMP,"
         strSQLUpdate &= " STATO = '',"
         strSQLUpdate += " TIPOAVVISO = " & TipoAvviso & ","
         strSQLUpdate += " PERIODO = " & Periodo & ","
         strSQLUpdate += " TIPOPERIODO =" & TipoPeriodo & ","
         strSQLUpdate += " MESSAGGIO = '" & Utility.ValidateString((Messaggio & "").Trim, MatchType.String_Sql) & "'"
         strSQLUpdate += " WHERE CHIAVE = " & ChiaveAvviso

         Dim cmdeleuing As New Odbc.OdbcCommand(strSQLUpdate, DBData, DBDataTran)
         If cmdeleuing.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaAvvisoVisitaMedica_" & ChiaveAvviso)

         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Moves every notice from visit ChiaveOld to visit ChiaveNew. Zero affected rows counts as
   ''' success, so a visit with no notices passes; only a negative count fails.
   ''' </summary>
   Public Function ModificaChiaveVisitaAvvisoVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveOld As Integer, ByVal ChiaveNew As Integer) As Boolean
      Try
         'modifico la chiave visita degli avvisi 
         Dim strSQLUpdate As String = "UPDATE dt_hr_dip_vismed_avv SET"
         strSQLUpdate &= " PWDATA = CURRENT_TIMESTAMP,"
         strSQLUpdate += " CHIAVEVISITA = " & ChiaveNew
         strSQLUpdate += " WHERE CHIAVEVISITA = " & ChiaveOld

         Dim cmdeleuing As New Odbc.OdbcCommand(strSQLUpdate, DBData, DBDataTran)
         If cmdeleuing.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaChiaveVisitaAvvisoVisitaMedica_" & ChiaveOld)

         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Pushes a new type, period, period unit and message to every visit notice created from default
   ''' notice ChiaveAvvisoDef, stamping PWDATA and clearing STATO. Any count other than -1 is
   ''' success, zero included.
   ''' </summary>
   Public Function ModificaAvvisiVisitaMedicaDaDefault(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvvisoDef As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
      Try
         'modifico l'avviso 
         Dim strSQLUpdate As String = "UPDATE dt_hr_dip_vismed_avv SET"
         strSQLUpdate &= " PWDATA = CURRENT_TIMESTAMP,"
         strSQLUpdate &= " STATO='',"
         strSQLUpdate += " TIPOAVVISO = " & TipoAvviso & ","
         strSQLUpdate += " PERIODO = " & Periodo & ","
         strSQLUpdate += " TIPOPERIODO =" & TipoPeriodo & ","
         strSQLUpdate += " MESSAGGIO = '" & Utility.ValidateString((Messaggio & "").Trim, MatchType.String_Sql) & "'"
         ' Passing 0 here matches every row whose CHIAVEAVVISODEF is 0, which are the rows
         ' RecuperaListaAvvisiVisitaMedica returns when Personalizzati is True.
         strSQLUpdate += " WHERE CHIAVEAVVISODEF = " & ChiaveAvvisoDef

         Dim cmdeleuing As New Odbc.OdbcCommand(strSQLUpdate, DBData, DBDataTran)
         If cmdeleuing.ExecuteNonQuery = -1 Then Throw New Exception("er_ModificaAvvisiVisitaMedicaDaDefault_" & ChiaveAvvisoDef)

         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Deletes one visit notice in its own transaction and commits only if the inner overload
   ''' succeeds; otherwise it rolls back and returns False.
   ''' </summary>
   Public Function EliminaAvvisoVisitaMedica(ByVal ChiaveAvviso As Integer) As Boolean
      Dim res As Boolean

      Dim DBData As New Odbc.OdbcConnection
      Dim DBDataTran As Odbc.OdbcTransaction = Nothing

      Try
         'apro le connessioni
         DBData.ConnectionString = Login.DBAziendaString
         DBData.Open()

         'inizio la transazione
         DBDataTran = DBData.BeginTransaction

         If Not EliminaAvvisoVisitaMedica(DBData, DBDataTran, ChiaveAvviso) Then Throw New Exception("er_AvvisoVisitaMedica_" & ChiaveAvviso)

         DBDataTran.Commit()

         DBData.Close()

         res = True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
         res = False
      Finally
         If DBData.State <> ConnectionState.Closed Then DBData.Close()
      End Try

      Return res
   End Function

   ''' <summary>
   ''' Deletes by CHIAVE inside the caller's transaction, with no DITTA condition. Only that row is
   ''' removed; other notices sharing its CHIAVEVISITA or CHIAVEAVVISODEF stay in place.
   ''' </summary>
   Public Function EliminaAvvisoVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer) As Boolean
      Try
         'elimino l'avviso 
         Dim wc As New Specialized.StringCollection
         wc.Add("CHIAVE = " & ChiaveAvviso)
         ' More than one deleted row, or the error value -1, counts as failure. A key that
         ' matches nothing still returns True.
         Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_vismed_avv", wc, True)
         If Righe > 1 OrElse Righe < 0 Then Throw New Exception("er_AvvisoVisitaMedica_" & ChiaveAvviso)

         Return True
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return False
      End Try
   End Function
#End Region

End Class
