' Reads and writes aging-report configuration rows in the pw_conf_aging table over ODBC. Each
' query comes in three overloads. One opens its own connection from Login.DBAziendaString, one
' takes an already open connection, and one also takes an optional transaction and does the real
' work; the first two pass down to it. RiempiStrutturaConfAging copies the current row of a
' DataTable enumerator into a ConfAging. Failures are logged with Utility.LogRecord and turned
' into Nothing or -1 instead of propagating. Saving runs the insert inside a transaction that is
' committed only when a positive key comes back.
Imports System.Data.Odbc

Partial Public Class FunzioniScadenziari

#Region "Configurazione stampa aging"

    ''' <summary>
    ''' Reads every field by column name from the enumerator's current DataRow through late binding,
    ''' so the caller must already have called MoveNext and got True. Any failure, such as a column
    ''' missing from the result set, is logged and yields Nothing rather than a partly filled
    ''' ConfAging.
    ''' </summary>
    Private Function RiempiStrutturaConfAging(ByVal RigheDati As System.Collections.IEnumerator) As ConfAging
        Try
            RiempiStrutturaConfAging = New ConfAging With {
                .PWData = RigheDati.Current("PWDATA"),
                .Chiave = RigheDati.Current("CHIAVE"),
                .Ditta = RigheDati.Current("DITTA"),
                .Utente = RigheDati.Current("UTENTE"),
                .Titolo = RigheDati.Current("TITOLO"),
                .Elemento = RigheDati.Current("ELEMENTO"),
                .ModElemento = RigheDati.Current("MODELEMENTO"),
                .CategApp = RigheDati.Current("CATEGAPP"),
                .ModCategApp = RigheDati.Current("MODCATEGAPP"),
                .Capozona = RigheDati.Current("CAPOZONA"),
                .ModCapozona = RigheDati.Current("MODCAPOZONA"),
                .Agente = RigheDati.Current("AGENTE"),
                .ModAgente = RigheDati.Current("MODAGENTE"),
                .Associazione = RigheDati.Current("ASSOCIAZIONE"),
                .ModAssociazione = RigheDati.Current("MODASSOCIAZIONE"),
                .Consorzio = RigheDati.Current("CONSORZIO"),
                .ModConsorzio = RigheDati.Current("MODCONSORZIO"),
                .Nazione = RigheDati.Current("NAZIONE"),
                .TipoPagamento = RigheDati.Current("TIPOPAG"),
                .ModTipoPagamento = RigheDati.Current("MODTIPOPAG"),
                .ItaEst = RigheDati.Current("ITAEST"),
                .TipoScadenziario = RigheDati.Current("TIPOSCADENZIARIO"),
                .ConfDefault = RigheDati.Current("CONFDEFAULT"),
                .Sc1 = RigheDati.Current("SC1"),
                .TestoSc1 = RigheDati.Current("TESTOSC1"),
                .Sc2 = RigheDati.Current("SC2"),
                .TestoSc2 = RigheDati.Current("TESTOSC2"),
                .Sc3 = RigheDati.Current("SC3"),
                .TestoSc3 = RigheDati.Current("TESTOSC3"),
                .Sc4 = RigheDati.Current("SC4"),
                .TestoSc4 = RigheDati.Current("TESTOSC4"),
                .Sc5 = RigheDati.Current("SC5"),
                .TestoSc5 = RigheDati.Current("TESTOSC5"),
                .Sc6 = RigheDati.Current("SC6"),
                .TestoSc6 = RigheDati.Current("TESTOSC6"),
                .Sc7 = RigheDati.Current("SC7"),
                .TestoSc7 = RigheDati.Current("TESTOSC7"),
                .Sc8 = RigheDati.Current("SC8"),
                .TestoSc8 = RigheDati.Current("TESTOSC8")}

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers in this file store this Nothing as is, so a bad row becomes a Nothing result
            ' or a Nothing list element rather than an exception.
            RiempiStrutturaConfAging = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Opens and closes a private connection per call. Use an overload that takes a connection when
    ''' the read must see uncommitted changes in a caller's transaction.
    ''' </summary>
    Function RecuperaConfAging(ByVal KConf As String) As ConfAging
        Dim connection As New OdbcConnection

        Try


            connection.ConnectionString = Login.DBAziendaString
            connection.Open()
            ' Nothing as the transaction makes the worker build its command without one.
            Dim Conf As ConfAging = RecuperaConfAging(connection, Nothing, KConf)
            connection.Close()
            Return Conf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAging = Nothing
        Finally
            ' On the normal path the connection is already closed. This covers exceptions thrown
            ' after Open so the connection is not left open.
            If Not connection.State = ConnectionState.Closed Then connection.Close()
        End Try


    End Function

    ''' <summary>
    ''' The caller owns the connection, which stays open after the call.
    ''' </summary>
    Function RecuperaConfAging(ByRef DBdata As OdbcConnection, ByVal KConf As String) As ConfAging

        Try
            Return RecuperaConfAging(DBdata, Nothing, KConf)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAging = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Looks up one configuration by its key. If no row matches, the freshly constructed empty
    ''' ConfAging is returned, not Nothing. Nothing comes back only when an exception is logged, so
    ''' callers cannot spot a missing key by a null check.
    ''' </summary>
    Function RecuperaConfAging(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KConf As String) As ConfAging

        Try

            Dim NewConfAging As New ConfAging
            Dim Stringa As String
            Dim ComandoSQL As OdbcCommand = Nothing

            ' The key is bound as a parameter here, unlike the other queries in this file, which
            ' splice values into the SQL text.
            Stringa = "SELECT * FROM pw_conf_aging WHERE CHIAVE=?"

            If DBdataTran Is Nothing Then
                ComandoSQL = New OdbcCommand(Stringa, DBdata)
            Else
                ComandoSQL = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so the "@CHIAVE" name has no effect; only
            ' the order of added parameters matters.
            ComandoSQL.Parameters.AddWithValue("@CHIAVE", KConf)

            Dim ODBCDataAdapter_t_conf_stampe As New OdbcDataAdapter(ComandoSQL)
            Dim DataTable_t_conf_stampe As New DataTable()
            ODBCDataAdapter_t_conf_stampe.Fill(DataTable_t_conf_stampe)

            Dim Righe As IEnumerator = DataTable_t_conf_stampe.Rows.GetEnumerator()

            ' Each pass overwrites the result, so if several rows shared a key the last one
            ' returned would win.
            While Righe.MoveNext()
                NewConfAging = RiempiStrutturaConfAging(Righe)
            End While

            Return NewConfAging

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAging = Nothing
        End Try


    End Function

    Function RecuperaConfAgingUtente(ByVal Limita As Boolean, ByVal TipoScadenziario As TipoScadenziario) As Collections.ArrayList
        Dim connection As New OdbcConnection
        Try

            connection.ConnectionString = Login.DBAziendaString
            connection.Open()
            Dim Lista As Collections.ArrayList = RecuperaConfAgingUtente(connection, Nothing, Limita, TipoScadenziario)
            connection.Close()
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAgingUtente = Nothing
        Finally
            If Not connection.State = ConnectionState.Closed Then connection.Close()
        End Try
    End Function

    Function RecuperaConfAgingUtente(ByRef DBdata As OdbcConnection, ByVal Limita As Boolean, ByVal TipoScadenziario As TipoScadenziario) As Collections.ArrayList
        Try
            Return RecuperaConfAgingUtente(DBdata, Nothing, Limita, TipoScadenziario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAgingUtente = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the list of configurations visible to the logged-in company and user for one schedule
    ''' type. An empty result gives an empty ArrayList, and an exception gives Nothing.
    ''' </summary>
    Function RecuperaConfAgingUtente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Limita As Boolean, ByVal TipoScadenziario As TipoScadenziario) As Collections.ArrayList

        Try

            Dim NewListConfAging As New Collections.ArrayList
            Dim NewConfAging As New ConfAging
            Dim ComandoSQL As OdbcCommand = Nothing

            Dim Stringa As String = "SELECT * FROM pw_conf_aging WHERE "
            ' An empty DITTA marks a row shared by every company. The company code is spliced into
            ' the literal after Utility.ValidateString rather than bound as a parameter.
            Stringa &= " (DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Precisa) & "')"
            ' Keeps rows shared by all users, rows owned by the current user, and rows flagged as
            ' default whoever owns them, still within the company filter above.
            Stringa &= " AND (UTENTE = '' OR UTENTE = '" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Precisa) & "' OR CONFDEFAULT = 1)"
            Stringa &= " AND TIPOSCADENZIARIO = " & CInt(TipoScadenziario)
            ' Descending order puts empty UTENTE and DITTA values after non-empty ones. For
            ' example, a row with UTENTE 'ABC' comes before a shared row with UTENTE '', so with
            ' Limita the user-specific row is the one kept.
            Stringa &= " ORDER BY UTENTE DESC, DITTA DESC "

            If DBdataTran Is Nothing Then
                ComandoSQL = New OdbcCommand(Stringa, DBdata)
            Else
                ComandoSQL = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If

            Dim ODBCDataAdapter As New OdbcDataAdapter(ComandoSQL)
            Dim DataTable As New DataTable
            ODBCDataAdapter.Fill(DataTable)

            Dim Righe As IEnumerator = DataTable.Rows.GetEnumerator()

            While Righe.MoveNext()
                NewConfAging = RiempiStrutturaConfAging(Righe)
                ' If a row fails to map, Nothing is added to the list at this position.
                NewListConfAging.Add(NewConfAging)
                ' With Limita the list holds at most one element: the first row in the ORDER BY
                ' sequence.
                If Limita Then Exit While
            End While

            Return NewListConfAging

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAgingUtente = Nothing
        End Try
    End Function

    Function RecuperaConfAgingDefault(ByVal TipoScadenziario As TipoScadenziario) As ConfAging
        Dim connection As New OdbcConnection

        Try


            connection.ConnectionString = Login.DBAziendaString
            connection.Open()
            Dim Conf As ConfAging = RecuperaConfAgingDefault(connection, Nothing, TipoScadenziario)
            connection.Close()
            Return Conf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAgingDefault = Nothing
        Finally
            If Not connection.State = ConnectionState.Closed Then connection.Close()
        End Try


    End Function

    Function RecuperaConfAgingDefault(ByRef DBdata As OdbcConnection, ByVal TipoScadenziario As TipoScadenziario) As ConfAging

        Try
            Return RecuperaConfAgingDefault(DBdata, Nothing, TipoScadenziario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAgingDefault = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Picks the default configuration for the current company and schedule type. If none exists,
    ''' an empty ConfAging is returned rather than Nothing.
    ''' </summary>
    Function RecuperaConfAgingDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoScadenziario As TipoScadenziario) As ConfAging

        Try

            Dim NewConfAging As New ConfAging
            Dim Stringa As String
            Dim ComandoSQL As OdbcCommand = Nothing


            Stringa = "SELECT * FROM pw_conf_aging WHERE"
            ' Only rows whose STATO is NULL or empty are considered.
            Stringa &= " (STATO IS NULL OR STATO = '')"
            ' Unlike the per-user query, no UTENTE filter is applied, so a default row saved by
            ' any user qualifies.
            Stringa &= " AND (DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Precisa) & "')"
            Stringa &= " AND TIPOSCADENZIARIO = " & CInt(TipoScadenziario)
            ' Utility.Convert_BooleanToInt supplies the stored form of True, matching how the
            ' insert below writes CONFDEFAULT.
            Stringa &= " AND CONFDEFAULT = " & Utility.Convert_BooleanToInt(True)
            Stringa &= " ORDER BY CHIAVE"

            If DBdataTran Is Nothing Then
                ComandoSQL = New OdbcCommand(Stringa, DBdata)
            Else
                ComandoSQL = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If

            Dim ODBCDataAdapter_t_conf_stampe As New OdbcDataAdapter(ComandoSQL)
            Dim DataTable_t_conf_stampe As New DataTable()
            ODBCDataAdapter_t_conf_stampe.Fill(DataTable_t_conf_stampe)

            Dim Righe As IEnumerator = DataTable_t_conf_stampe.Rows.GetEnumerator()

            ' Exit While keeps only the first row. Because of ORDER BY CHIAVE, the default with
            ' the lowest key wins when several exist.
            While Righe.MoveNext()
                NewConfAging = RiempiStrutturaConfAging(Righe)
                Exit While
            End While

            Return NewConfAging

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfAgingDefault = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Owns the connection and the transaction. The worker's argument order differs from this one:
    ''' TipoPag and ModTipoPag come before TipoScadenziario. The call below passes them by position,
    ''' so both lists must be changed together.
    ''' </summary>
    Function SalvaConfigurazioneAging(ByVal Titolo As String, ByVal Elemento As String, ByVal ModElemento As String, ByVal CategApp As String, ByVal ModCategApp As String, ByVal Capozona As String, ByVal ModCapozona As String, ByVal Agente As String, ByVal ModAgente As String, ByVal Associazione As String, ByVal ModAssociazione As String, ByVal Consorzio As String, ByVal ModConsorzio As String, ByVal Nazione As String, ByVal ItaEst As FunzioniAnagrafiche.LocaEst, ByVal TipoScadenziario As TipoScadenziario, ByVal TipoPag As String, ByVal ModTipoPag As String, ByVal Sc1 As String, ByVal TestoSc1 As String, ByVal Sc2 As String, ByVal TestoSc2 As String, ByVal Sc3 As String, ByVal TestoSc3 As String, ByVal Sc4 As String, ByVal TestoSc4 As String, ByVal Sc5 As String, ByVal TestoSc5 As String, ByVal Sc6 As String, ByVal TestoSc6 As String, ByVal Sc7 As String, ByVal TestoSc7 As String, ByVal Sc8 As String, ByVal TestoSc8 As String) As Integer

        Dim connection As New OdbcConnection
        Dim transaction As OdbcTransaction = Nothing

        Try
            connection.ConnectionString = Login.DBAziendaString
            connection.Open()
            transaction = connection.BeginTransaction()
            Dim K As Integer = SalvaConfigurazioneAging(connection, transaction, Titolo, Elemento, ModElemento, CategApp, ModCategApp, Capozona, ModCapozona, Agente, ModAgente, Associazione, ModAssociazione, Consorzio, ModConsorzio, Nazione, ItaEst, TipoPag, ModTipoPag, TipoScadenziario, Sc1, TestoSc1, Sc2, TestoSc2, Sc3, TestoSc3, Sc4, TestoSc4, Sc5, TestoSc5, Sc6, TestoSc6, Sc7, TestoSc7, Sc8, TestoSc8)
            ' The worker reports failure as -1 rather than throwing, so this throw is what routes
            ' a failure to the rollback in the handler.
            If K <= 0 Then
                Throw New Exception("er_SalvaConfigurazioneAging")
            End If
            ' Commit happens only after a positive key has come back.
            transaction.Commit()
            connection.Close()
            Return K


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only if BeginTransaction succeeded; failures before that just return
            ' -1.
            If Not transaction Is Nothing Then transaction.Rollback()
            Return -1
        Finally
            If Not connection.State = ConnectionState.Closed Then connection.Close()
        End Try


    End Function

    ''' <summary>
    ''' Inserts a new configuration owned by the current company and user and returns its CHIAVE, or
    ''' -1 after logging on any failure, including an invalid license. Every command is attached to
    ''' DBDataTran, so the caller decides whether to commit.
    ''' </summary>
    Function SalvaConfigurazioneAging(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Titolo As String, ByVal Elemento As String, ByVal ModElemento As String, ByVal CategApp As String, ByVal ModCategApp As String, ByVal Capozona As String, ByVal ModCapozona As String, ByVal Agente As String, ByVal ModAgente As String, ByVal Associazione As String, ByVal ModAssociazione As String, ByVal Consorzio As String, ByVal ModConsorzio As String, ByVal Nazione As String, ByVal ItaEst As FunzioniAnagrafiche.LocaEst, ByVal TipoPag As String, ByVal ModTipoPag As String, ByVal TipoScadenziario As TipoScadenziario, ByVal Sc1 As String, ByVal TestoSc1 As String, ByVal Sc2 As String, ByVal TestoSc2 As String, ByVal Sc3 As String, ByVal TestoSc3 As String, ByVal Sc4 As String, ByVal TestoSc4 As String, ByVal Sc5 As String, ByVal TestoSc5 As String, ByVal Sc6 As String, ByVal TestoSc6 As String, ByVal Sc7 As String, ByVal TestoSc7 As String, ByVal Sc8 As String, ByVal TestoSc8 As String) As Integer

        Try


            ' The license check runs before any SQL, so an invalid license writes nothing and ends
            ' as -1 through the handler.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicence")
            End If

            Dim Stringa As String

            Stringa = "INSERT INTO pw_conf_aging(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, CHIAVE,DITTA,UTENTE, "
            Stringa &= "TITOLO,ELEMENTO,MODELEMENTO,CATEGAPP,MODCATEGAPP,CAPOZONA,MODCAPOZONA,AGENTE,MODAGENTE,ASSOCIAZIONE,MODASSOCIAZIONE,CONSORZIO,MODCONSORZIO,NAZIONE,ITAEST,TIPOPAG,MODTIPOPAG,"
            Stringa &= "SC1,TESTOSC1,SC2,TESTOSC2,SC3,TESTOSC3,SC4,TESTOSC4,SC5,TESTOSC5,SC6,TESTOSC6,SC7,TESTOSC7,SC8,TESTOSC8,TIPOSCADENZIARIO,CONFDEFAULT) VALUES"
            ' USERINUSE is set to the session ID so that the key lookup below can find this
            ' session's rows. INUSE is 0, PRGINUSE and STATO are empty, and PWDATA takes the
            ' database timestamp.
            Stringa &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Precisa) & "', '" & Login.ApplicazioneDelTab & "', '',"
            ' The key is computed inside the INSERT as the current maximum plus one, or 1 when the
            ' table is empty. For example, if the maximum is 41 the new row gets 42. The subquery
            ' reads the same table through the alias NEWK.
            Stringa &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_conf_aging AS NEWK), "
            Stringa &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Titolo, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(ModElemento, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(CategApp, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(ModCategApp, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Capozona, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(ModCapozona, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Agente, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(ModAgente, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Associazione, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(ModAssociazione, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Consorzio, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(ModConsorzio, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Nazione, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            ' The LocaEst value is stored as its integer.
            Stringa &= CInt(ItaEst) & ","
            Stringa &= "'" & Utility.ValidateString(TipoPag, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(ModTipoPag, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc1, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc1, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc2, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc2, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc3, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc3, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc4, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc4, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc5, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc5, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc6, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc6, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc7, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc7, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= "'" & Utility.ValidateString(Sc8, TelnoVan.TelnoVan.MatchType.Precisa) & "','" & Utility.ValidateString(TestoSc8, TelnoVan.TelnoVan.MatchType.Precisa) & "',"
            Stringa &= CInt(TipoScadenziario) & ","
            ' New rows are never saved as defaults, so RecuperaConfAgingDefault does not return
            ' them. RecuperaConfAgingUtente finds them through the company and user filters.
            Stringa &= Utility.Convert_BooleanToInt(False) & ")"

            Dim ComandoSql As New OdbcCommand(Stringa, DBData, DBDataTran)

            ' A statement that affects no rows is treated as failure and ends as -1.
            If ComandoSql.ExecuteNonQuery() <= 0 Then Throw New Exception("er_SalvaConfigurazioneAging")

            '*** recupera la chiave appena salvata
            Stringa = "SELECT MAX(CHIAVE) FROM pw_conf_aging WHERE USERINUSE = '" & Login.SessionID & "'"

            ' Running inside the same transaction, this lookup sees the uncommitted insert. It
            ' takes the highest key among rows tagged with this session ID as the new row's key.
            ComandoSql = New OdbcCommand(Stringa, DBData, DBDataTran)
            ComandoSql.ExecuteScalar()

            Dim Chiave As Integer = 0
            ' Concatenating with "" turns a NULL MAX into an empty string, which leaves Chiave at
            ' 0. The value is parsed as an Integer, so a key that does not fit throws and is
            ' logged.
            Dim StrChiave As String = (ComandoSql.ExecuteScalar & "").trim
            If StrChiave <> "" Then Chiave = Integer.Parse(StrChiave)

            ' A non-positive key is turned into an exception, so the caller sees -1 and the
            ' wrapper rolls back.
            If Chiave <= 0 Then
                Throw New Exception("er_recuperachiave_pw_conf_aging")
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the only failure value. The wrapping overload relies on it, through its K <= 0
            ' check, to trigger the rollback.
            Return -1
        End Try


    End Function
#End Region


End Class
