' Reads Modula corridors, writes rows to dt_modula_retmov, releases counters through
' FunzioniPegasoWeb, and reads, locks, unlocks and inserts margin configurations in
' pw_marginiconf. Most operations come in pairs: a public wrapper opens a connection from
' Login.DBAziendaString, begins a transaction, calls the overload that takes a connection and
' transaction, then commits or rolls back and closes. The inner overload runs on the caller's
' connection, so several steps can share one transaction. Failures are logged with
' Utility.LogRecord and turned into Nothing or False instead of being rethrown. Each query built
' here filters or stamps DITTA with Login.Azienda bound to a positional ODBC parameter.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Data.OleDb

Partial Public Class FunzioniMagazzino

#Region "Configurazione Modula"

    ''' <summary>
    ''' Builds a query from whichever of the three criteria are non-blank and maps the first row
    ''' returned. It returns Nothing when all three are blank or on error. When no row matches, the
    ''' freshly constructed CorridoioModula is returned instead of Nothing, so callers cannot test
    ''' for Nothing to detect "not found".
    ''' </summary>
    Public Function RecuperaCorridoioModulaDaUbiScaffArea(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ubicazione As String, ByVal Scaffale As String, ByVal Area As String) As CorridoioModula
        Try
            ' All three blank returns Nothing without any query. For example, Ubicazione " ",
            ' Scaffale Nothing and Area "" all reduce to "" after the If/Trim.
            If (If(Ubicazione, "").Trim = "" AndAlso (If(Scaffale, "").Trim = "") AndAlso (If(Area, "").Trim = "")) Then
                Return Nothing
            End If
            ' Matches rows with no company or the current company, and only rows whose STATO is
            ' empty or NULL.
            Dim Query As String = "SELECT * FROM pw_modula_corridoi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Each criterion is appended only when non-blank, so a blank value acts as a wildcard.
            ' With Ubicazione "A1" and the other two blank, only UBICAZIONE = 'A1' is added.
            If (If(Ubicazione, "").Trim <> "") Then
                Query &= " AND UBICAZIONE = '" & Utility.ValidateString(If(Ubicazione, "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "' "
            End If
            If (If(Scaffale, "").Trim <> "") Then
                Query &= " AND SCAFFALE = '" & Utility.ValidateString(If(Scaffale, "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "' "
            End If
            If (If(Area, "").Trim <> "") Then
                Query &= " AND AREA = '" & Utility.ValidateString(If(Area, "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "' "
            End If
            ' Descending order decides which row wins when several match, for instance when only
            ' Area is given. Only the first row is used below.
            Query &= " ORDER BY UBICAZIONE DESC, SCAFFALE DESC, AREA DESC"

            Dim cmdMyCommand As OdbcCommand = Nothing
            ' The transaction is attached only when supplied. ADO.NET refuses to execute a command
            ' on a connection with a pending local transaction unless the command carries that
            ' transaction.
            If (DBDataTran Is Nothing) Then
                cmdMyCommand = New OdbcCommand(Query, DBData)
            Else
                cmdMyCommand = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            ' ODBC binds "?" by position and ignores the parameter name, so this single Add must
            ' stay the only one.
            cmdMyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim adpMyAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtbMyTable As New DataTable
            adpMyAdapter.Fill(dtbMyTable)
            Dim row As IEnumerator = dtbMyTable.Rows.GetEnumerator
            Dim Corridoio As New CorridoioModula
            ' The loop exits after the first row. RiempiStrutturaCorridoioModula receives the
            ' enumerator positioned on that row.
            While row.MoveNext
                Corridoio = RiempiStrutturaCorridoioModula(row)
                Exit While
            End While
            Return (Corridoio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained version that owns its connection and transaction. It returns True only after
    ''' the inner insert succeeds and the commit completes.
    ''' </summary>
    Public Function InserisciMovRetModula(ByVal Modula As Integer, ByVal ChiaveListaOri As Integer, ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal TipoMovRett As TipoListaMovimentazione) As Boolean
        'Chiave Corridoio, Chiave ListaOri, Codice Prodotto, ChiaveTestataLotto, Quantita, TipoMovRettifica (Esistenza Sottoscorta, Entra Pren)
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' An inner failure is turned into an exception so control reaches the rollback in the
            ' Catch block.
            If (Not InserisciMovRetModula(DBData, DBDataTran, Modula, ChiaveListaOri, CodiceProdotto, ChiaveTestataLotto, Quantita, TipoMovRett)) Then
                Throw New Exception("er_InserisciMovRetModula")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If (Not (DBDataTran Is Nothing)) Then DBDataTran.Rollback()
            Return False
        Finally
            ' On failure paths the connection is still open here. The Close in the Try block is
            ' reached only on success.
            If (DBData.State <> ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row using the caller's connection and transaction. The key is computed by a
    ''' subquery inside the same INSERT, so no separate read is needed. It returns False on any
    ''' error or when no row is affected.
    ''' </summary>
    Public Function InserisciMovRetModula(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Modula As Integer, ByVal ChiaveListaOri As Integer, ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal TipoMovRett As TipoListaMovimentazione) As Boolean
        Try

            Dim Query As String = "INSERT INTO dt_modula_retmov(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, MODULA, CHIAVELISTAORI, CODICEPRODOTTO, CHIAVETESTATALOTTO, QUANTITA, TIPOMOVRETT) VALUES"
            ' The three placeholders are PWUTENTE, PWPROGRAMMA and DITTA, in that order. The
            ' Parameters.Add calls below must follow the same order because ODBC binds by
            ' position.
            Query &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' The new key is the current maximum plus one, or 1 on an empty table because COALESCE
            ' replaces the NULL MAX. With an existing maximum of 41 the row gets 42.
            Query &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_modula_retmov AS NEWK),"
            Query &= Modula & ","
            Query &= ChiaveListaOri & ","
            Query &= "'" & Utility.ValidateString(If(CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.Exact) & "',"
            Query &= ChiaveTestataLotto & ","
            ' The quantity is rounded to six decimals away from zero, then any decimal comma is
            ' swapped for a dot so the literal parses in SQL under comma-decimal cultures. For
            ' example, 1.2345675 becomes 1.234568, and "1,234568" becomes "1.234568".
            Query &= System.Math.Round(Quantita, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            ' The enum is written as its underlying integer value.
            Query &= CInt(TipoMovRett)
            Query &= ")"
            Dim cmdMyCommand As New OdbcCommand(Query, DBData, DBDataTran)
            cmdMyCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdMyCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdMyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Zero affected rows counts as a failure just like an exception.
            If (cmdMyCommand.ExecuteNonQuery <= 0) Then
                Throw New Exception("er_InserisciMovRetModula")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "SbloccaContatore"
    ''' <summary>
    ''' Wrapper that runs the counter release in its own transaction. The default SessionID is the
    ''' literal text "SessionID", not Login.SessionID.
    ''' </summary>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If (Not SbloccaContatore(DBData, DBDataTran, SbloccaInteroLogin, SessionID)) Then
                Throw New Exception("er_SbloccaContatore")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If (DBDataTran IsNot Nothing) Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates to a FunzioniPegasoWeb built on the same Login and passes "" as the last argument.
    ''' A False result is converted to an exception and then to a logged False.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            If (Not FunzioniPegasoWeb.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "")) Then
                Throw New Exception("er_SbloccaContatore")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "CONFIGURAZIONI MARGINI"
#Region "SELECT"
    ''' <summary>
    ''' Maps the current row onto a ConfigMargini. Each Tipo column is cast from its stored value to
    ''' TipoValore. Any missing column, or any value that cannot be converted to its property's
    ''' type, is logged and yields Nothing for the whole row.
    ''' </summary>
    Private Function RiempiStrutturaConfigMargini(ByVal RigheDati As IEnumerator) As ConfigMargini
        Try
            Return New ConfigMargini With {.Chiave = RigheDati.Current("CHIAVE"),
                                           .CoServizi = RigheDati.Current("COSERVIZI"),
                                           .TipoCoServizi = CType(RigheDati.Current("TIPOCOSERVIZI"), TipoValore),
                                           .CoAdditivi = RigheDati.Current("COADDITIVI"),
                                           .TipoCoAdditivi = CType(RigheDati.Current("TIPOCOADDITIVI"), TipoValore),
                                           .CoAgg1 = RigheDati.Current("COAGG1"),
                                           .TipoCoAgg1 = CType(RigheDati.Current("TIPOCOAGG1"), TipoValore),
                                           .CoAgg2 = RigheDati.Current("COAGG2"),
                                           .TipoCoAgg2 = CType(RigheDati.Current("TIPOCOAGG2"), TipoValore),
                                           .CoAgg3 = RigheDati.Current("COAGG3"),
                                           .TipoCoAgg3 = CType(RigheDati.Current("TIPOCOAGG3"), TipoValore),
                                           .CoPercAgg1 = RigheDati.Current("COPERCAGG1"),
                                           .TipoCoPercAgg1 = CType(RigheDati.Current("TIPOCOPERCAGG1"), TipoValore),
                                           .CoPercAgg2 = RigheDati.Current("COPERCAGG2"),
                                           .TipoCoPercAgg2 = CType(RigheDati.Current("TIPOCOPERCAGG2"), TipoValore),
                                           .CoPercAgg3 = RigheDati.Current("COPERCAGG3"),
                                           .TipoCoPercAgg3 = CType(RigheDati.Current("TIPOCOPERCAGG3"), TipoValore),
                                           .GruppoMagazzino = RigheDati.Current("GRUPPOMAGAZZINO"),
                                           .Magazzino = RigheDati.Current("MAGAZZINO"),
                                           .Associazione = RigheDati.Current("ASSOCIAZIONE"),
                                           .Cliente = RigheDati.Current("CLIENTE"),
                                           .ValiditaDa = RigheDati.Current("VALIDITADA"),
                                           .ValiditaA = RigheDati.Current("VALIDITAA")
                                      }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for a single read and uses no transaction because nothing is written.
    ''' </summary>
    Public Function RecuperaConfigurazioneMargine(ByVal Chiave As Integer) As ConfigMargini
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim result As ConfigMargini = RecuperaConfigurazioneMargine(DBData, Nothing, Chiave)
            DBData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection without a transaction. A connection with a pending
    ''' transaction should go through the three-argument overload instead.
    ''' </summary>
    Public Function RecuperaConfigurazioneMargine(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As ConfigMargini
        Try
            Return RecuperaConfigurazioneMargine(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the configuration with the given key for the current company or for company-less
    ''' rows. No match returns Nothing.
    ''' </summary>
    Public Function RecuperaConfigurazioneMargine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As ConfigMargini
        Try
            Dim Query As String = "SELECT * FROM pw_marginiconf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            ' The key is appended as an integer literal. For example, Chiave 7 yields "AND CHIAVE
            ' = 7".
            Query &= " AND CHIAVE = " & Chiave

            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(Query, DBData)
            Else
                cmdMyCommand = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmdMyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim adpMyAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtbMyTable As New DataTable

            adpMyAdapter.Fill(dtbMyTable)

            Dim row As IEnumerator = dtbMyTable.Rows.GetEnumerator
            Dim result As ConfigMargini = Nothing
            ' Every matching row is mapped and the last one read is returned. If mapping fails for
            ' a row, that row's result is Nothing.
            While row.MoveNext
                result = RiempiStrutturaConfigMargini(row)
            End While

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Blocco/Sblocco"
    ''' <summary>
    ''' Takes the record lock inside its own transaction, so the lock row persists only after the
    ''' commit.
    ''' </summary>
    Public Function BloccaRecordConfigMargini(ByVal ChiaveConf As Integer) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not (BloccaRecordConfigMargini(DBData, DBDataTran, ChiaveConf)) Then
                Throw New Exception("er_BloccaRecordConfigMargini")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If (Not (DBDataTran Is Nothing)) Then DBDataTran.Rollback()
            Return False
        Finally
            If (DBData.State <> ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks whether the record is already locked and creates a lock only when it is not. If a
    ''' lock is already reported, no new lock is taken and True is returned.
    ''' </summary>
    Public Function BloccaRecordConfigMargini(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveConf As Integer) As Boolean
        Try

            'Verifica che la risorsa sia bloccata
            Dim ColumnsWhere As New Collections.Specialized.StringCollection
            ' The filter is a single condition string. For example, ChiaveConf 12 gives
            ' "CHIAVE=12", shared by the lock check and the lock call.
            ColumnsWhere.Add("CHIAVE=" & ChiaveConf)
            Dim IsLock As RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ColumnsWhere, "pw_marginiconf", True)
            'Blocco della risorse se non già bloccata
            If (IsLock.isLock = False) Then
                ' The lock is tagged with Login.SessionID and "GestioneConfigurazioniMargini".
                ' That session identifier is what SbloccaRecordConfigMargini later passes to
                ' release it.
                If (Not (Utility.DBRecordLock(DBdata, DBdataTran, "pw_marginiconf", ColumnsWhere, True, Login.SessionID, "GestioneConfigurazioniMargini", True))) Then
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
    ''' Releases pw_marginiconf locks in a separate transaction. SessionID defaults to Nothing here,
    ''' unlike the "SessionID" default of SbloccaContatore.
    ''' </summary>
    Public Function SbloccaRecordConfigMargini(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not SbloccaRecordConfigMargini(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordConfigMargini")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If (Not (DBDataTran Is Nothing)) Then DBDataTran.Rollback()
            Return False
        Finally
            If (DBData.State <> ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function

    Public Function SbloccaRecordConfigMargini(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Try
            ' The release is delegated to Utility.UnLockDBRecord for the whole table name, with
            ' the same final flag used when locking. A Nothing SessionID concatenates as empty
            ' text in the error message.
            If Not Utility.UnLockDBRecord(DBdata, DBdataTran, "pw_marginiconf", SbloccaInteroLogin, SessionID, True) Then
                Throw New Exception("er_Unlock pw_marginiconf " & SessionID)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "DB"
    ''' <summary>
    ''' Wrapper that inserts one margin configuration in its own transaction. It returns True only
    ''' after the commit.
    ''' </summary>
    Public Function InserisciConfigurazioneMargine(ByVal CoServizi As Decimal, ByVal TipoCoServizi As TipoValore,
                                                   ByVal CoAdditivi As Decimal, ByVal TipoCoAdditivi As TipoValore,
                                                   ByVal CoAgg1 As Decimal, ByVal TipoCoAgg1 As TipoValore,
                                                   ByVal CoAgg2 As Decimal, ByVal TipoCoAgg2 As TipoValore,
                                                   ByVal CoAgg3 As Decimal, ByVal TipoCoAgg3 As TipoValore,
                                                   ByVal CoPercAgg1 As Decimal, ByVal TipoCoPercAgg1 As TipoValore,
                                                   ByVal CoPercAgg2 As Decimal, ByVal TipoCoPercAgg2 As TipoValore,
                                                   ByVal CoPercAgg3 As Decimal, ByVal TipoCoPercAgg3 As TipoValore,
                                                   ByVal GruppoMagazzino As String, ByVal Magazzino As String,
                                                   ByVal Associazione As String, ByVal Cliente As String,
                                                   ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If (Not InserisciConfigurazioneMargine(DBData, DBDataTran, CoServizi, TipoCoServizi, CoAdditivi, TipoCoAdditivi, CoAgg1, TipoCoAgg1, CoAgg2, TipoCoAgg2, CoAgg3, TipoCoAgg3, CoPercAgg1, TipoCoPercAgg1, CoPercAgg2, TipoCoPercAgg2, CoPercAgg3, TipoCoPercAgg3, GruppoMagazzino, Magazzino, Associazione, Cliente, ValiditaDa, ValiditaA)) Then
                Throw New Exception("er_InserisciConfigurazioneMargine")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If (DBDataTran IsNot Nothing) Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If (Not DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one configuration using the caller's connection and transaction. A license check
    ''' runs before any SQL. It returns False on any failure or when no row is affected.
    ''' </summary>
    Public Function InserisciConfigurazioneMargine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CoServizi As Decimal, ByVal TipoCoServizi As TipoValore,
                                                   ByVal CoAdditivi As Decimal, ByVal TipoCoAdditivi As TipoValore,
                                                   ByVal CoAgg1 As Decimal, ByVal TipoCoAgg1 As TipoValore,
                                                   ByVal CoAgg2 As Decimal, ByVal TipoCoAgg2 As TipoValore,
                                                   ByVal CoAgg3 As Decimal, ByVal TipoCoAgg3 As TipoValore,
                                                   ByVal CoPercAgg1 As Decimal, ByVal TipoCoPercAgg1 As TipoValore,
                                                   ByVal CoPercAgg2 As Decimal, ByVal TipoCoPercAgg2 As TipoValore,
                                                   ByVal CoPercAgg3 As Decimal, ByVal TipoCoPercAgg3 As TipoValore,
                                                   ByVal GruppoMagazzino As String, ByVal Magazzino As String,
                                                   ByVal Associazione As String, ByVal Cliente As String,
                                                   ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As Boolean
        Try
            ' Without a valid license nothing is written. The exception becomes a logged False.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim Query As String = "INSERT INTO pw_marginiconf (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, COSERVIZI, TIPOCOSERVIZI, COADDITIVI, TIPOCOADDITIVI, COAGG1, TIPOCOAGG1, COAGG2, TIPOCOAGG2, COAGG3, TIPOCOAGG3, COPERCAGG1, TIPOCOPERCAGG1, COPERCAGG2, TIPOCOPERCAGG2, COPERCAGG3, TIPOCOPERCAGG3, GRUPPOMAGAZZINO, MAGAZZINO, ASSOCIAZIONE, CLIENTE, VALIDITADA, VALIDITAA) VALUES"
            Query &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' Same MAX+1 key scheme as dt_modula_retmov. The first row of an empty table gets 1.
            Query &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_marginiconf AS NEWK),"
            Query &= System.Math.Round(CoServizi, 6).ToString().Replace(",", ".") & ","
            ' The enum is converted to Decimal, so rounding leaves its integer value unchanged,
            ' and it is written as a plain number.
            Query &= System.Math.Round(CDec(TipoCoServizi), 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CoAdditivi, 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CDec(TipoCoAdditivi), 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CoAgg1, 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CDec(TipoCoAgg1), 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CoAgg2, 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CDec(TipoCoAgg2), 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CoAgg3, 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CDec(TipoCoAgg3), 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CoPercAgg1, 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CDec(TipoCoPercAgg1), 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CoPercAgg2, 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CDec(TipoCoPercAgg2), 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CoPercAgg3, 6).ToString().Replace(",", ".") & ","
            Query &= System.Math.Round(CDec(TipoCoPercAgg3), 6).ToString().Replace(",", ".") & ","
            ' Text fields are trimmed, and Nothing becomes an empty string, so a missing value is
            ' stored as '' rather than NULL.
            Query &= "'" & Utility.ValidateString(If(GruppoMagazzino, "").Trim(), TelnoVan.TelnoVan.MatchType.Exact) & "',"
            Query &= "'" & Utility.ValidateString(If(Magazzino, "").Trim(), TelnoVan.TelnoVan.MatchType.Exact) & "',"
            Query &= "'" & Utility.ValidateString(If(Associazione, "").Trim(), TelnoVan.TelnoVan.MatchType.Exact) & "',"
            Query &= "'" & Utility.ValidateString(If(Cliente, "").Trim(), TelnoVan.TelnoVan.MatchType.Exact) & "',"
            ' The validity bounds are written as integer literals with no quoting.
            Query &= ValiditaDa & ","
            Query &= ValiditaA
            Query &= ")"
            Dim cmdMyCommand As New OdbcCommand(Query, DBData, DBDataTran)
            cmdMyCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdMyCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdMyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (cmdMyCommand.ExecuteNonQuery() <= 0) Then
                ' The full query text goes into the exception message and therefore into the log
                ' record.
                Throw New Exception("er_InserisciConfigurazioneMargine " & Query)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#End Region
End Class
