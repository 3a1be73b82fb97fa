' Reads and maintains payment-notice configurations stored in pw_conf_avvipagscad, together with
' their per-language texts in pw_conf_avvipagscad_desc. The operations are: fetch one by key,
' check whether another configuration already covers a causale, payment type and period, insert,
' update, cancel or restore by flagging STATO, delete, and record the last execution date. Most
' operations come as a chain of overloads. The outermost opens its own ODBC connection from
' Login.DBAziendaString and, for writes, a transaction, then delegates to the overload taking a
' connection plus an optional transaction, which runs the SQL. Errors are logged through
' Utility.LogRecord and turned into Nothing, False or stResult.ERRORE rather than rethrown, so
' callers must check return values. Callers passing their own transaction must commit or roll it
' back themselves.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniScadenziari.ConfAvvisoPagamento

Partial Public Class FunzioniScadenziari

#Region "Gestione Configurazione Avviso Pagamento"

    ''' <summary>
    ''' Opens a private connection and reads without a transaction. Any failure, including a failed
    ''' Open, is logged and yields Nothing.
    ''' </summary>
    Public Function RecuperaConfAvvisoPagamento(ByVal Chiave As Integer,
                                                ByVal RecuperaTestiInLingua As Boolean) As ConfAvvisoPagamento
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Returning from inside Try still runs Finally, so the connection is closed after the
            ' record has been built.
            Return RecuperaConfAvvisoPagamento(DBData, Nothing, Chiave, RecuperaTestiInLingua)

        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works on a connection the caller has already opened, and neither opens nor closes it. No
    ''' transaction is used.
    ''' </summary>
    Public Function RecuperaConfAvvisoPagamento(ByRef DBData As OdbcConnection,
                                                ByVal Chiave As Integer,
                                                ByVal RecuperaTestiInLingua As Boolean) As ConfAvvisoPagamento
        Try
            Return RecuperaConfAvvisoPagamento(DBData, Nothing, Chiave, RecuperaTestiInLingua)
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core reader. Every other overload ends here, and it also serves transactional callers that
    ''' need to see their own uncommitted rows.
    ''' </summary>
    Public Function RecuperaConfAvvisoPagamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                ByVal Chiave As Integer,
                                                ByVal RecuperaTestiInLingua As Boolean) As ConfAvvisoPagamento
        Try
            Dim Lingue As New FunzioniLingue(Login)
            Dim Testi As New ArrayList

            Dim rcd As New ConfAvvisoPagamento
            ' Matches rows for the current company or with no company, and only where STATO is
            ' null or empty. A configuration flagged "A" by AnnullaConfigurazioneAvvisoPag is
            ' therefore not returned until RipristinaConfigurazioneAvvisoPag clears the flag.
            Dim Sql As String = "SELECT * FROM pw_conf_avvipagscad" & _
                                " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Sql &= "  AND CHIAVE = " & Chiave

            Dim DBCmd As OdbcCommand = Nothing
            ' ADO.NET refuses a command that lacks the pending transaction of its connection, so
            ' the transaction is attached whenever one is supplied.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(Sql, DBData)
            Else
                DBCmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If

            Dim DA As New OdbcDataAdapter(DBCmd)
            Dim DT As New DataTable
            DA.Fill(DT)

            ' If the key matches no row, the loop body never runs and the default
            ' ConfAvvisoPagamento created above is returned rather than Nothing. Nothing signals
            ' only an error. If several rows match, the last one read wins.
            For Each Row As DataRow In DT.Rows
                ' Texts are loaded only on request. Otherwise RiempiStrutturaConfAvvisoPagamento
                ' receives the empty list.
                If RecuperaTestiInLingua = True Then
                    Testi = Lingue.RecuperaListaLingue(DBData, DBDataTran, "pw_conf_avvipagscad_desc", Row("CHIAVE"), True)
                End If
                rcd = RiempiStrutturaConfAvvisoPagamento(Row, Testi)
            Next

            Return rcd
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uniqueness check on a private connection that is closed in Finally. Connection errors return
    ''' stResult.ERRORE.
    ''' </summary>
    Public Function ControllaConfigurazioneAvvisoPagUnivoca(ByVal CodCausCont As String,
                                                            ByVal Periodo As PeriodoAvviso,
                                                            ByVal ChiaveDaEscludere As Integer,
                                                            ByVal TipoPagamento As String) As stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Return ControllaConfigurazioneAvvisoPagUnivoca(DBData, Nothing, CodCausCont, Periodo, ChiaveDaEscludere, TipoPagamento)

        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return stResult.ERRORE
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same check on a caller-owned, already open connection, with no transaction.
    ''' </summary>
    Public Function ControllaConfigurazioneAvvisoPagUnivoca(ByRef DBData As OdbcConnection,
                                                            ByVal CodCausCont As String,
                                                            ByVal Periodo As PeriodoAvviso,
                                                            ByVal ChiaveDaEscludere As Integer,
                                                            ByVal TipoPagamento As String) As stResult
        Try
            Return ControllaConfigurazioneAvvisoPagUnivoca(DBData, Nothing, CodCausCont, Periodo, ChiaveDaEscludere, TipoPagamento)
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' Reports DUPLICATO when any causale in CodCausCont already appears in a configuration with
    ''' the same payment type and period, and NONTROVATO otherwise. This is meant to be called
    ''' before inserting or modifying.
    ''' </summary>
    Public Function ControllaConfigurazioneAvvisoPagUnivoca(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                            ByVal CodCausCont As String,
                                                            ByVal Periodo As PeriodoAvviso,
                                                            ByVal ChiaveDaEscludere As Integer,
                                                            ByVal TipoPagamento As String) As stResult
        Try
            ' Set by the first causale that finds a match, after which the loop stops.
            Dim TrovataConf As Boolean = False

            ' CodCausCont is a comma-separated list, and each item is checked with its own query.
            ' For example, "FA,NC" runs a query for "FA" and, if that finds nothing, one for "NC".
            ' An empty or Nothing input still yields one empty item and therefore one query.
            For Each Causale As String In (CodCausCont & "").Trim.Split(",")
                Dim Sql As String = "SELECT COUNT(*) FROM pw_conf_avvipagscad" & _
                                    " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
                ' Wrapping both the stored list and the search value in commas makes LIKE match
                ' whole items only. For example, CAUSCONT "FA,NC" becomes ",FA,NC,", and causale
                ' "NC" gives the pattern "%,NC,%", which matches, while "N" gives "%,N,%", which
                ' does not.
                Sql &= " AND CONCAT(',', CAUSCONT, ',') LIKE CONCAT('%,', ?, ',%')"
                ' TipoPagamento is matched as one whole item against the stored comma-separated
                ' TIPOPAGAMENTO list, in the same way.
                Sql &= " AND CONCAT(',', TIPOPAGAMENTO, ',') LIKE CONCAT('%,', ?, ',%')"
                Sql &= " AND PERIODO = " & Periodo

                ' When editing an existing configuration, its own key is excluded so that it does
                ' not count against itself. A key of 0 or less means a new record, and nothing is
                ' excluded.
                If ChiaveDaEscludere > 0 Then
                    Sql &= " AND CHIAVE <> " & ChiaveDaEscludere
                End If

                Dim DBCmd As OdbcCommand = Nothing
                If DBDataTran Is Nothing Then
                    DBCmd = New OdbcCommand(Sql, DBData)
                Else
                    DBCmd = New OdbcCommand(Sql, DBData, DBDataTran)
                End If
                ' ODBC binds "?" markers by position, not by name. The causale must therefore be
                ' added before the payment type, matching the order of the two LIKE clauses.
                DBCmd.Parameters.AddWithValue("@Causale", Causale & "")
                DBCmd.Parameters.AddWithValue("@TipoPagamento", TipoPagamento & "")

                ' The COUNT comes back as an Object and is compared numerically. Any count above
                ' zero means an overlapping configuration exists.
                If DBCmd.ExecuteScalar > 0 Then
                    TrovataConf = True
                    Exit For
                End If
            Next

            Return If(TrovataConf = True, stResult.DUPLICATO, stResult.NONTROVATO)

        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' Cancels a configuration inside its own transaction. A False result from the inner overload
    ''' is turned into an exception so that the Catch rolls the transaction back instead of
    ''' committing a half-done change.
    ''' </summary>
    Public Function AnnullaConfigurazioneAvvisoPag(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Fa scattare le istruzioni scritte nella procedura
            If AnnullaConfigurazioneAvvisoPag(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_AnnullaConfigurazioneAvvisoPag_" & Chiave)
            End If

            DBDataTran.Commit()
            ' The connection is closed after the commit. The state check in Finally prevents a
            ' second Close.
            DBData.Close()

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Soft cancel: sets STATO to "A" on the header row and on its description rows, which hides
    ''' the configuration from RecuperaConfAvvisoPagamento. Nothing is undone here when the second
    ''' step fails, so atomicity depends on the caller rolling back the transaction.
    ''' </summary>
    Public Function AnnullaConfigurazioneAvvisoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                   ByVal Chiave As Integer) As Boolean
        Try
            ' Without a valid license nothing is written and False is returned.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Key As New System.Collections.Specialized.StringCollection

            Key.Add("CHIAVE=" & Chiave)
            ' Utility.SetFlag must report exactly 1. Any other result aborts before the
            ' description table is touched.
            If Utility.SetFlag(DBData, DBDataTran, "pw_conf_avvipagscad", "A", "STATO", Key) <> 1 _
                Then Throw New Exception("er_AnnullaConfigurazioneAvvisoPag_" & Chiave)

            Key = New System.Collections.Specialized.StringCollection
            ' The description table links to the header through CODICE, which holds the header's
            ' CHIAVE.
            Key.Add("CODICE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "pw_conf_avvipagscad_desc", "A", "STATO", Key) <> 1 _
                Then Throw New Exception("er_AnnullaConfigurazioneAvvisoPagDesc_" & Chiave)

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a cancelled configuration in its own transaction, committing only if both updates
    ''' succeed.
    ''' </summary>
    Public Function RipristinaConfigurazioneAvvisoPag(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Fa scattare le istruzioni scritte nella procedura
            If RipristinaConfigurazioneAvvisoPag(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_RipristinaConfigurazioneAvvisoPag_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaConfigurazioneAvvisoPag by setting STATO back to empty on both tables, which
    ''' makes the record visible to RecuperaConfAvvisoPagamento again. The license check and the
    ''' exactly-one result rule are the same.
    ''' </summary>
    Public Function RipristinaConfigurazioneAvvisoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                      ByVal Chiave As Integer) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Key As New System.Collections.Specialized.StringCollection

            Key.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "pw_conf_avvipagscad", "", "STATO", Key) <> 1 _
                Then Throw New Exception("er_RipristinaConfigurazioneAvvisoPag_" & Chiave)

            Key = New System.Collections.Specialized.StringCollection
            Key.Add("CODICE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "pw_conf_avvipagscad_desc", "", "STATO", Key) <> 1 _
                Then Throw New Exception("er_RipristinaConfigurazioneAvvisoPagDesc_" & Chiave)

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permanently deletes a configuration in its own transaction. Both deletes are committed
    ''' together or rolled back together.
    ''' </summary>
    Public Function EliminaConfigurazioneAvvisoPag(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Fa scattare le istruzioni scritte nella procedura
            If EliminaConfigurazioneAvvisoPag(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_EliminaConfigurazioneAvvisoPag_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Hard delete of the header row, then of the description rows, each of which must report
    ''' exactly 1. As with cancel, a failure in the second step relies on the caller's rollback to
    ''' undo the first.
    ''' </summary>
    Public Function EliminaConfigurazioneAvvisoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                   ByVal Chiave As Integer) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Key As New System.Collections.Specialized.StringCollection

            Key.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBData, DBDataTran, "pw_conf_avvipagscad", Key, True) <> 1 _
                Then Throw New Exception("er_EliminaConfigurazioneAvvisoPag_" & Chiave)

            Key = New System.Collections.Specialized.StringCollection
            Key.Add("CODICE=" & Chiave)
            If Utility.DeleteRecord(DBData, DBDataTran, "pw_conf_avvipagscad_desc", Key, True) <> 1 _
                Then Throw New Exception("er_EliminaConfigurazioneAvvisoPagDesc_" & Chiave)

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new configuration and its texts in one transaction. It does not check uniqueness
    ''' itself, so ControllaConfigurazioneAvvisoPagUnivoca is expected to be called first.
    ''' </summary>
    Public Function InserisciConfigurazioneAvvisoPag(ByVal CodCausCont As String, ByVal Periodo As PeriodoAvviso, ByVal TipoDoc As String,
                                                     ByVal ListaTesti As Hashtable,
                                                     ByVal TipoPagamento As String, ByVal UsrNotificaErroreReport As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Fa scattare le istruzioni scritte nella procedura
            If InserisciConfigurazioneAvvisoPag(DBData, DBDataTran,
                                CodCausCont, Periodo, TipoDoc, ListaTesti,
                                TipoPagamento, UsrNotificaErroreReport) = False Then
                Throw New Exception("er_InserisciConfigurazioneAvvisoPag")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts the header, reads back the generated key, then writes one description row per
    ''' language with that key. All steps share the caller's transaction.
    ''' </summary>
    Public Function InserisciConfigurazioneAvvisoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                     ByVal CodCausCont As String, ByVal Periodo As PeriodoAvviso, ByVal TipoDoc As String,
                                                     ByVal ListaTesti As Hashtable,
                                                     ByVal TipoPagamento As String, ByVal UsrNotificaErroreReport As String) As Boolean
        Try
            Dim Lingue As New FunzioniLingue(Login)
            Dim Sql As String = "INSERT INTO pw_conf_avvipagscad(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA," & _
                                " DITTA, STATO, CHIAVE,CAUSCONT,PERIODO,TIPODOC,DATAULTIMAESEC, TIPOPAGAMENTO,USRNOTERREPORT) VALUES"
            ' USERINUSE receives the session ID. That value is what the key lookup below uses to
            ' find the row just inserted. The new row starts with STATO empty, so it is active.
            Sql &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"

            ' The key is computed inside the INSERT as the current maximum plus one, or 1 when the
            ' table is empty. For example, a maximum CHIAVE of 7 gives 8, and an empty table gives
            ' COALESCE(NULL, 1) = 1.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_conf_avvipagscad AS NEWK), "

            ' Text values are trimmed and passed through Utility.ValidateString before being
            ' concatenated. Periodo is written as its numeric enum value.
            Sql &= "'" & Utility.ValidateString((CodCausCont & "").Trim, MatchType.Generic) & "',"
            Sql &= Periodo & ","
            Sql &= "'" & Utility.ValidateString((TipoDoc & "").Trim, MatchType.Generic) & "',"
            ' DATAULTIMAESEC starts as null because the configuration has not been executed yet.
            Sql &= "null,"
            Sql &= "'" & Utility.ValidateString((TipoPagamento & "").Trim, MatchType.Generic) & "',"
            Sql &= "'" & Utility.ValidateString((UsrNotificaErroreReport & "").Trim, MatchType.Generic) & "')"
            Dim DBCmd As New OdbcCommand(Sql, DBData, DBDataTran)
            ' If no row was inserted, the method stops before any text is written.
            If DBCmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciConfigurazioneAvvisoPag")

            ' The new key is read back as the highest CHIAVE carrying this session ID. Because the
            ' query runs in the same transaction, it sees the uncommitted row.
            Sql = "SELECT MAX(CHIAVE) FROM pw_conf_avvipagscad WHERE USERINUSE = '" & Login.SessionID & "'"
            DBCmd = New OdbcCommand(Sql, DBData, DBDataTran)
            DBCmd.ExecuteScalar()

            'Recupera la chiave appena inserita
            Dim stringachiave As String

            Dim Chiave As Integer = 0
            ' Appending "" turns a Nothing or DBNull result into "", which leaves Chiave at 0 and
            ' triggers the exception below.
            stringachiave = (DBCmd.ExecuteScalar & "").trim
            If stringachiave <> "" Then Chiave = Integer.Parse(stringachiave)
            If Chiave <= 0 Then Throw New Exception("er_recuperachiave_confavvisopag")

            Dim StrTesti As New FunzioniLingue.StrutturaLingua
            StrTesti = Nothing
            Dim ArrayTesti As New ArrayList
            ' Each Hashtable entry maps a language code to its text. One StrutturaLingua is built
            ' per entry, all sharing the new key. Hashtable enumeration order is unspecified, and
            ' an empty table produces an empty list.
            For Each Record As DictionaryEntry In ListaTesti
                StrTesti = New FunzioniLingue.StrutturaLingua
                StrTesti.Codice = Chiave
                StrTesti.Lingua = (Record.Key & "").Trim
                StrTesti.Valore = (Record.Value & "").Trim

                ArrayTesti.Add(StrTesti)
            Next

            If Not Lingue.InserisciValori(DBData, DBDataTran, "pw_conf_avvipagscad_desc", ArrayTesti, True) Then Throw New Exception("er_InserisciValori_" & Chiave)

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates a configuration and its texts in one transaction, committing only if the inner
    ''' overload returns True.
    ''' </summary>
    Public Function ModificaConfigurazioneAvvisoPag(ByVal Chiave As Integer,
                                                    ByVal CodCausCont As String, ByVal Periodo As PeriodoAvviso, ByVal TipoDoc As String,
                                                    ByVal ListaTesti As Hashtable,
                                                    ByVal TipoPagamento As String, ByVal UsrNotificaErroreReport As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Fa scattare le istruzioni scritte nella procedura
            If ModificaConfigurazioneAvvisoPag(DBData, DBDataTran, Chiave,
                                              CodCausCont, Periodo, TipoDoc, ListaTesti,
                                              TipoPagamento, UsrNotificaErroreReport) = False Then
                Throw New Exception("er_ModificaConfigurazioneAvvisoPag_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable fields and the texts of configuration Chiave. DITTA, STATO, CHIAVE and
    ''' DATAULTIMAESEC are left unchanged, and there is no STATO filter, so cancelled configurations
    ''' can be edited too.
    ''' </summary>
    Public Function ModificaConfigurazioneAvvisoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                    ByVal Chiave As Integer,
                                                    ByVal CodCausCont As String, ByVal Periodo As PeriodoAvviso, ByVal TipoDoc As String,
                                                    ByVal ListaTesti As Hashtable,
                                                    ByVal TipoPagamento As String, ByVal UsrNotificaErroreReport As String) As Boolean
        Try
            Dim Lingue As New FunzioniLingue(Login)
            Dim Sql As String = "UPDATE pw_conf_avvipagscad SET"
            Sql &= " PWDATA = CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE = '" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"

            Sql &= " CAUSCONT = '" & Utility.ValidateString((CodCausCont & "").Trim, MatchType.Generic) & "',"
            Sql &= " PERIODO = " & Periodo & ","
            Sql &= " TIPODOC = '" & Utility.ValidateString((TipoDoc & "").Trim, MatchType.Generic) & "',"
            Sql &= " TIPOPAGAMENTO = '" & Utility.ValidateString((TipoPagamento & "").Trim, MatchType.Generic) & "',"
            Sql &= " USRNOTERREPORT = '" & Utility.ValidateString((UsrNotificaErroreReport & "").Trim, MatchType.Generic) & "'"

            Sql &= " WHERE CHIAVE = " & Chiave

            Dim DBCmd As New OdbcCommand(Sql, DBData, DBDataTran)
            ' Exactly one row must change. A key that does not exist updates zero rows and aborts
            ' before the texts are written.
            If Not DBCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaConfigurazioneAvvisoPag_" & Chiave)

            Dim StrTesti As New FunzioniLingue.StrutturaLingua
            StrTesti = Nothing
            Dim ArrayTesti As New ArrayList
            ' Builds the text list exactly as the insert does, keyed by the existing Chiave.
            For Each Record As DictionaryEntry In ListaTesti
                StrTesti = New FunzioniLingue.StrutturaLingua
                StrTesti.Codice = Chiave
                StrTesti.Lingua = (Record.Key & "").Trim
                StrTesti.Valore = (Record.Value & "").Trim

                ArrayTesti.Add(StrTesti)
            Next

            ' FunzioniLingue.ModificaValore writes the texts to the description table. A False
            ' result aborts, so the outer overload rolls back the header update as well.
            If Not Lingue.ModificaValore(DBData, DBDataTran, "pw_conf_avvipagscad_desc", ArrayTesti, True) Then Throw New Exception("er_ModificaValore_" & Chiave)

            Return True
        Catch excp As Exception
            Call Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the date on which configuration KConf was last executed, using its own transaction
    ''' that commits only on success.
    ''' </summary>
    Public Function ImpostaUltimaEsecuzioneConfigurazioneAvvisoPag(ByVal KConf As Integer, _
                                                                   ByVal DataEsecuzione As Date) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If ImpostaUltimaEsecuzioneConfigurazioneAvvisoPag(DBData, DBDataTran, KConf, DataEsecuzione) = False Then
                Throw New Exception("er_ImpostaUltimaEsecuzioneConfigurazioneAvvisoPag_" & KConf)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch excp As Exception
            ' Errors here are logged under the fixed label "PWNET" instead of Login.Utente.
            Call Utility.LogRecord(excp, "PWNET")
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region

End Class
