' Reverses and records the numbering runs applied to ledger rows in dt_coge_lg, for the journal
' (dt_giornale_def) and for VAT registers (dt_regiva_def). Unlocking clears the row numbers
' already assigned to the ledger rows in the affected date range, deletes the marker records and,
' for VAT, moves the register progress back and removes the period's settlement. Most operations
' come in pairs: one overload opens its own connection on Login.DBAziendaString, begins a
' transaction, delegates and then commits or rolls back; the other runs inside a caller's
' connection and transaction and never commits. Failures are logged through Utility.LogRecord and
' returned as False, -1 or Nothing, so callers must check every result.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Undoes a VAT register period for AnnoCont/Periodo. It zeroes VAT journal numbers in the
    ''' period, deletes the period's register records, sets each register back to the newest
    ''' remaining period, and deletes the period's settlement record. All writes use
    ''' DBdata/DBdataTran, which the caller must commit or roll back. The period lookup and the
    ''' first ledger query run on a second connection opened here, outside the caller's transaction.
    ''' </summary>
    Public Function SbloccaPeriodoRegIva(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, AnnoCont As Integer, Periodo As Integer) As Boolean
        Dim DBDataProgr As New OdbcConnection
        Try
            Dim StrSql As String
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()
            Dim DBCmdprogr As OdbcCommand = Nothing
            Dim DBDaprogr As OdbcDataAdapter
            Dim DTBprogr As System.Data.DataTable
            Dim RigheProgr As IEnumerator
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim Rg As Object

            Dim InfoRegIvaDef As InfoRigaRegIvaDef
            Dim InfoLiquidazIva As InfoLiquidazIva
            InfoRegIvaDef = New InfoRigaRegIvaDef
            ' Only the first returned record supplies the date window. If none is found,
            ' InfoRegIvaDef stays the freshly constructed instance and the later loops over
            ' ArrayInfoRegIvaDef are skipped.
            Dim ArrayInfoRegIvaDef As ArrayList = RecuperaListaRecordInfoRigaRegIvaDefDaAnnoPeriodoRegistro(DBDataProgr, AnnoCont, Periodo, "")
            If Not ArrayInfoRegIvaDef Is Nothing AndAlso ArrayInfoRegIvaDef.Count > 0 Then
                InfoRegIvaDef = ArrayInfoRegIvaDef(0)
            End If

            ' Finds active ledger rows for this company, or with no company, inside the period's
            ' dates that already have a VAT journal row number and SEZREG 0. The dates are
            ' appended to the SQL text unquoted.
            StrSql = "SELECT CHIAVE from dt_coge_lg where (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            StrSql = StrSql & " AND DATAREGISTRAZIONE>=" & InfoRegIvaDef.DataDa
            StrSql = StrSql & " AND DATAREGISTRAZIONE<=" & InfoRegIvaDef.DataA
            StrSql = StrSql & " AND NUMRIGAGIORNALEIVA<>0"
            StrSql = StrSql & " AND SEZREG=" & 0
            DBCmdprogr = New OdbcCommand(StrSql, DBDataProgr)
            DBCmdprogr.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBDaprogr = New OdbcDataAdapter(DBCmdprogr)
            DTBprogr = New System.Data.DataTable
            DBDaprogr.Fill(DTBprogr)
            RigheProgr = DTBprogr.Rows.GetEnumerator
            ' Each row's VAT journal number is reset to 0 inside the caller's transaction. The
            ' first failure throws, so the caller can roll back every reset made so far.
            While RigheProgr.MoveNext
                If Not AttribuisciNumGiornaleIva(DBdata, DBdataTran, RigheProgr.Current("CHIAVE"), 0) Then
                    Throw New System.Exception("er_AttribuisciNumGiornaleIva_" & RigheProgr.Current("CHIAVE") & "_0")
                End If
            End While

            ' Deletes every register record of the period. ExecuteNonQuery returns the affected
            ' row count, so only a negative result counts as failure and deleting zero rows still
            ' passes.
            If Not ArrayInfoRegIvaDef Is Nothing AndAlso ArrayInfoRegIvaDef.Count > 0 Then
                For Each Rg In ArrayInfoRegIvaDef
                    Dim InfoRegIvaDefX As InfoRigaRegIvaDef = Rg

                    StrSql = "DELETE FROM dt_regiva_def WHERE CHIAVE=" & InfoRegIvaDefX.Chiave
                    Dim cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
                    If cmd.ExecuteNonQuery() < 0 Then
                        Throw New System.Exception("er_SbloccaPeriodoRegIva_" & InfoRegIvaDefX.Chiave)
                    End If
                Next
            End If

            Dim DataSblocco As Integer = 0
            Dim Protocollo As Integer = 0
            Dim PrgInterno As Integer = 0
            Dim DataStampaLocale As String = ""
            Dim IsPrimoRec As Boolean = True
            ' Runs after the deletion and inside the transaction, so it sees only the remaining
            ' records. It groups them per register and end date, newest year and period first. MAX
            ' picks the highest printed page and row in each group.
            StrSql = "SELECT CODREGIVA,DATAA,MAX(LASTPAGEPRINT)as LASTPAGEPRINT,MAX(LASTROWPRINT)as LASTROWPRINT FROM dt_regiva_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            StrSql = StrSql & " GROUP BY CODREGIVA,DATAA,ANNO,PERIODO"
            StrSql = StrSql & " ORDER BY ANNO DESC,PERIODO DESC "
            DBCmdprogr = New OdbcCommand(StrSql, DBdata, DBdataTran)
            DBCmdprogr.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBDaprogr = New OdbcDataAdapter(DBCmdprogr)
            DTBprogr = New System.Data.DataTable
            DBDaprogr.Fill(DTBprogr)
            RigheProgr = DTBprogr.Rows.GetEnumerator
            ' The first row fixes the end date of the newest remaining period, and the loop stops
            ' at the first row with a different DATAA. Example: rows (A, 20240331), (B, 20240331),
            ' (A, 20231231) update A and B with 20240331, then exit. If no records remain, no
            ' register is touched.
            While RigheProgr.MoveNext
                If IsPrimoRec Then
                    DataStampaLocale = RigheProgr.Current("DATAA")
                    IsPrimoRec = False
                Else
                    If DataStampaLocale <> RigheProgr.Current("DATAA") Then
                        Exit While
                    End If
                End If
                DataSblocco = RigheProgr.Current("DATAA")
                Protocollo = RigheProgr.Current("LASTPAGEPRINT")
                PrgInterno = RigheProgr.Current("LASTROWPRINT")

                ' The last printed page is passed in the Protocollo position and the last printed
                ' row in the PrgInterno position. A register whose update fails aborts the whole
                ' unlock.
                If Not FunzioniAnagrafiche.ModificaInfoRegIva(DBdata, DBdataTran, (RigheProgr.Current("CODREGIVA") & "").Trim, DataSblocco, Protocollo, PrgInterno, 0, 0) Then
                    Throw New System.Exception("er_ModificaInfoRegIva_" & (RigheProgr.Current("CODREGIVA") & "").Trim)
                End If
            End While
            ' The settlement record for the same year and period is removed only when one exists,
            ' shown by a key greater than 0.
            InfoLiquidazIva = RecuperaInfoLiquidazioneIvaDaAnnoPeriodo(DBdata, DBdataTran, AnnoCont, Periodo)
            If InfoLiquidazIva.Chiave > 0 Then
                If Not EliminaInfoLiquidazioneIva(DBdata, DBdataTran, InfoLiquidazIva.Chiave) Then
                    Throw New System.Exception("er_EliminaInfoLiquidazioneIva_" & InfoLiquidazIva.Chiave)
                End If
            End If

            DBDataProgr.Close()
            Return True
        Catch ex As Exception
            ' Any failure is logged and reported as False. Rolling back the caller's transaction
            ' is left to the caller, and Finally closes the side connection.
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBDataProgr.State <> ConnectionState.Closed Then
                DBDataProgr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of RigheDati, which MoveNext must already have positioned, into a new
    ''' InfoGiornaleDef. If reading or assigning any of the four columns throws, it returns Nothing
    ''' instead.
    ''' </summary>
    Public Function RiempiStrutturaInfoGiornaleDef(ByVal RigheDati As IEnumerator) As InfoGiornaleDef
        Try
            RiempiStrutturaInfoGiornaleDef = New InfoGiornaleDef
            RiempiStrutturaInfoGiornaleDef.Chiave = RigheDati.Current("CHIAVE")
            RiempiStrutturaInfoGiornaleDef.AnnoCont = RigheDati.Current("ANNO")
            RiempiStrutturaInfoGiornaleDef.LastRowPrint = RigheDati.Current("LASTROWPRINT")
            RiempiStrutturaInfoGiornaleDef.BolliApplicati = RigheDati.Current("BOLLI")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaInfoGiornaleDef = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection without a transaction and delegates. It returns Nothing on any
    ''' failure, including a failed open.
    ''' </summary>
    Public Function RecuperaGiornaleDef(ByVal Chiave As Integer) As InfoGiornaleDef
        Dim DBDataProgr As New OdbcConnection
        Dim DBTranProgr As OdbcTransaction = Nothing
        Try
            Dim InfoGiornaleDef As InfoGiornaleDef
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()
            InfoGiornaleDef = RecuperaGiornaleDef(DBDataProgr, DBTranProgr, Chiave)
            DBDataProgr.Close()
            Return InfoGiornaleDef
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDataProgr.State <> ConnectionState.Closed Then
                DBDataProgr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction. The three-argument overload
    ''' then builds its command without one.
    ''' </summary>
    Public Function RecuperaGiornaleDef(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As InfoGiornaleDef
        Dim DBTranProgr As OdbcTransaction = Nothing
        Try
            Return RecuperaGiornaleDef(DBdata, DBTranProgr, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the journal record with the given key. If no row matches, it returns an empty new
    ''' InfoGiornaleDef rather than Nothing. If several rows match, the last one read wins.
    ''' </summary>
    Public Function RecuperaGiornaleDef(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As InfoGiornaleDef
        Try
            RecuperaGiornaleDef = New InfoGiornaleDef
            Dim DBCmd As OdbcCommand
            Dim DBDa As OdbcDataAdapter
            Dim DTB As System.Data.DataTable
            Dim RigheDati As IEnumerator
            Dim StrSql As String
            StrSql = "SELECT * FROM dt_giornale_def WHERE  CHIAVE=" & Chiave
            DBCmd = New OdbcCommand(StrSql, DBdata)
            ' When the caller has a pending transaction, the ADO.NET command must be enlisted in
            ' it, or execution on that connection fails.
            If Not DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DBDa = New OdbcDataAdapter(DBCmd)
            DTB = New System.Data.DataTable
            DBDa.Fill(DTB)
            RigheDati = DTB.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' RiempiStrutturaInfoGiornaleDef returns Nothing when mapping fails, so the result
                ' can be Nothing even though no exception reaches this method.
                RecuperaGiornaleDef = RiempiStrutturaInfoGiornaleDef(RigheDati)
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts within its own transaction and commits only when a positive key comes back. A key of
    ''' 0 or -1 is rolled back and reported as -1.
    ''' </summary>
    Public Function InserisciInfoGiornaleDef(ByVal AnnoCont As Integer, ByVal LastRowPrint As Integer) As Integer
        Dim DBDataProgr As New OdbcConnection
        Dim DBTranProgr As OdbcTransaction = Nothing
        Try
            Dim KGiornale As Integer
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()
            DBTranProgr = DBDataProgr.BeginTransaction()
            KGiornale = InserisciInfoGiornaleDef(DBDataProgr, DBTranProgr, AnnoCont, LastRowPrint)
            If KGiornale > 0 Then
                DBTranProgr.Commit()
                DBDataProgr.Close()
                Return KGiornale
            Else
                Throw New System.Exception("er_InserisciInfoGiornaleDef")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBTranProgr Is Nothing Then
                DBTranProgr.Rollback()
            End If
            Return -1
        Finally
            If DBDataProgr.State <> ConnectionState.Closed Then
                DBDataProgr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts a journal record for AnnoCont with LASTROWPRINT set and BOLLI starting at 0, then
    ''' returns its key. It returns -1 on failure, including when Login.validLicense is false.
    ''' </summary>
    Public Function InserisciInfoGiornaleDef(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal AnnoCont As Integer, ByVal LastRowPrint As Integer) As Integer
        Try
            If Not Login.validLicense Then
                Throw New System.Exception("er_validLicense")
            End If
            Dim StrSql As String = ""
            Dim DBCmdProgr As OdbcCommand = Nothing
            ' The ODBC driver binds ? markers by position, not by the parameter names below. Any
            ' new parameter must be added in the same order as its marker: session, user, program,
            ' company.
            StrSql = "INSERT INTO dt_giornale_def (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ANNO,LASTROWPRINT,BOLLI)"
            StrSql = StrSql & " VALUES(0,?,'',"
            StrSql = StrSql & "CURRENT_TIMESTAMP,?,?,"
            StrSql = StrSql & "?,'',"
            ' The key is computed inside the INSERT as the highest existing key plus one. For
            ' example, a maximum of 7 gives 8, and an empty table gives COALESCE(NULL,1) = 1.
            StrSql = StrSql & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_giornale_def AS NEWK),"
            StrSql = StrSql & AnnoCont & ","
            StrSql = StrSql & LastRowPrint & ",0)"
            DBCmdProgr = New OdbcCommand(StrSql, DBdata, DBdataTran)
            DBCmdProgr.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCmdProgr.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCmdProgr.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCmdProgr.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, Utility.MatchType.AlphanumericCustomPermitted) & "")
            ' Exactly one inserted row counts as success. Any other count is treated as failure.
            If DBCmdProgr.ExecuteNonQuery <> 1 Then
                Throw New System.Exception("er_InserisciInfoRigaRegIvaDefDaAnnoRegistro")
            End If
            Dim Kgiornale As Integer = 0
            ' Reads the key back as the highest CHIAVE carrying this session ID in USERINUSE. An
            ' empty result leaves the key at 0, which the wrapper treats as failure.
            StrSql = "SELECT MAX(CHIAVE) FROM dt_giornale_def WHERE USERINUSE=?"
            DBCmdProgr = New OdbcCommand(StrSql, DBdata, DBdataTran)
            DBCmdProgr.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim KgiornaleX As String = DBCmdProgr.ExecuteScalar & ""
            If KgiornaleX <> "" Then
                Kgiornale = Integer.Parse(KgiornaleX)
            End If
            Return Kgiornale
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Commits only when the inner update reports success, and otherwise rolls back.
    ''' </summary>
    Public Function AttribuisciNumGiornale(ByVal Chiave As Integer, ByVal NumRigaGiornale As String) As Boolean
        Dim DBDataProgr As New OdbcConnection
        Dim DBTranProgr As OdbcTransaction = Nothing
        Try
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()
            DBTranProgr = DBDataProgr.BeginTransaction()
            Dim Ris As Boolean = AttribuisciNumGiornale(DBDataProgr, DBTranProgr, Chiave, NumRigaGiornale)
            If Ris Then
                DBTranProgr.Commit()
                DBDataProgr.Close()
                Return True
            Else
                Throw New System.Exception("er_AttribuisciNumGiornale_" & Chiave)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBTranProgr Is Nothing Then
                DBTranProgr.Rollback()
            End If
            Return False
        Finally
            If DBDataProgr.State <> ConnectionState.Closed Then
                DBDataProgr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Stamps one ledger row, found by key, with the journal row number, the current user and
    ''' program, and the database time. Unlock paths pass 0 to clear it. A key that matches no row
    ''' still returns True, because only negative counts fail.
    ''' </summary>
    Public Function AttribuisciNumGiornale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal NumRigaGiornale As String) As Boolean
        Try
            Dim StrSql As String = "UPDATE dt_coge_lg"
            StrSql = StrSql & " SET PWUTENTE=?,"
            StrSql = StrSql & " PWDATA=" & "CURRENT_TIMESTAMP" & ","
            StrSql = StrSql & " PWPROGRAMMA=?,"
            StrSql = StrSql & " NUMRIGAGIORNALE=?"
            StrSql = StrSql & " WHERE CHIAVE=" & Chiave
            Dim Cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@NUMRIGAGIORNALE", NumRigaGiornale & "")
            ' ExecuteNonQuery gives the number of rows changed, so the check catches only a
            ' negative count, not a missing row.
            If Cmd.ExecuteNonQuery() < 0 Then
                Throw New System.Exception("er_AttribuisciNumGiornale_key_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens its own transaction around the inner overload and rolls back if it
    ''' reports failure.
    ''' </summary>
    Public Function AttribuisciNumBolli(ByVal Chiave As Integer, ByVal NumBolliApplicati As Integer) As Boolean
        Dim DBDataProgr As New OdbcConnection
        Dim DBTranProgr As OdbcTransaction = Nothing
        Try
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()
            DBTranProgr = DBDataProgr.BeginTransaction()
            Dim Ris As Boolean = AttribuisciNumBolli(DBDataProgr, DBTranProgr, Chiave, NumBolliApplicati)
            If Ris Then
                DBTranProgr.Commit()
                DBDataProgr.Close()
                Return True
            Else
                Throw New System.Exception("er_AttribuisciNumBolli_" & Chiave)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBTranProgr Is Nothing Then
                DBTranProgr.Rollback()
            End If
            Return False
        Finally
            If DBDataProgr.State <> ConnectionState.Closed Then
                DBDataProgr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Records how many stamps (BOLLI) were applied to a journal record. The count goes into the
    ''' SQL text as a literal, while user and program are bound parameters in marker order.
    ''' </summary>
    Public Function AttribuisciNumBolli(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal NumBolliApplicati As Integer) As Boolean
        Try
            Dim StrSql As String = "UPDATE dt_giornale_def"
            StrSql = StrSql & " SET PWUTENTE=?,"
            StrSql = StrSql & " PWDATA=" & "CURRENT_TIMESTAMP" & ","
            StrSql = StrSql & " PWPROGRAMMA=?,"
            StrSql = StrSql & " BOLLI=" & NumBolliApplicati
            StrSql = StrSql & " WHERE CHIAVE=" & Chiave
            Dim Cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' As with the other updates, a key that matches no record still counts as success.
            If Cmd.ExecuteNonQuery() < 0 Then
                Throw New System.Exception("er_AttribuisciNumBolli_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the whole journal unlock in one transaction, so the number resets and the record
    ''' deletion are committed together or rolled back together.
    ''' </summary>
    Public Function SbloccaGiornaleDef(ByVal KGiornale As Integer) As Boolean
        Dim DBDataProgr As New OdbcConnection
        Dim DBTranProgr As OdbcTransaction = Nothing
        Try
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()
            DBTranProgr = DBDataProgr.BeginTransaction()

            If Not SbloccaGiornaleDef(DBDataProgr, DBTranProgr, KGiornale) Then
                Throw New System.Exception("er_SbloccaGiornaleDef_" & KGiornale)
            End If

            DBTranProgr.Commit()
            DBDataProgr.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBTranProgr Is Nothing Then
                DBTranProgr.Rollback()
            End If
            Return False
        Finally
            If DBDataProgr.State <> ConnectionState.Closed Then
                DBDataProgr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reverses a journal run: it looks up the record, clears NUMRIGAGIORNALE on every active
    ''' SEZREG 0 ledger row of that calendar year, then deletes the record. A record whose key is 0
    ''' or less aborts before anything changes.
    ''' </summary>
    Public Function SbloccaGiornaleDef(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KGiornale As Integer) As Boolean
        Try
            Dim InfoGiornaleDef As InfoGiornaleDef = RecuperaGiornaleDef(DBdata, DBdataTran, KGiornale)
            If InfoGiornaleDef.Chiave <= 0 Then
                Throw New System.Exception("er_RecuperaGiornaleDef_" & KGiornale)
            End If

            Dim DBCmdProgr As OdbcCommand = Nothing
            Dim DBDaProgr As OdbcDataAdapter
            Dim DTB As System.Data.DataTable
            Dim RigheDati As IEnumerator
            Dim StrSql As String
            StrSql = "SELECT CHIAVE from dt_coge_lg where (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The year range is built by text concatenation. For example, AnnoCont 2023 gives
            ' DATAREGISTRAZIONE between 20230101 and 20231231.
            StrSql = StrSql & " AND DATAREGISTRAZIONE>=" & InfoGiornaleDef.AnnoCont & "0101"
            StrSql = StrSql & " AND DATAREGISTRAZIONE<=" & InfoGiornaleDef.AnnoCont & "1231"
            StrSql = StrSql & " AND NUMRIGAGIORNALE<>0"
            StrSql = StrSql & " AND SEZREG=" & 0
            DBCmdProgr = New OdbcCommand(StrSql, DBdata, DBdataTran)
            DBCmdProgr.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBDaProgr = New OdbcDataAdapter(DBCmdProgr)
            DTB = New System.Data.DataTable
            DBDaProgr.Fill(DTB)
            RigheDati = DTB.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' The Integer 0 is passed to a String parameter, so the stored number becomes "0".
                ' The first failing row aborts the unlock.
                If Not AttribuisciNumGiornale(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), 0) Then
                    Throw New System.Exception("er_AttribuisciNumGiornale_" & RigheDati.Current("CHIAVE") & "_0")
                End If
            End While
            ' The record is deleted only after every ledger row has been reset. Zero deleted rows
            ' still counts as success.
            StrSql = "DELETE FROM dt_giornale_def WHERE CHIAVE=" & InfoGiornaleDef.Chiave
            Dim cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            If cmd.ExecuteNonQuery() < 0 Then
                Throw New System.Exception("er_SbloccaGiornaleDef_" & InfoGiornaleDef.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

End Class
