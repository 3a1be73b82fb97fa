' Stores and reads per-plant automatic configuration rows in dt_prz_imp_conf and plant state rows
' in dt_prz_imp_state, and maps queue rows into OrdInCoda structures. Most operations come as a
' pair of overloads. The outer one opens its own connection from Login.DBAziendaString, begins a
' transaction, and calls the overload that takes a connection and transaction. It commits when
' that call returns True and rolls back otherwise. The inner overload builds the SQL text by
' concatenation, executes it on the caller's connection and transaction, and checks the
' affected-row count. No method rethrows: failures are logged through Utility.LogRecord and
' reported as False or as a freshly constructed structure.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

#Region "Configurazioni impianto automatica"

    ''' <summary>
    ''' Inserts one configuration row inside the caller's transaction and never commits. The audit
    ''' columns PWDATA, PWUTENTE and PWPROGRAMMA, and DITTA, come from the current Login. INUSE
    ''' starts at 0 and STATO at the empty string, which is the same value
    ''' RipristinaConfigImpiantoAuto writes back.
    ''' </summary>
    Public Function InserisciConfigImpiantoAuto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String, ByVal Tipo As TipoTask, ByVal IP As String, ByVal Porta As Integer, ByVal IP2 As String, ByVal Porta2 As Integer, ByVal Cartella As String, ByVal LanciaXComando As Boolean, ByVal DisabilitaComandi As Boolean, ByVal DisabilitaCoda As Boolean, ByVal Username As String, ByVal Password As String) As Boolean

        Dim MyCommand As Odbc.OdbcCommand
        Dim MyQuery As String
        Dim CodiceTask As String
        Try
            ' The task type is turned into the stored task code first. If that conversion throws,
            ' control reaches the Catch and the method returns False before any SQL runs.
            CodiceTask = ConvertTipoTaskToCodiceTask(Tipo)

            MyQuery = "INSERT INTO dt_prz_imp_conf(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICETASK, CODICEIMPIANTO, IP, PORTA, IP2, PORTA2, PERCORSOCARTELLA, LANCIAXCOMANDO, DISABILITACOMANDI, DISABILITACODA, USERNAME, PASSWORD) VALUES "
            MyQuery = MyQuery & "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(CodiceTask), MatchType.GenericText) & "',"
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "',"
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(IP), MatchType.GenericText) & "',"
            ' Ports are appended as bare numbers without quotes. For example, 502 becomes the text
            ' 502 in the VALUES list.
            MyQuery = MyQuery & Porta & ","
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(IP2), MatchType.GenericText) & "',"
            MyQuery = MyQuery & Porta2 & ","
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(Cartella), MatchType.GenericText) & "',"
            ' The three flags are stored as integers through Convert_BooleanToInt rather than as
            ' boolean literals.
            MyQuery = MyQuery & Utility.Convert_BooleanToInt(LanciaXComando) & ","
            MyQuery = MyQuery & Utility.Convert_BooleanToInt(DisabilitaComandi) & ","
            MyQuery = MyQuery & Utility.Convert_BooleanToInt(DisabilitaCoda) & ","
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(Username), MatchType.GenericText) & "',"
            ' The password goes through Utility.CryptData instead of ValidateString, so the column
            ' holds the output of CryptData for the trimmed value.
            MyQuery = MyQuery & "'" & Utility.CryptData(Trim(Password)) & "'"

            MyQuery = MyQuery & ")"

            MyCommand = New Odbc.OdbcCommand(MyQuery, DBData, DBDataTran)
            ' Exactly one affected row counts as success. Any other count is turned into an
            ' exception, so it takes the same logged, return-False path as a database error.
            If MyCommand.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_InserisciConfigImpiantoAuto")
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' The caller's transaction is left open here; rolling it back is the caller's job when
            ' False comes back.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone form: it owns the connection and transaction and commits only if the inner update
    ''' reports success.
    ''' </summary>
    Public Function ModificaConfigImpiantoAuto(ByVal CodiceImpianto As String, ByVal Tipo As TipoTask, ByVal IP As String, ByVal Porta As Integer, ByVal IP2 As String, ByVal Porta2 As Integer, ByVal Cartella As String, ByVal LanciaXComando As Boolean, ByVal DisabilitaComandi As Boolean, ByVal DisabilitaCoda As Boolean, ByVal Username As String, ByVal Password As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim MyCommand As Odbc.OdbcCommand

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaConfigImpiantoAuto(DBData, DBDataTran, CodiceImpianto, Tipo, IP, Porta, IP2, Porta2, Cartella, LanciaXComando, DisabilitaComandi, DisabilitaCoda, Username, Password) Then
                Throw New Exception("er_ModificaConfigImpiantoAuto_" & CodiceImpianto)
            End If

            ' The commit happens before the explicit Close. The Finally block only closes the
            ' connection if an earlier step left it open.
            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' DBDataTran is still Nothing only when opening the connection or beginning the
            ' transaction failed. In that case there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the row whose CODICEIMPIANTO matches, inside the caller's transaction. The plant
    ''' code, DITTA and STATO are not changed, while the audit columns are refreshed.
    ''' </summary>
    Public Function ModificaConfigImpiantoAuto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String, ByVal Tipo As TipoTask, ByVal IP As String, ByVal Porta As Integer, ByVal IP2 As String, ByVal Porta2 As Integer, ByVal Cartella As String, ByVal LanciaXComando As Boolean, ByVal DisabilitaComandi As Boolean, ByVal DisabilitaCoda As Boolean, ByVal Username As String, ByVal Password As String) As Boolean

        Dim MyCommand As Odbc.OdbcCommand
        Dim MyQuery As String
        Dim CodiceTask As String
        Try
            CodiceTask = ConvertTipoTaskToCodiceTask(Tipo)

            MyQuery = "UPDATE dt_prz_imp_conf SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            MyQuery = MyQuery & " CODICETASK = '" & Utility.ValidateString(Trim(CodiceTask), MatchType.GenericText) & "',"
            MyQuery = MyQuery & " IP = '" & Utility.ValidateString(Trim(IP), MatchType.GenericText) & "',"
            MyQuery = MyQuery & " PORTA = " & Porta & ","
            MyQuery = MyQuery & " IP2 = '" & Utility.ValidateString(Trim(IP2), MatchType.GenericText) & "',"
            MyQuery = MyQuery & " PORTA2 = " & Porta2 & ","
            MyQuery = MyQuery & " PERCORSOCARTELLA = '" & Utility.ValidateString(Trim(Cartella), MatchType.GenericText) & "',"
            MyQuery = MyQuery & " LANCIAXCOMANDO = " & Utility.Convert_BooleanToInt(LanciaXComando) & ","
            MyQuery = MyQuery & " DISABILITACOMANDI = " & Utility.Convert_BooleanToInt(DisabilitaComandi) & ","
            MyQuery = MyQuery & " DISABILITACODA = " & Utility.Convert_BooleanToInt(DisabilitaCoda) & ","
            MyQuery = MyQuery & " USERNAME = '" & Utility.ValidateString(Trim(Username), MatchType.GenericText) & "'"

            ' A password that is blank after trimming leaves PASSWORD untouched, so other fields
            ' can be edited without re-entering it. For example, "  " trims to "" and the clause
            ' is omitted.
            If Trim(Password) <> "" Then
                MyQuery = MyQuery & ", PASSWORD = '" & Utility.CryptData(Trim(Password)) & "'"
            End If

            ' The row is matched by plant code alone, with no DITTA or STATO condition. Combined
            ' with the one-row check below, the update fails if zero rows or more than one row
            ' share the code.
            MyQuery = MyQuery & " WHERE CODICEIMPIANTO = '" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "'"

            MyCommand = New Odbc.OdbcCommand(MyQuery, DBData, DBDataTran)
            ' Exactly one updated row counts as success; any other count is logged and reported as
            ' False.
            If MyCommand.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_InserisciConfigImpiantoAuto")
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone cancellation: it opens its own connection and transaction around the inner
    ''' overload and commits only on success.
    ''' </summary>
    Public Function AnnullaConfigImpiantoAuto(ByVal CodiceImpianto As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim MyCommand As Odbc.OdbcCommand

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaConfigImpiantoAuto(DBData, DBDataTran, CodiceImpianto) Then
                Throw New Exception("er_AnnullaConfigImpiantoAuto_" & CodiceImpianto)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks the configuration row as cancelled without deleting it. Utility.SetFlag receives "A"
    ''' for the STATO column and must report exactly one affected row.
    ''' </summary>
    Public Function AnnullaConfigImpiantoAuto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String) As Boolean
        Try
            Dim KeysCol As New Specialized.StringCollection
            ' KeysCol carries ready-made condition text. The plant code is trimmed and validated
            ' the same way as on insert, so the key matches what was stored.
            KeysCol.Add("CODICEIMPIANTO = '" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "dt_prz_imp_conf", "A", "STATO", KeysCol) <> 1 Then
                Throw New Exception("er_AnnullaConfigImpiantoAuto_" & CodiceImpianto)
            End If
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone restore: it opens its own connection and transaction, delegates to the inner
    ''' overload and commits only on success.
    ''' </summary>
    Public Function RipristinaConfigImpiantoAuto(ByVal CodiceImpianto As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim MyCommand As Odbc.OdbcCommand

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RipristinaConfigImpiantoAuto(DBData, DBDataTran, CodiceImpianto) Then
                Throw New Exception("er_RipristinaConfigImpiantoAuto_" & CodiceImpianto)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaConfigImpiantoAuto by writing the empty string back into STATO for the same
    ''' key, again requiring exactly one affected row.
    ''' </summary>
    Public Function RipristinaConfigImpiantoAuto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String) As Boolean
        Try
            Dim KeysCol As New Specialized.StringCollection
            KeysCol.Add("CODICEIMPIANTO = '" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "dt_prz_imp_conf", "", "STATO", KeysCol) <> 1 Then
                Throw New Exception("er_RipristinaConfigImpiantoAuto_" & CodiceImpianto)
            End If
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone physical delete with its own connection and transaction, committed only when the
    ''' inner call succeeds.
    ''' </summary>
    Public Function EliminaConfigImpiantoAuto(ByVal CodiceImpianto As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim MyCommand As Odbc.OdbcCommand

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaConfigImpiantoAuto(DBData, DBDataTran, CodiceImpianto) Then
                Throw New Exception("er_EliminaConfigImpiantoAuto_" & CodiceImpianto)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row outright through Utility.DeleteRecord instead of flagging it. Success means
    ''' exactly one row was affected.
    ''' </summary>
    Public Function EliminaConfigImpiantoAuto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String) As Boolean
        Try
            Dim KeysCol As New Specialized.StringCollection
            KeysCol.Add("CODICEIMPIANTO = '" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "'")

            If Utility.DeleteRecord(DBData, DBDataTran, "dt_prz_imp_conf", KeysCol, True) <> 1 Then
                Throw New Exception("er_EliminaConfigImpiantoAuto_" & CodiceImpianto)
            End If
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Stato impianto"

    ''' <summary>
    ''' Copies five columns from the row the enumerator currently points at, so the caller must
    ''' already have called MoveNext. If a column is missing or a value can't convert to its field,
    ''' the result is a default StatoImpianto that can't be told apart from a plant with no state.
    ''' </summary>
    Private Function RiempiStrutturaStatoImpianto(ByVal RigheDati As IEnumerator) As StatoImpianto
        Try
            Dim DatiFun As New StatoImpianto
            DatiFun.Codice = RigheDati.Current("CODICE")
            DatiFun.StatoOper = RigheDati.Current("STATOOPER")
            DatiFun.StatoDisp = RigheDati.Current("STATODISP")
            DatiFun.ModOper = RigheDati.Current("MODOPER")
            DatiFun.LastModOper = RigheDati.Current("LASTMODOPER")
            Return DatiFun
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Dim DatiFun As New StatoImpianto
            Return DatiFun
        End Try
    End Function

    ''' <summary>
    ''' Read-only entry point: it opens a connection without a transaction and delegates with a
    ''' Nothing transaction.
    ''' </summary>
    Public Function RecuperaStatoImpianto(ByVal CodiceImpianto As String) As StatoImpianto
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            Dim Tmp As StatoImpianto
            Tmp = RecuperaStatoImpianto(DBData, Nothing, CodiceImpianto)

            DBData.Close()

            Return Tmp
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Dim DatiFun As New StatoImpianto
            Return DatiFun
        Finally
            ' A State other than 0 means the connection is not Closed, because
            ' ConnectionState.Closed is 0.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses an already open connection without enlisting in any transaction.
    ''' </summary>
    Public Function RecuperaStatoImpianto(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceImpianto As String) As StatoImpianto
        Try
            Return RecuperaStatoImpianto(DBData, Nothing, CodiceImpianto)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Dim DatiFun As New StatoImpianto
            Return DatiFun
        End Try
    End Function

    ''' <summary>
    ''' Reads the state of one plant. Rows are accepted if DITTA is null, empty or equal to the
    ''' current company, so shared rows and company rows both qualify. Rows with a non-empty STATO
    ''' are excluded.
    ''' </summary>
    Public Function RecuperaStatoImpianto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String) As StatoImpianto
        Dim MyCommand As Odbc.OdbcCommand
        Dim MyAdapter As Odbc.OdbcDataAdapter
        Dim MyDati As New DataTable
        Dim MyQuery As String

        Try
            MyQuery = "SELECT * FROM dt_prz_imp_state WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            MyQuery = MyQuery & " AND CODICE = '" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "'"

            ' A Nothing transaction means the command runs outside any transaction, which is how
            ' both shorter overloads call in.
            If DBDataTran Is Nothing Then
                MyCommand = New Odbc.OdbcCommand(MyQuery, DBData)
            Else
                MyCommand = New Odbc.OdbcCommand(MyQuery, DBData, DBDataTran)
            End If
            MyAdapter = New Odbc.OdbcDataAdapter(MyCommand)
            MyAdapter.Fill(MyDati)


            Dim Enumeratore As IEnumerator
            Enumeratore = MyDati.Rows.GetEnumerator

            Dim DatiFun As New StatoImpianto
            ' Each matching row overwrites DatiFun, so the last row filled wins. With no ORDER BY,
            ' if both a shared row and a company row match, which one is returned depends on the
            ' order the adapter fills them. With no rows, a default StatoImpianto is returned.
            While Enumeratore.MoveNext
                DatiFun = RiempiStrutturaStatoImpianto(Enumeratore)
            End While

            Return DatiFun
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Dim DatiFun As New StatoImpianto
            Return DatiFun
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert of a state row, committed only if the inner insert succeeds.
    ''' </summary>
    Public Function InserisciStatoImpianto(ByVal CodiceImpianto As String, ByVal StatoOp As StatoOperativo, ByVal StatoDisp As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim MyCommand As Odbc.OdbcCommand

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciStatoImpianto(DBData, DBDataTran, CodiceImpianto, StatoOp, StatoDisp) Then
                ' The message includes StatoOp, which concatenation renders as the enum's numeric
                ' value.
                Throw New Exception("er_InserisciStatoImpianto_" & CodiceImpianto & "_" & StatoOp & "_" & StatoDisp)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates a state row for the plant inside the caller's transaction, with MODOPER and
    ''' LASTMODOPER both starting at 0.
    ''' </summary>
    Public Function InserisciStatoImpianto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String, ByVal StatoOp As StatoOperativo, ByVal StatoDisp As String) As Boolean

        Dim MyCommand As Odbc.OdbcCommand
        Dim MyQuery As String

        Try
            MyQuery = "INSERT INTO dt_prz_imp_state(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, STATOOPER, STATODISP, MODOPER, LASTMODOPER) VALUES"
            MyQuery = MyQuery & "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "',"
            ' The operational state is stored as the enum's underlying number; for example, a
            ' member with value 2 appends 2.
            MyQuery = MyQuery & StatoOp & ","
            ' The availability text is validated as GenericMemo, while the plant code uses
            ' GenericText.
            MyQuery = MyQuery & "'" & Utility.ValidateString(Trim(StatoDisp), MatchType.GenericMemo) & "',"
            MyQuery = MyQuery & 0 & ","
            MyQuery = MyQuery & 0
            MyQuery = MyQuery & ")"

            MyCommand = New Odbc.OdbcCommand(MyQuery, DBData, DBDataTran)
            ' Any positive row count is accepted here, which is looser than the exactly-one rule
            ' used for configuration rows.
            If MyCommand.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_InserisciStatoImpianto_" & MyQuery)
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone state update with its own connection and transaction, committed only on success.
    ''' </summary>
    Public Function AggiornaStatoImpianto(ByVal CodiceImpianto As String, ByVal StatoOp As StatoOperativo, ByVal StatoDisp As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim MyCommand As Odbc.OdbcCommand

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaStatoImpianto(DBData, DBDataTran, CodiceImpianto, StatoOp, StatoDisp) Then
                Throw New Exception("er_AggiornaStatoImpianto_" & CodiceImpianto & "_" & StatoOp & "_" & StatoDisp)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites STATOOPER, STATODISP and the audit columns for the plant, and leaves MODOPER and
    ''' LASTMODOPER alone.
    ''' </summary>
    Public Function AggiornaStatoImpianto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceImpianto As String, ByVal StatoOp As StatoOperativo, ByVal StatoDisp As String) As Boolean

        Dim MyCommand As Odbc.OdbcCommand
        Dim MyQuery As String

        Try
            MyQuery = "UPDATE dt_prz_imp_state SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            MyQuery = MyQuery & " STATOOPER = " & StatoOp & ","
            MyQuery = MyQuery & " STATODISP = '" & Utility.ValidateString(Trim(StatoDisp), MatchType.GenericMemo) & "'"
            ' The row is matched by CODICE only. If the plant has no state row yet, zero rows are
            ' affected and the call fails, so InserisciStatoImpianto must have run first. Several
            ' matching rows are all updated and still count as success.
            MyQuery = MyQuery & " WHERE CODICE = '" & Utility.ValidateString(Trim(CodiceImpianto), MatchType.GenericText) & "'"

            MyCommand = New Odbc.OdbcCommand(MyQuery, DBData, DBDataTran)
            If MyCommand.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_AggiornaStatoImpianto_" & MyQuery)
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone change of operating mode, committed only when the inner update succeeds.
    ''' </summary>
    Public Function AggiornaModOperativa(ByVal CodImpianto As String, ByVal NewModOper As ModalitaOperativa) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim MyCommand As Odbc.OdbcCommand
        Dim Tmp As Boolean


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Tmp = AggiornaModOperativa(DBData, DBDataTran, CodImpianto, NewModOper)

            If Not Tmp Then
                Throw New Exception("er_AggiornaModOperativa_" & CodImpianto & "_" & NewModOper)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Records the new operating mode and keeps the previous one in LASTMODOPER, inside the
    ''' caller's transaction.
    ''' </summary>
    Public Function AggiornaModOperativa(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodImpianto As String, ByVal NewModOper As ModalitaOperativa) As Boolean

        Dim MyCommand As Odbc.OdbcCommand
        Dim MyQuery As String

        Try
            ' LASTMODOPER is assigned before MODOPER, so it receives the old mode whether the
            ' database evaluates assignments against the original row or left to right. For
            ' example, with MODOPER 2 and a new mode of 3, the row ends with LASTMODOPER 2 and
            ' MODOPER 3.
            MyQuery = "UPDATE dt_prz_imp_state SET LASTMODOPER = MODOPER, MODOPER = " & NewModOper
            MyQuery = MyQuery & " WHERE CODICE = '" & Utility.ValidateString(Trim(CodImpianto), MatchType.GenericText) & "'"

            MyCommand = New Odbc.OdbcCommand(MyQuery, DBData, DBDataTran)
            ' Exactly one row must change. Calling twice with the same mode succeeds and leaves
            ' LASTMODOPER equal to MODOPER, losing the earlier mode.
            If MyCommand.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_AggiornaModOperativa_" & MyQuery)
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Coda"

    ''' <summary>
    ''' Copies eleven columns from the DataRow the typed enumerator currently points at, so MoveNext
    ''' must already have been called. As with the state mapper, any failure yields a default
    ''' OrdInCoda instead of an error.
    ''' </summary>
    Private Function RiempiStrutturaOrdInCoda(ByVal RigheDati As IEnumerator(Of DataRow)) As OrdInCoda
        Try
            Dim DatiFun As New OrdInCoda
            DatiFun.KPrgPrz = RigheDati.Current.Item("KPRGPRZ")
            DatiFun.CodImp = RigheDati.Current.Item("CODIMP")
            DatiFun.KOrd = RigheDati.Current.Item("KORD")
            DatiFun.Qta = RigheDati.Current.Item("QTA")
            DatiFun.QtaOri = RigheDati.Current.Item("QTAORI")
            DatiFun.Urg = RigheDati.Current.Item("URG")
            DatiFun.ProdState = RigheDati.Current.Item("PRODSTATE")
            DatiFun.InsTime = RigheDati.Current.Item("INSTIME")
            DatiFun.Ordine = RigheDati.Current.Item("ORDINE")
            DatiFun.KRilev = RigheDati.Current.Item("KRILEV")
            DatiFun.PlayManuale = RigheDati.Current.Item("PLAYMANUALE")

            Return DatiFun
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Dim DatiFun As New OrdInCoda
            Return DatiFun
        End Try
    End Function

#End Region

End Class
