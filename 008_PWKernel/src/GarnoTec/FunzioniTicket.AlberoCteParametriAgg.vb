' Builds SQL for, and runs the reads and writes of, extra parameters attached to tickets (table
' dt_ticket_pa_gen) and to ticket models (table an_ticket_save_pa_disp), plus recursive WITH
' clauses that walk a ticket tree through TICKETORIGINE. Each public operation comes as a chain of
' overloads: the shortest opens its own connection on Login.DBAziendaString, the middle one takes
' a caller's connection, and both pass a Nothing transaction down to the overload that does the
' work. The working overloads log any exception through Utility.LogRecord and return -1 or Nothing
' instead of throwing, so callers must test the return value. When UsaDittaNuovo is set, rows are
' stamped with Login.Azienda and filtered by it, with rows whose DITTA is empty or null also
' accepted.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Convert
Imports TelnoVan
Imports System.Math
Imports System.IO
Imports Ionic.Zip
Imports GarnoTec


Namespace Global.PWKernel

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns only the WITH clause of a recursive CTE named NomeTabellaOut, and the caller must
    ''' append its own SELECT from that name. The CTE holds ticket ChiaveOrigine and every ticket
    ''' reached downward through TICKETORIGINE. The STATO and DITTA filters apply only to the
    ''' recursive step, so the starting row is included even if cancelled. Example: with tickets 10,
    ''' 11 (TICKETORIGINE 10) and 12 (TICKETORIGINE 11), starting at 10 yields rows 10, 11 and 12.
    ''' If 11 is cancelled, 12 is cut off too, since the walk cannot pass through 11.
    ''' </summary>
    Private Function CreaSQL_CTE_AlberoTicketDiscendente(ChiaveOrigine As Integer, Optional NomeTabellaDati As String = "dt_ticket",
                                                Optional Annullati As Boolean = False, Optional NomeTabellaOut As String = "T") As String
        ' SQLite needs the RECURSIVE keyword and other back ends get none. WHERE (1=1) lets the
        ' optional AND clauses be appended uniformly, and Annullati = True leaves the STATO
        ' condition out.
        Return " WITH " & If(Login.DBType = DBType.SQLite, " RECURSIVE ", "") & " " & NomeTabellaOut & " AS " &
            "( SELECT * FROM " & NomeTabellaDati & " WHERE CHIAVE = " & ChiaveOrigine &
            " UNION ALL" &
            " SELECT dt.* FROM " & NomeTabellaOut & " JOIN " & NomeTabellaDati & " dt ON dt.TICKETORIGINE =  " & NomeTabellaOut & ".CHIAVE " &
            " WHERE (1=1) " & If(Annullati, "", " AND (dt.STATO='' OR dt.STATO IS NULL)") &
            If(UsaDittaNuovo, " AND (dt.DITTA IS NULL OR dt.DITTA='' OR dt.DITTA='" & Login.Azienda & "')", "") & " ) "
    End Function

    ''' <summary>
    ''' Mirror of the descending clause: the recursive step joins each row to the ticket whose
    ''' CHIAVE equals its TICKETORIGINE, so from a ticket it climbs toward its root. Example:
    ''' starting at 12 with parent 11 and grandparent 10 yields 12, 11 and 10. The walk stops at a
    ''' row whose TICKETORIGINE matches no CHIAVE, or whose parent fails the STATO or DITTA filter.
    ''' </summary>
    Private Function CreaSQL_CTE_AlberoTicketAscendente(ChiaveOrigine As Integer, Optional NomeTabellaDati As String = "dt_ticket",
                                                Optional Annullati As Boolean = False, Optional NomeTabellaOut As String = "T") As String
        Return " WITH " & If(Login.DBType = DBType.SQLite, " RECURSIVE ", "") & " " & NomeTabellaOut & " AS " &
            "( SELECT * FROM " & NomeTabellaDati & " WHERE CHIAVE = " & ChiaveOrigine &
            " UNION ALL" &
            " SELECT dt.* FROM " & NomeTabellaOut & " JOIN " & NomeTabellaDati & " dt ON dt.CHIAVE =  " & NomeTabellaOut & ".TICKETORIGINE " &
            " WHERE (1=1) " & If(Annullati, "", " AND (dt.STATO='' OR dt.STATO IS NULL)") &
            If(UsaDittaNuovo, " AND (dt.DITTA IS NULL OR dt.DITTA='' OR dt.DITTA='" & Login.Azienda & "')", "") & " ) "
    End Function

    ''' <summary>
    ''' Convenience overload: opens its own company-database connection and runs the insert with no
    ''' transaction. Returns the new row key, or -1 after logging if opening or inserting fails.
    ''' </summary>
    Public Function InserisciParametriAggTicket(ChiaveTicket As Integer, Conf As ParametroAggiuntivoTicketSave, Valore As String, DescVal As String) As Integer
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Tran As OdbcTransaction = Nothing
            ' Tran stays Nothing, so the commands below run outside any transaction.
            Dim q As Integer = InserisciParametriAggTicket(DBData, Tran, ChiaveTicket, Conf, Valore, DescVal)
            DBData.Close()
            Return q
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' For a caller who already holds an open company connection: passes Nothing as the transaction
    ''' to the working overload and returns its result.
    ''' </summary>
    Public Function InserisciParametriAggTicket(ByRef DBdata As OdbcConnection, ChiaveTicket As Integer, Conf As ParametroAggiuntivoTicketSave, Valore As String, DescVal As String) As Integer
        Dim LocalDB As New OdbcConnection(Login.DBString)
        Try
            LocalDB.Open()
            Return InserisciParametriAggTicket(DBdata, Nothing, ChiaveTicket, Conf, Valore, DescVal)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If LocalDB.State <> ConnectionState.Closed Then LocalDB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Working overload: appends one extra parameter to ticket ChiaveTicket from configuration Conf
    ''' plus the given value and value description. DBdata must be open. When DBdataTran is not
    ''' Nothing, both key lookups and the insert run inside it. Returns the new CHIAVE, or -1 after
    ''' logging on any failure.
    ''' </summary>
    Public Function InserisciParametriAggTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicket As Integer, Conf As ParametroAggiuntivoTicketSave, Valore As String, DescVal As String) As Integer

        Try

            ' The next key is the table-wide MAX+1, not a per-ticket count. On an empty table
            ' COALESCE gives 0+1 = 1; if the highest CHIAVE is 41, the new row gets 42.
            Dim ChiaveMax As Integer = New OdbcCommand("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM dt_ticket_pa_gen", DBdata, DBdataTran).ExecuteScalar
            ' ORDINE is counted per ticket, so the new parameter goes last in that ticket's list.
            ' A ticket with parameters ordered 1 to 3 gets 4, and a ticket with none gets 1.
            Dim OrdineMax As Integer = New OdbcCommand("SELECT COALESCE(MAX(ORDINE),0)+1 FROM dt_ticket_pa_gen WHERE CHIAVETICKET = " & ChiaveTicket, DBdata, DBdataTran).ExecuteScalar



            ' The column list and the values appended below must match one to one. INUSE starts at
            ' 0, USERINUSE, PRGINUSE and STATO start empty, and text values pass through
            ' Utility.ValidateString before being quoted.
            Dim SqlIns As String = " INSERT INTO dt_ticket_pa_gen (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETICKET,ORDINE,NOME,CODICECONF,OBBLIGATORIO,DESCRIZIONE,TXTRICHIESTA,DESCVAL,VALORE) VALUES"
            SqlIns &= "  (0,"
            SqlIns &= "  '',"
            SqlIns &= "  '',"
            SqlIns &= "  CURRENT_TIMESTAMP,"
            SqlIns &= "'" & Login.Utente & "',"
            SqlIns &= "'" & Login.ApplicazioneDelTab & "',"
            ' DITTA gets the current company only when UsaDittaNuovo is on. Otherwise it is empty,
            ' which the company-filtered reads in this class also accept.
            SqlIns &= "'" & If(UsaDittaNuovo, Login.Azienda, "") & "',"
            SqlIns &= "  '',"
            SqlIns &= "  " & ChiaveMax & ","
            SqlIns &= "  " & ChiaveTicket & ","
            SqlIns &= "  " & OrdineMax & ","
            SqlIns &= "  '" & Utility.ValidateString(Conf.Nome, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  '" & Utility.ValidateString(Conf.CodiceConf, MatchType.AcceptAlsoEmpty) & "',"
            ' OBBLIGATORIO is stored as an integer through Utility.Convert_BooleanToInt.
            SqlIns &= "  " & Utility.Convert_BooleanToInt(Conf.Obbligatorio) & ","
            SqlIns &= "  '" & Utility.ValidateString(Conf.Descrizione, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  '" & Utility.ValidateString(Conf.TxtRichiesta, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  '" & Utility.ValidateString(DescVal, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  '" & Utility.ValidateString(Valore, MatchType.AcceptAlsoEmpty) & "');"

            Dim InsComm As New OdbcCommand(SqlIns, DBdata, DBdataTran)

            ' Any affected-row count other than one becomes an exception, so the catch block logs
            ' it and returns -1.
            If InsComm.ExecuteNonQuery <> 1 Then Throw New Exception()

            ' Returns the key computed before the insert, which callers can later pass to
            ' ModificaParametroAggTicket as ChiaveParam.
            Return ChiaveMax

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as the insert overloads, but copies an existing
    ''' ParametroAggiuntivoTicket, value and value description included, onto ticket ChiaveTicket.
    ''' </summary>
    Public Function CopiaParametroAggTicket(ChiaveTicket As Integer, Param As ParametroAggiuntivoTicket) As Integer
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Tran As OdbcTransaction = Nothing
            Dim q As Integer = CopiaParametroAggTicket(DBData, Tran, ChiaveTicket, Param)
            DBData.Close()
            Return q
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function CopiaParametroAggTicket(ByRef DBdata As OdbcConnection, ChiaveTicket As Integer, Param As ParametroAggiuntivoTicket) As Integer
        Dim LocalDB As New OdbcConnection(Login.DBString)
        Try
            LocalDB.Open()
            Return CopiaParametroAggTicket(DBdata, Nothing, ChiaveTicket, Param)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If LocalDB.State <> ConnectionState.Closed Then LocalDB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Working overload: writes a new dt_ticket_pa_gen row for ChiaveTicket from the fields held in
    ''' Param. The new row gets a fresh table-wide CHIAVE and the next ORDINE of the target ticket.
    ''' So a parameter placed 2nd on one ticket can land 5th when copied to a ticket that already
    ''' has four. Returns the new CHIAVE or -1.
    ''' </summary>
    Public Function CopiaParametroAggTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicket As Integer, Param As ParametroAggiuntivoTicket) As Integer

        Try

            Dim ChiaveMax As Integer = New OdbcCommand("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM dt_ticket_pa_gen", DBdata, DBdataTran).ExecuteScalar
            Dim OrdineMax As Integer = New OdbcCommand("SELECT COALESCE(MAX(ORDINE),0)+1 FROM dt_ticket_pa_gen WHERE CHIAVETICKET = " & ChiaveTicket, DBdata, DBdataTran).ExecuteScalar


            Dim SqlIns As String = " INSERT INTO dt_ticket_pa_gen (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETICKET,ORDINE,NOME,CODICECONF,OBBLIGATORIO,DESCRIZIONE,TXTRICHIESTA,DESCVAL,VALORE) VALUES"
            SqlIns &= "  (0,"
            SqlIns &= "  '',"
            SqlIns &= "  '',"
            SqlIns &= "  CURRENT_TIMESTAMP,"
            SqlIns &= "'" & Login.Utente & "',"
            SqlIns &= "'" & Login.ApplicazioneDelTab & "',"
            SqlIns &= "'" & If(UsaDittaNuovo, Login.Azienda, "") & "',"
            SqlIns &= "  '',"
            SqlIns &= "  " & ChiaveMax & ","
            SqlIns &= "  " & ChiaveTicket & ","
            SqlIns &= "  " & OrdineMax & ","
            SqlIns &= "  '" & Utility.ValidateString(Param.Nome, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  '" & Utility.ValidateString(Param.CodiceConf, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  " & Utility.Convert_BooleanToInt(Param.Obbligatorio) & ","
            SqlIns &= "  '" & Utility.ValidateString(Param.Descrizione, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  '" & Utility.ValidateString(Param.TxtRichiesta, MatchType.AcceptAlsoEmpty) & "',"
            ' Unlike the insert, value and description come from Param itself (DescValore, Valore)
            ' rather than from separate arguments.
            SqlIns &= "  '" & Utility.ValidateString(Param.DescValore, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "  '" & Utility.ValidateString(Param.Valore, MatchType.AcceptAlsoEmpty) & "');"

            Dim InsComm As New OdbcCommand(SqlIns, DBdata, DBdataTran)

            If InsComm.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return ChiaveMax

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Replaces the value of one stored ticket parameter, identified by its own CHIAVE, on a
    ''' self-opened company connection with no transaction. Returns ChiaveParam or -1.
    ''' </summary>
    Public Function ModificaParametroAggTicket(ChiaveParam As Integer, Valore As String) As Integer
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Tran As OdbcTransaction = Nothing
            Dim q As Integer = ModificaParametroAggTicket(DBData, Tran, ChiaveParam, Valore)
            DBData.Close()
            Return q
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ModificaParametroAggTicket(ByRef DBdata As OdbcConnection, ChiaveParam As Integer, Valore As String) As Integer
        Dim LocalDB As New OdbcConnection(Login.DBString)
        Try
            LocalDB.Open()
            Return ModificaParametroAggTicket(DBdata, Nothing, ChiaveParam, Valore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If LocalDB.State <> ConnectionState.Closed Then LocalDB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Working overload: reloads the parameter by key, re-parses Valore against its current
    ''' configuration, builds the display description and updates VALORE and DESCVAL in one
    ''' statement. The two extra connections, to the general and the company database, serve only
    ''' the description step. They are closed again in Finally whatever happens.
    ''' </summary>
    Public Function ModificaParametroAggTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveParam As Integer, Valore As String) As Integer
        Dim LocalDBGen As New OdbcConnection
        Dim LocalDBAzienda As New OdbcConnection
        Try
            LocalDBGen.ConnectionString = Login.DBString
            LocalDBAzienda.ConnectionString = Login.DBAziendaString
            Dim Param As ParametroAggiuntivoTicket = RecuperaParametroAggTicket(DBdata, DBdataTran, ChiaveParam)
            ' A non-positive Chiave from RecuperaParametroAggTicket means no row was found. That
            ' becomes an exception carrying the key, is logged, and the method returns -1.
            If Param.Chiave <= 0 Then Throw New Exception("er_RecuperaParametroAggModello_" & ChiaveParam)
            ' Valore is parsed against Param.Conf, so the same text can yield a different typed
            ' value if the configured type has changed.
            Dim NewVal As Object = FunzioniParametriAggiuntivi.ParseObject(Valore, Param.Conf, False)
            Dim DescVal As String = ""
            'ricontrollo la validita del valore, nel caso in cui il tipo del parametro sia cambiato nel frattempo
            LocalDBAzienda.Open()
            LocalDBGen.Open()

            Dim x As New FunzioniParametriAggiuntivi(Login)
            ' Stringify needs both the company and the general connection. Its result, with null
            ' or empty accepted, becomes DESCVAL, so the stored description is derived from the
            ' newly parsed value.
            DescVal = Utility.ValidateString(x.Stringify(LocalDBAzienda, LocalDBGen, Param.Conf, NewVal, UsaDittaNuovo, 2, False), MatchType.AcceptNullOrEmptyString)
            LocalDBGen.Close()
            LocalDBAzienda.Close()

            Dim SqlUpdate As String = " UPDATE dt_ticket_pa_gen SET"
            ' VALORE is stored in the form FunzioniParametriAggiuntivi.ToSql gives for the
            ' configured type, not as the raw text received.
            SqlUpdate &= "  VALORE = '" & Utility.ValidateString(FunzioniParametriAggiuntivi.ToSql(NewVal, Param.Conf.Tipo), MatchType.AcceptAlsoEmpty) & "',"
            SqlUpdate &= "  DESCVAL = '" & Utility.ValidateString(DescVal, MatchType.AcceptAlsoEmpty) & "'"
            SqlUpdate &= "  WHERE CHIAVE = " & ChiaveParam
            ' With UsaDittaNuovo on, a row belonging to another company matches nothing, and the
            ' zero-row result below then turns into -1.
            If UsaDittaNuovo Then SqlUpdate &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"


            Dim UpdComm As New OdbcCommand(SqlUpdate, DBdata, DBdataTran)
            ' Exactly one row must change. Zero (wrong key or company) or more than one is treated
            ' as failure.
            If UpdComm.ExecuteNonQuery <> 1 Then Throw New Exception()
            Return ChiaveParam
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If LocalDBGen.State <> ConnectionState.Closed Then LocalDBGen.Close()
            If LocalDBAzienda.State <> ConnectionState.Closed Then LocalDBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the extra parameters of one ticket on a self-opened company connection. Returns
    ''' Nothing on failure, or an empty list if the ticket has none.
    ''' </summary>
    Public Function RecuperaListaParametriAggGenTicket(ChiaveTicket As Integer) As List(Of ParametroAggiuntivoTicket)
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Tran As OdbcTransaction = Nothing
            Dim q As List(Of ParametroAggiuntivoTicket) = RecuperaListaParametriAggGenTicket(DBData, Tran, ChiaveTicket)
            DBData.Close()
            Return q
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaParametriAggGenTicket(ByRef DBdata As OdbcConnection, ChiaveTicket As Integer) As List(Of ParametroAggiuntivoTicket)

        Try

            Return RecuperaListaParametriAggGenTicket(DBdata, Nothing, ChiaveTicket)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Working overload: reads the ticket's rows in ORDINE order and builds each object from its
    ''' row. It then attaches the configuration found by CODICECONF through a
    ''' FunzioniParametriAggiuntivi set up with NomeTabPAGenerici, using the caller's connection and
    ''' transaction.
    ''' </summary>
    Public Function RecuperaListaParametriAggGenTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicket As Integer) As List(Of ParametroAggiuntivoTicket)

        Try

            Dim SqlStmt As String = "SELECT * FROM dt_ticket_pa_gen WHERE CHIAVETICKET=" & ChiaveTicket
            If UsaDittaNuovo Then SqlStmt &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SqlStmt &= " ORDER BY ORDINE ASC"

            Dim Riga As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SqlStmt)
            Dim ListaParam As New List(Of ParametroAggiuntivoTicket)
            Dim Fun As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)
            While Riga.MoveNext
                Dim ParamNew As ParametroAggiuntivoTicket = RiempiStrutturaParametroAggiuntivoTicket(Riga)
                ParamNew.Conf = Fun.RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, Nothing, Riga.Current("CODICECONF"), True)
                ' A configuration with a blank Campo means the code was not found. One such row
                ' aborts the whole call, which returns Nothing rather than a partial list.
                If String.IsNullOrWhiteSpace(ParamNew.Conf.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & Riga.Current("CODICECONF"))
                ' The configuration is overridden with this ticket row's own OBBLIGATORIO and
                ' NOME. Each returned Conf therefore describes the parameter as saved on the
                ' ticket, not as originally configured.
                ParamNew.Conf.Obbligatorio = ParamNew.Obbligatorio
                ParamNew.Conf.Campo = ParamNew.Nome
                ListaParam.Add(ParamNew)
            End While

            Return ListaParam

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Adds an available parameter to ticket model ChiaveModello in an_ticket_save_pa_disp, on a
    ''' self-opened company connection with no transaction. Ordine and ValoreCustom are optional.
    ''' Returns the new CHIAVE or -1.
    ''' </summary>
    Public Function InserisciParametroAggModello(ChiaveModello As Integer, CodiceConf As String, Nome As String, Obbligatorio As Boolean,
                                                 Descrizione As String, Prompt As String, Mantieni As Boolean,
                                                 Optional Ordine As Integer? = Nothing, Optional ValoreCustom As String = Nothing) As Integer
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Tran As OdbcTransaction = Nothing
            Dim q As Integer = InserisciParametroAggModello(DBData, Tran, ChiaveModello, CodiceConf, Nome, Obbligatorio, Descrizione, Prompt, Mantieni, Ordine, ValoreCustom)
            DBData.Close()
            Return q
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function InserisciParametroAggModello(ByRef DBdata As OdbcConnection, ChiaveModello As Integer, CodiceConf As String, Nome As String, Obbligatorio As Boolean,
                                                 Descrizione As String, Prompt As String, Mantieni As Boolean,
                                                 Optional Ordine As Integer? = Nothing, Optional ValoreCustom As String = Nothing) As Integer
        Try

            ' Caller-connection variant: forwards everything with a Nothing transaction.
            Return InserisciParametroAggModello(DBdata, Nothing, ChiaveModello, CodiceConf, Nome, Obbligatorio, Descrizione, Prompt, Mantieni, Ordine, ValoreCustom)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Working overload: checks that CodiceConf exists in the generic configuration, then inserts
    ''' the model row. The new row gets a table-wide MAX+1 key and an empty EREDITATODA, and
    ''' Mantieni and the custom value are stored as given.
    ''' </summary>
    Public Function InserisciParametroAggModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveModello As Integer, CodiceConf As String, Nome As String, Obbligatorio As Boolean,
                                                 Descrizione As String, Prompt As String, Mantieni As Boolean,
                                                 Optional Ordine As Integer? = Nothing, Optional ValoreCustom As String = Nothing) As Integer
        Try

            Dim ChiaveMax As Integer = New OdbcCommand("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM an_ticket_save_pa_disp", DBdata, DBdataTran).ExecuteScalar
            ' An explicit Ordine is used as is, even if another row of the same model already has
            ' it. Otherwise it becomes that model's MAX(ORDINE)+1, for example 1 for a model with
            ' no parameters yet.
            If Not Ordine.HasValue Then Ordine = CInt(New OdbcCommand("SELECT COALESCE(MAX(ORDINE),0)+1 FROM an_ticket_save_pa_disp WHERE CHIAVEMODELLO = " & ChiaveModello, DBdata, DBdataTran).ExecuteScalar)

            Dim x As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)
            ' The lookup runs without the caller's connection or transaction. A blank Campo means
            ' the code is unknown, and the method aborts with -1 before inserting anything.
            Dim ConfOrig As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg = x.RecuperaConfigurazioneParametroAgg("", CodiceConf, True)
            If String.IsNullOrWhiteSpace(ConfOrig.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & CodiceConf)

            Dim TipoLista As Integer = 0
            Dim IsLista As Boolean = Integer.TryParse(ConfOrig.ValoreAgg, TipoLista) AndAlso TipoLista > 1

            Dim SqlIns As String = "INSERT INTO an_ticket_save_pa_disp (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEMODELLO,CHIAVE,ORDINE,CODICECONF,OBBLIGATORIO,DESCRIZIONE,TXTRICHIESTA,MANTIENI,EREDITATODA,VALORECUSTOM,NOME) VALUES "
            SqlIns &= "(0,"
            SqlIns &= "'',"
            SqlIns &= "'',"
            SqlIns &= "CURRENT_TIMESTAMP,"
            SqlIns &= "'" & Login.Utente & "',"
            SqlIns &= "'" & Login.ApplicazioneDelTab & "',"
            SqlIns &= "'" & If(UsaDittaNuovo, Login.Azienda, "") & "',"
            SqlIns &= "'',"
            ' CHIAVEMODELLO comes before CHIAVE in this column list, so the model key is appended
            ' first.
            SqlIns &= ChiaveModello & ","
            SqlIns &= ChiaveMax & ","
            SqlIns &= Ordine.Value & ","
            SqlIns &= "'" & Utility.ValidateString(CodiceConf, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= Utility.Convert_BooleanToInt(Obbligatorio) & ","
            SqlIns &= "'" & Utility.ValidateString(Descrizione, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= "'" & Utility.ValidateString(Prompt, MatchType.AcceptAlsoEmpty) & "',"
            SqlIns &= Utility.Convert_BooleanToInt(Mantieni) & ","
            SqlIns &= "'',"
            ' ValoreCustom skips Utility.ValidateString. Nothing becomes an empty string and
            ' single quotes are doubled so the text survives as a SQL literal: a'b is written as
            ' 'a''b'.
            SqlIns &= "'" & If(ValoreCustom, "").Replace("'", "''") & "',"
            SqlIns &= "'" & Utility.ValidateString(Nome, MatchType.AcceptAlsoEmpty) & "');"

            Dim InsComm As New OdbcCommand(SqlIns, DBdata, DBdataTran)

            If InsComm.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return ChiaveMax

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Passes all settings, including Annullato and the EreditatoDa key list, to the overload that
    ''' takes a transaction, on a self-opened company connection with a Nothing transaction. Returns
    ''' that overload's result, or -1 if opening or the call fails.
    ''' </summary>
    Public Function ModificaParametroAggModello(ChiaveModello As Integer, CodiceConf As String, Obbligatorio As Boolean,
                                                Descrizione As String, Prompt As String, Mantieni As Boolean, Ordine As Integer, ValoreCustom As String, Annullato As Boolean,
                                                EreditatoDa As List(Of Integer)) As Integer
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Tran As OdbcTransaction = Nothing
            Dim q As Integer = ModificaParametroAggModello(DBData, Tran, ChiaveModello, CodiceConf, Obbligatorio, Descrizione, Prompt, Mantieni, Ordine, ValoreCustom, Annullato, EreditatoDa)
            DBData.Close()
            Return q
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Caller-connection variant: forwards with a Nothing transaction, and any exception escaping
    ''' the call is logged and gives -1.
    ''' </summary>
    Public Function ModificaParametroAggModello(ByRef DBdata As OdbcConnection, ChiaveModello As Integer, CodiceConf As String, Obbligatorio As Boolean,
                                                Descrizione As String, Prompt As String, Mantieni As Boolean, Ordine As Integer, ValoreCustom As String, Annullato As Boolean,
                                                EreditatoDa As List(Of Integer)) As Integer
        Try

            Return ModificaParametroAggModello(DBdata, Nothing, ChiaveModello, CodiceConf, Obbligatorio, Descrizione, Prompt, Mantieni, Ordine, ValoreCustom, Annullato, EreditatoDa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
End Class

End Namespace 'GarnoTec
