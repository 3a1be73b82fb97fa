' Manages summary headers in dt_calc_conai (locking, unlocking, setting INVIATO and checking date
' overlaps), writes and reads rows of dt_coge_sbloc, reads rows of dt_ester_proposte and counts
' dt_coge_lg rows linked to an invoice. Most operations come as overload sets: the key-only
' variant opens its own connection from Login.DBAziendaString, plus a transaction for writes, and
' delegates to a variant that takes an open connection and an optional transaction, so callers can
' join a larger unit of work. Errors are logged through Utility.LogRecord and become a failure
' value (False, Nothing, -1 or stResult.Err) instead of propagating. Rows read into DataTables are
' mapped to UsrSblocControls and PropostaEsterometro by RiempiStruttura helpers that read the
' enumerator's current row. Company scoping keeps rows whose DITTA equals Login.Azienda or is null
' or empty.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Releases locks on dt_calc_conai through Utility.UnLockDBRecord, passing SbloccaInteroLogin
    ''' and SessionID through unchanged; it neither commits nor rolls back, so the caller's
    ''' transaction decides whether the unlock is kept.
    ''' </summary>
    Public Function SbloccaRecordTestataRiepilogoCONAI(ByRef DBdata As OdbcConnection, _
                                                       ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal SbloccaInteroLogin As Boolean, _
                                                       Optional ByVal SessionID As String = Nothing _
                                                       ) As Boolean

        Try
            If Utility.UnLockDBRecord(DBdata, DBdataTran, "dt_calc_conai", _
                                      SbloccaInteroLogin, SessionID, True) = False Then
                ' A False from the unlock is raised so it is logged with the session id in the
                ' message and reported as False; a Nothing SessionID concatenates as an empty
                ' string.
                Throw New Exception("er_Unlock_dt_calc_conai_" & SessionID)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone lock: opens its own connection and transaction, delegates to the three-argument
    ''' overload and commits only when that returns True.
    ''' </summary>
    Public Function BloccaRecordTestataRiepilogoCONAI(ChiaveRiepilogo As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' A False from the inner overload is turned into an exception so the catch block rolls
            ' the transaction back.
            If BloccaRecordTestataRiepilogoCONAI(DBData, DBDataTran, ChiaveRiepilogo) = False Then Throw New Exception("er_BloccaRecordFattureVendita")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every exit path; the State check skips a second Close after the one done in
            ' the Try block on success.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Locks the dt_calc_conai row with the given CHIAVE inside the caller's transaction:
    ''' IsDBRecordLock is asked first, and DBRecordLock is called only when no lock is reported, so
    ''' True comes back both when a lock is taken here and when one already existed.
    ''' </summary>
    Public Function BloccaRecordTestataRiepilogoCONAI(ByRef DBdata As OdbcConnection, _
                                                      ByRef DBdataTran As OdbcTransaction, _
                                                      ChiaveRiepilogo As Integer) As Boolean
        Try
            Dim WherePKLock As New StringCollection
            ' For ChiaveRiepilogo 15 the single condition is "CHIAVE=15"; the value is an Integer,
            ' so only digits and a sign can enter the text.
            WherePKLock.Add("CHIAVE=" & ChiaveRiepilogo)
            Dim K As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, WherePKLock, "dt_calc_conai", True)
            If K.isLock = False Then
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_calc_conai", WherePKLock, True, "SessionID", "GestioneFattureVendita", True) = False Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone flag update with the same open, delegate, commit or rollback pattern; here the
    ''' error is logged before the rollback.
    ''' </summary>
    Public Function SettaFlagInviato(Chiave As Integer, _
                                     NewFlag As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If SettaFlagInviato(DBData, DBDataTran, Chiave, NewFlag) = False Then _
                Throw New Exception("er_SettaFlagInviato_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes NewFlag into INVIATO of the dt_calc_conai row with CHIAVE equal to Chiave through
    ''' Utility.SetFlag, inside the caller's transaction.
    ''' </summary>
    Public Function SettaFlagInviato(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     Chiave As Integer, _
                                     NewFlag As Boolean) As Boolean


        Try
            Dim WherePKey As New StringCollection
            WherePKey.Add("CHIAVE=" & Chiave)
            ' Exactly one affected row is required: a missing key (0 rows) and a key matching
            ' several rows both end as False; the caller's transaction is left for the caller to
            ' roll back.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_calc_conai", NewFlag,
                    "INVIATO", WherePKey) <> 1 Then
                Throw New Exception("er_update_dt_calc_conai_INVIATO_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone overlap check: it needs no transaction, so DBDataTran stays Nothing and the
    ''' commands run directly on the connection. True means no conflict; False means a conflict, an
    ''' invalid range or an error.
    ''' </summary>
    Public Function ControllaSovrapposizioneDateCONAI(DataInizio As Integer, _
                                                      DataFine As Integer, _
                                                      KDaEscludere As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim retVal As Boolean
            Dim DBDataTran As OdbcTransaction = Nothing
            retVal = ControllaSovrapposizioneDateCONAI(DBData, DBDataTran, DataInizio, DataFine, KDaEscludere)
            DBData.Close()
            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the five-argument overload builds its commands on the
    ''' bare connection.
    ''' </summary>
    Public Function ControllaSovrapposizioneDateCONAI(ByRef DBData As OdbcConnection, _
                                                      DataInizio As Integer, _
                                                      DataFine As Integer, _
                                                      KDaEscludere As Integer) As Boolean
        Try
            Return ControllaSovrapposizioneDateCONAI(DBData, Nothing, DataInizio, DataFine, KDaEscludere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when DataInizio is not after DataFine and no other summary of the current
    ''' company has DATADA or DATAA inside the closed range. Example: for range 100..200, a row with
    ''' DATADA=150 makes the first count 1 and the result False, and a row with DATAA=200 fails the
    ''' second query because both bounds are inclusive.
    ''' </summary>
    Public Function ControllaSovrapposizioneDateCONAI(ByRef DBData As OdbcConnection, _
                                                      ByRef DBDataTran As OdbcTransaction, _
                                                      DataInizio As Integer, _
                                                      DataFine As Integer, _
                                                      KDaEscludere As Integer) As Boolean
        Try
            ' An inverted range is rejected before any query runs.
            If DataInizio > DataFine Then Return False
            Dim StringaSQL As String
            StringaSQL = "SELECT COUNT(*) FROM dt_calc_conai WHERE " & _
                            "(DITTA IS NULL OR DITTA='' OR DITTA=?) "
            StringaSQL &= " AND DATADA>=" & DataInizio
            StringaSQL &= " AND DATADA<=" & DataFine
            ' A positive KDaEscludere leaves the summary being edited out of its own check; 0 or a
            ' negative value compares against all rows, as needed for a new summary.
            If KDaEscludere > 0 Then
                StringaSQL &= " AND CHIAVE<>" & KDaEscludere
            End If
            Dim MyCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                MyCmd = New OdbcCommand(StringaSQL, DBData)
            Else
                MyCmd = New OdbcCommand(StringaSQL, DBData, DBDataTran)
            End If
            ' ODBC binds by position to the ? marker, so the name "@DITTA" only labels the
            ' parameter; & "" turns a Nothing company into an empty string.
            MyCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' The first query covers start dates; any match ends the check before the end-date
            ' query runs.
            If MyCmd.ExecuteScalar > 0 Then Return False

            ' The second query repeats the same filters on the end dates in DATAA.
            StringaSQL = "SELECT COUNT(*) FROM dt_calc_conai WHERE " & _
                            "(DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StringaSQL &= " AND DATAA>=" & DataInizio
            StringaSQL &= " AND DATAA<=" & DataFine
            If KDaEscludere > 0 Then
                StringaSQL &= " AND CHIAVE<>" & KDaEscludere
            End If
            ' A fresh command is built, so the company parameter has to be added again below.
            If DBDataTran Is Nothing Then
                MyCmd = New OdbcCommand(StringaSQL, DBData)
            Else
                MyCmd = New OdbcCommand(StringaSQL, DBData, DBDataTran)
            End If
            MyCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If MyCmd.ExecuteScalar > 0 Then Return False
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the enumerator's current DataRow, which the caller must already have positioned with
    ''' MoveNext, to a UsrSblocControls using the CHIAVE, USERSBLOCCO and DATASBLOCCO columns; any
    ''' failure in reading or converting is logged and yields Nothing.
    ''' </summary>
    Public Function RiempiStrutturaUsrSblocControls(ByVal RigheDati As IEnumerator) As UsrSblocControls
        Try
            Dim Riga As New UsrSblocControls With {
                                .Chiave = RigheDati.Current("CHIAVE"),
                                .UserSblocco = RigheDati.Current("USERSBLOCCO"),
                                .DataSblocco = RigheDati.Current("DATASBLOCCO")
                            }
            Return Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone read on its own connection with no transaction; errors give Nothing.
    ''' </summary>
    Public Function RecuperaInfoUsrSblocControls(Chiave As Integer) As UsrSblocControls
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RetVal As UsrSblocControls
            Dim DBDataTran As OdbcTransaction = Nothing
            RetVal = RecuperaInfoUsrSblocControls(DBData, DBDataTran, Chiave)
            DBData.Close()
            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction to the three-argument overload.
    ''' </summary>
    Public Function RecuperaInfoUsrSblocControls(ByRef DBData As OdbcConnection, _
                                                 Chiave As Integer) As UsrSblocControls
        Try
            Return RecuperaInfoUsrSblocControls(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads dt_coge_sbloc rows by CHIAVE, with no company or STATO filter. Every returned row is
    ''' mapped and the last one is kept, so when no row matches, the freshly constructed
    ''' UsrSblocControls comes back instead of Nothing.
    ''' </summary>
    Public Function RecuperaInfoUsrSblocControls(ByRef DBData As OdbcConnection, _
                                                 ByRef DBDataTran As OdbcTransaction, _
                                                 Chiave As Integer) As UsrSblocControls
        Try
            Dim RetVal As New UsrSblocControls
            Dim StringaSQL As String
            StringaSQL = "SELECT * FROM dt_coge_sbloc WHERE " & _
                        " CHIAVE=" & Chiave
            Dim MyCmd As OdbcCommand
            ' The command is first built on the bare connection and replaced by one bound to the
            ' transaction when one is given.
            MyCmd = New OdbcCommand(StringaSQL, DBData)
            If Not DBDataTran Is Nothing Then
                MyCmd = New OdbcCommand(StringaSQL, DBData, DBDataTran)
            End If
            Dim dbAdapter As OdbcDataAdapter = New OdbcDataAdapter(MyCmd)
            Dim dbTable As New DataTable
            dbAdapter.Fill(dbTable)
            Dim RigheDati As IEnumerator = dbTable.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                RetVal = RiempiStrutturaUsrSblocControls(RigheDati)
            End While

            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert returning the new CHIAVE: a result of 0 or less is treated as failure and
    ''' rolled back, and every failure returns -1. Errors here are logged under "PWNET" rather than
    ''' Login.Utente.
    ''' </summary>
    Public Function InserisciInfoUsrSbloccoControlli(UserSblocco As String, _
                                                  DataSblocco As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim RetVal As Integer

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction
            RetVal = InserisciInfoUsrSbloccoControlli(DBdata, DBDataTran, UserSblocco, DataSblocco)

            If RetVal <= 0 Then Throw New Exception("er_InserisciInfoUsrSbloccoControlli")
            DBDataTran.Commit()
            DBdata.Close()
            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Requires Login.validLicense. It inserts one dt_coge_sbloc row stamped with the session,
    ''' user, program, company and CURRENT_TIMESTAMP, then reads the new key back. It returns -1 on
    ''' error and 0 when no key is found.
    ''' </summary>
    Public Function InserisciInfoUsrSbloccoControlli(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                  UserSblocco As String, _
                                                  DataSblocco As Integer) As Integer
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim StringaSQL As String = ""
            Dim MyCmd As OdbcCommand = Nothing
            StringaSQL = "INSERT INTO  dt_coge_sbloc (" &
            "INUSE,USERINUSE,PRGINUSE," &
            "PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,USERSBLOCCO,DATASBLOCCO)"
            ' The three ? markers are filled by position, so the parameters below must be added in
            ' the order USERINUSE, PWUTENTE, PWPROGRAMMA.
            StringaSQL &= " VALUES(0,?,'',"
            StringaSQL &= "CURRENT_TIMESTAMP,?,?,"
            ' Company and user text are embedded as quoted literals after passing through
            ' Utility.ValidateString; STATO is written as an empty string, the value other queries
            ' here treat as an active row.
            StringaSQL &= "'" & Utility.ValidateString(Login.Azienda, CType(4, TelnoVan.TelnoVan.MatchType)) & "','',"
            ' The key is computed inside the INSERT: existing keys 1..7 give 8, and an empty table
            ' gives a null MAX that COALESCE turns into 1.
            StringaSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_coge_sbloc AS NEWK),"
            StringaSQL &= "'" & Utility.ValidateString(UserSblocco, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' DataSblocco is an Integer, appended as a bare numeric literal.
            StringaSQL &= DataSblocco
            StringaSQL &= ")"
            MyCmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            MyCmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            MyCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            MyCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Anything other than one inserted row aborts with an exception and -1.
            If MyCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciInfoUsrSbloccoControlli")
            End If
            Dim RetVal As Integer = 0
            ' Reads back the highest key written under this session id; the row just inserted is
            ' visible because the same transaction is used.
            StringaSQL = "SELECT MAX(CHIAVE) FROM dt_coge_sbloc WHERE USERINUSE=?"
            MyCmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            MyCmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ' & "" turns a Nothing or DBNull scalar into "", so an empty result leaves RetVal at
            ' 0.
            Dim MaxK As String = MyCmd.ExecuteScalar & ""
            If MaxK <> "" Then RetVal = Integer.Parse(MaxK)
            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Maps the enumerator's current dt_ester_proposte row to a PropostaEsterometro from fourteen
    ''' columns; the caller must already have advanced the enumerator, and any read or conversion
    ''' error is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaPropostaEsterometro(ByVal RigheDati As IEnumerator) As PropostaEsterometro
        Try
            Dim Riga As New PropostaEsterometro With {
                    .Chiave = RigheDati.Current("CHIAVE"),
                    .ChiaveFatt = RigheDati.Current("CHIAVEFATT"),
                    .NumeroFatt = RigheDati.Current("NUMEROFATT"),
                    .DataFatt = RigheDati.Current("DATAFATT"),
                    .IdSdi = RigheDati.Current("IDSDI"),
                    .Fornitore = RigheDati.Current("FORNITORE"),
                    .CodIva = RigheDati.Current("CODIVA"),
                    .RegistroIva = RigheDati.Current("REGISTROIVA"),
                    .Imponibile = RigheDati.Current("IMPONIBILE"),
                    .Imposta = RigheDati.Current("IMPOSTA"),
                    .NumFattProposta = RigheDati.Current("NUMFATTPROPOSTA"),
                    .KReg = RigheDati.Current("KREG"),
                    .DataRegistrazione = RigheDati.Current("DATAREGISTRAZIONE"),
                    .KFattProposta = RigheDati.Current("KFATTPROPOSTA")
                }
            Return Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone read: a Chiave of zero or less on the result is treated as not found and turned
    ''' into an exception, so the caller gets Nothing.
    ''' </summary>
    Public Function RecuperaPropostaEsterometro(Chiave As Integer) As PropostaEsterometro
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RetVal As PropostaEsterometro
            Dim DBDataTran As OdbcTransaction = Nothing
            RetVal = RecuperaPropostaEsterometro(DBData, DBDataTran, Chiave)
            If RetVal.Chiave <= 0 Then Throw New Exception("er_RecuperaPropostaEsterometro_" & Chiave)
            DBData.Close()
            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction to the three-argument overload.
    ''' </summary>
    Public Function RecuperaPropostaEsterometro(ByRef DBData As OdbcConnection, Chiave As Integer) As PropostaEsterometro
        Try
            Return RecuperaPropostaEsterometro(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the proposal with this CHIAVE for the current company, accepting only rows whose
    ''' STATO is null or empty. The last row read wins, and with no match the default-constructed
    ''' object is returned, which the standalone overload then rejects.
    ''' </summary>
    Public Function RecuperaPropostaEsterometro(ByRef DBData As OdbcConnection, _
                                                ByRef DBDataTran As OdbcTransaction, _
                                                Chiave As Integer) As PropostaEsterometro
        Try

            Dim StringaSQL As String = "SELECT * FROM dt_ester_proposte WHERE " & _
                                            "(DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                            " AND (STATO IS NULL OR STATO = '')" & _
                                            " AND CHIAVE = " & Chiave
            Dim MyCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                MyCmd = New OdbcCommand(StringaSQL, DBData)
            Else
                MyCmd = New OdbcCommand(StringaSQL, DBData, DBDataTran)
            End If
            MyCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim dbAdapter As OdbcDataAdapter = New OdbcDataAdapter(MyCmd)
            Dim dbTable As New DataTable
            dbAdapter.Fill(dbTable)
            Dim RigheDati As IEnumerator = dbTable.Rows.GetEnumerator()
            Dim RetVal As New PropostaEsterometro
            While RigheDati.MoveNext()
                RetVal = RiempiStrutturaPropostaEsterometro(RigheDati)
            End While

            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone check: an Err result from the inner overload is raised so it is logged with the
    ''' invoice key and then returned as Err.
    ''' </summary>
    Public Function ControllaPresenzaRegistrazioniIntegrazioniLegateAFatturaVendita(ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim retVal As TelnoVan.TelnoVan.stResult
            Dim DBDataTran As OdbcTransaction = Nothing
            retVal = ControllaPresenzaRegistrazioniIntegrazioniLegateAFatturaVendita(DBData, DBDataTran, ChiaveFattura)
            If retVal = TelnoVan.TelnoVan.stResult.Err Then Throw New Exception("er_ControllaPresenzaRegistrazioniIntegrazioniLegateAFatturaVendita_" & ChiaveFattura)
            DBData.Close()
            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Err
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction to the three-argument overload.
    ''' </summary>
    Public Function ControllaPresenzaRegistrazioniIntegrazioniLegateAFatturaVendita(ByRef DBData As OdbcConnection, _
                                                                                    ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaPresenzaRegistrazioniIntegrazioniLegateAFatturaVendita(DBData, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Err
        End Try
    End Function

    ''' <summary>
    ''' Counts active dt_coge_lg rows of the current company whose KFATTINTEGR equals the invoice
    ''' key and reports the result in three states: ArchivioNonVuoto when at least one exists,
    ''' ArchivioVuoto when none exist, and Err on any exception.
    ''' </summary>
    Public Function ControllaPresenzaRegistrazioniIntegrazioniLegateAFatturaVendita(ByRef DBdata As OdbcConnection, _
                                                                                    ByRef DBdataTran As OdbcTransaction, _
                                                                                    ChiaveFattura As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Dim StringaSQL As String = "SELECT COUNT(*) FROM dt_coge_lg WHERE " & _
                                        "(DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                        " AND (STATO IS NULL OR STATO = '')" & _
                                        " AND KFATTINTEGR = " & ChiaveFattura
            Dim MyCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCmd = New OdbcCommand(StringaSQL, DBdata)
            Else
                MyCmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            ' The company is the only positional parameter; the invoice key is an Integer
            ' concatenated into the text.
            MyCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If MyCmd.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.ArchivioNonVuoto
            Return TelnoVan.TelnoVan.stResult.ArchivioVuoto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Err
        End Try
    End Function

    ''' <summary>
    ''' Standalone variant for a registration header key: it delegates with its own connection and
    ''' no transaction, and an Err result is raised so it is logged with KRegTestata before Err is
    ''' returned.
    ''' </summary>
    Public Function ControllaPresenzaRegistrazioniIntegrazioniLegateARegistrazione(KRegTestata As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim retVal As TelnoVan.TelnoVan.stResult
            Dim DBDataTran As OdbcTransaction = Nothing
            retVal = ControllaPresenzaRegistrazioniIntegrazioniLegateARegistrazione(DBData, _
                                                                                    DBDataTran, KRegTestata)
            If retVal = TelnoVan.TelnoVan.stResult.Err Then Throw New Exception("er_ControllaPresenzaRegistrazioniIntegrazioniLegateARegistrazione_" & KRegTestata)
            DBData.Close()
            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Err
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
