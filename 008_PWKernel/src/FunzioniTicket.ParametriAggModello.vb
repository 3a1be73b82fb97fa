' Reads the configurations and stored values of additional parameters for tickets and ticket
' models from the company database. Each lookup has three overloads. One opens its own ODBC
' connection from Login.DBAziendaString. One takes an open connection and passes Nothing as the
' transaction. The third takes both and does the work, so callers already inside a transaction can
' reuse it. The working overloads filter on empty STATO and, when UsaDittaNuovo is set, on DITTA
' being empty or equal to Login.Azienda. They load each row's configuration through
' FunzioniParametriAggiuntivi.RecuperaConfigurazioneParametroAgg and overwrite its Obbligatorio
' and Campo with the row's own values. Exceptions are logged with Utility.LogRecord and turned
' into a Nothing or Errore result, so callers must check the return value rather than catch.
Imports System.Data.Odbc

Partial Public Class FunzioniTicket

#Region "New parametri aggiuntivi - modelli tipi fissi"
    ''' <summary>
    ''' Opens a private connection, delegates with no transaction, and closes the connection before
    ''' returning. The caller only sees the configuration or Nothing.
    ''' </summary>
    Public Function RecuperaConfParametroAggModelloTipoFisso(ByVal Tipo As TipoPASpecial) As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Conf As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
            Conf = RecuperaConfParametroAggModelloTipoFisso(DBData, Nothing, Tipo)

            DBData.Close()

            Return Conf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both the success and failure paths. It only closes the connection when an
            ' exception skipped the explicit Close above, so the connection is not left open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller reuse an already open connection outside any transaction. The caller keeps
    ''' ownership and must close it.
    ''' </summary>
    Public Function RecuperaConfParametroAggModelloTipoFisso(ByRef DBdata As OdbcConnection, ByVal Tipo As TipoPASpecial) As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
        Try
            Return RecuperaConfParametroAggModelloTipoFisso(DBdata, Nothing, Tipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves a fixed parameter type to a configuration in two steps. First it finds the
    ''' configuration code stored in CAMPO of dt_ticket_pa for the row whose VALOREAGG equals Tipo.
    ''' Then it loads that configuration by code.
    ''' </summary>
    Public Function RecuperaConfParametroAggModelloTipoFisso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tipo As TipoPASpecial) As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
        Try
            ' Tipo is concatenated straight into the SQL text. Rows with a non-empty STATO are
            ' excluded.
            Dim SQL As String = "SELECT CAMPO FROM dt_ticket_pa WHERE VALOREAGG= '" & Tipo & "' AND (STATO IS NULL OR STATO = '') "
            If UsaDittaNuovo Then SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' ExecuteScalar reads only the first row. With this ordering, when several active rows
            ' share the same VALOREAGG, the one with the lowest ORDINE supplies the code.
            SQL &= " ORDER BY ORDINE ASC"
            ' When no row matches, ExecuteScalar yields Nothing and CodiceConf stays Nothing.
            Dim CodiceConf As String = CType(New Odbc.OdbcCommand(SQL, DBdata, DBdataTran).ExecuteScalar, String)
            ' A missing or blank code returns Nothing directly, without logging. An unconfigured
            ' type is therefore silent, while a broken configuration is logged below.
            If String.IsNullOrWhiteSpace(CodiceConf) Then
                Return Nothing
            End If

            Dim Conf As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
            ' The configuration is loaded inside the same connection and transaction.
            ' UsaDittaNuovo is passed on, so the company filter matches the one used in the query
            ' above.
            Conf = New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici).RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", CodiceConf, UsaDittaNuovo)
            ' An empty Campo means the code pointed to no usable configuration. The exception is
            ' caught below and logged with the code in its message, and the caller gets Nothing.
            If Conf.Campo = "" Then Throw New Exception("RecuperaConfigurazioneParametroAgg_" & CodiceConf)

            Return Conf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection-owning pattern as the fixed-type lookup, but keyed directly by configuration
    ''' code.
    ''' </summary>
    Public Function RecuperaConfParametroAggModelloDaCodice(ByVal Codice As String) As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Conf As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
            Conf = RecuperaConfParametroAggModelloDaCodice(DBData, Nothing, Codice)

            DBData.Close()

            Return Conf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaConfParametroAggModelloDaCodice(ByRef DBdata As OdbcConnection, ByVal Codice As String) As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
        Try
            Return RecuperaConfParametroAggModelloDaCodice(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Skips the dt_ticket_pa step and loads the configuration for Codice directly. A configuration
    ''' without Campo is logged and returned as Nothing.
    ''' </summary>
    Public Function RecuperaConfParametroAggModelloDaCodice(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
        Try
            Dim Conf As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
            Conf = New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici).RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", Codice, UsaDittaNuovo)
            If Conf.Campo = "" Then Throw New Exception("RecuperaConfigurazioneParametroAgg_" & Codice)

            Return Conf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "New parametri aggiuntivi"
    ''' <summary>
    ''' Opens a connection just for this lookup. It returns the parameter, Nothing when no row
    ''' matches, or Nothing after logging an error.
    ''' </summary>
    Public Function RecuperaParametroAggTicket(ByVal ChiaveParam As Integer) As ParametroAggiuntivoTicket
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Param As ParametroAggiuntivoTicket
            Param = RecuperaParametroAggTicket(DBData, Nothing, ChiaveParam)

            DBData.Close()

            Return Param
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaParametroAggTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveParam As Integer) As ParametroAggiuntivoTicket
        Try
            Return RecuperaParametroAggTicket(DBdata, Nothing, ChiaveParam)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one ticket parameter row from dt_ticket_pa_gen by its key CHIAVE and attaches its
    ''' configuration. Only the first row read is used.
    ''' </summary>
    Public Function RecuperaParametroAggTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveParam As Integer) As ParametroAggiuntivoTicket
        Try
            ' ChiaveParam is an Integer, so the concatenation produces a numeric literal with no
            ' quotes.
            Dim SQL As String = "SELECT * FROM dt_ticket_pa_gen WHERE CHIAVE=" & ChiaveParam & " AND (STATO IS NULL OR STATO = '') "
            If UsaDittaNuovo Then SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQL &= " ORDER BY ORDINE ASC"

            Dim objReader As IEnumerator(Of DataRow)
            objReader = Utility.GetIEnumerator(DBdata, DBdataTran, SQL, Nothing)

            ' Stays Nothing when no active row has this key. That case is returned without
            ' logging, unlike a missing configuration.
            Dim Param As ParametroAggiuntivoTicket = Nothing

            If objReader.MoveNext Then
                Param = RiempiStrutturaParametroAggiuntivoTicket(objReader)

                Dim FunzioniPa As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)
                ' The configuration code comes from the row's CODICECONF column. Here the company
                ' flag is passed as True rather than UsaDittaNuovo.
                Param.Conf = FunzioniPa.RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", objReader.Current("CODICECONF"), True)
                If String.IsNullOrWhiteSpace(Param.Conf.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & objReader.Current("CODICECONF"))
                ' The row's own mandatory flag and name replace the configuration's values. A
                ' configuration reached through several parameters therefore carries the name and
                ' flag of the parameter that loaded it.
                Param.Conf.Obbligatorio = Param.Obbligatorio
                Param.Conf.Campo = Param.Nome
            End If

            Return Param
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Wrapper that opens and closes its own connection. On an exception it logs and returns
    ''' Nothing instead of stResult.Errore.
    ''' </summary>
    Public Function RecuperaParametroAggAlberoTicketDaConf(ByVal ChiaveTicket As Integer, ByVal CodiceConf As String, ByRef Parametro As ParametroAggiuntivoTicket) As TelnoVan.TelnoVan.stResult
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Ris = RecuperaParametroAggAlberoTicketDaConf(DBData, Nothing, ChiaveTicket, CodiceConf, Parametro)

            DBData.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaParametroAggAlberoTicketDaConf(ByRef DBdata As OdbcConnection, ByVal ChiaveTicket As Integer, ByVal CodiceConf As String, ByRef Parametro As ParametroAggiuntivoTicket) As TelnoVan.TelnoVan.stResult
        Try
            Return RecuperaParametroAggAlberoTicketDaConf(DBdata, Nothing, ChiaveTicket, CodiceConf, Parametro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks for the parameter with configuration code CodiceConf on a ticket and, failing that, on
    ''' its chain of origin tickets. For example, if ticket 30 has TicketOrigine 12 and ticket 12
    ''' has TicketOrigine 0: no row on 30 makes it recurse on 12. A row on 12 returns Found with
    ''' Parametro filled; no row there returns NotFound.
    ''' </summary>
    Public Function RecuperaParametroAggAlberoTicketDaConf(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal CodiceConf As String, ByRef Parametro As ParametroAggiuntivoTicket) As TelnoVan.TelnoVan.stResult
        Try
            ' Cleared on entry so that NotFound and Errore results leave Parametro as Nothing.
            ' Each recursive call clears it again.
            Parametro = Nothing

            ' The ditta and stato conditions come from Utility.SQL_DittaStato. CodiceConf is
            ' passed through Utility.ValidateString with the SQL match type before being embedded
            ' in quotes.
            Dim SQL As String = "SELECT * FROM dt_ticket_pa_gen WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND CHIAVETICKET = " & ChiaveTicket & " AND CODICECONF = '" & Utility.ValidateString(CodiceConf, TelnoVan.TelnoVan.MatchType.SQL) & "' ORDER BY ORDINE ASC"

            Dim objReader As IEnumerator(Of DataRow)
            objReader = Utility.GetIEnumerator(DBdata, DBdataTran, SQL, Nothing)

            ' Only the first row in ORDINE order is used when the ticket has several rows for the
            ' same configuration code.
            If objReader.MoveNext Then
                Dim FunzioniPa As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)
                ' The configuration is loaded before the row is copied into the structure. If it
                ' has no Campo, the exception below ends the search with Errore rather than trying
                ' the origin ticket.
                Dim Conf = FunzioniPa.RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", CodiceConf, True)
                If String.IsNullOrWhiteSpace(Conf.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & CodiceConf)

                Dim Param As ParametroAggiuntivoTicket
                Param = RiempiStrutturaParametroAggiuntivoTicket(objReader)
                ' Same override as the single-parameter lookup: Obbligatorio and Campo come from
                ' the ticket's own row.
                Param.Conf = Conf
                Param.Conf.Obbligatorio = Param.Obbligatorio
                Param.Conf.Campo = Param.Nome

                Parametro = Param

                Return TelnoVan.TelnoVan.stResult.Found
            End If

            ' Reached only when this ticket has no matching row. The ticket is read to find where
            ' it originated.
            Dim Ticket = RecuperaTicket(DBdata, DBdataTran, ChiaveTicket)
            ' A key below 1 means the ticket could not be loaded. That is treated as an error, not
            ' as the end of the chain.
            If Ticket.Chiave < 1 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)
            ' A ticket with no origin ends the search. The parameter is absent from the whole
            ' chain.
            If Ticket.TicketOrigine < 1 Then Return TelnoVan.TelnoVan.stResult.NotFound

            ' Recurses on the same connection and transaction, one level per origin ticket. The
            ' first ticket up the chain that has the code wins.
            Return RecuperaParametroAggAlberoTicketDaConf(DBdata, DBdataTran, Ticket.TicketOrigine, CodiceConf, Parametro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function


    ''' <summary>
    ''' Connection-owning wrapper for the model parameter list. It returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaParametriAggModello(ByVal ChiaveModello As Integer, ByVal Obsoleti As Boolean) As List(Of ParametroAggiuntivoTicketSave)
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim ListaPa As List(Of ParametroAggiuntivoTicketSave)
            ListaPa = RecuperaListaParametriAggModello(DBData, Nothing, ChiaveModello, Obsoleti)

            DBData.Close()

            Return ListaPa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaParametriAggModello(ByRef DBdata As OdbcConnection, ByVal ChiaveModello As Integer, ByVal Obsoleti As Boolean) As List(Of ParametroAggiuntivoTicketSave)
        Try
            Return RecuperaListaParametriAggModello(DBdata, Nothing, ChiaveModello, Obsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the list of parameters available for one model from an_ticket_save_pa_disp, each with
    ''' its configuration attached, in ORDINE order.
    ''' </summary>
    Public Function RecuperaListaParametriAggModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveModello As Integer, ByVal Obsoleti As Boolean) As List(Of ParametroAggiuntivoTicketSave)
        Try
            Dim SQL As String

            SQL = "SELECT * FROM an_ticket_save_pa_disp WHERE CHIAVEMODELLO=" & ChiaveModello
            ' With Obsoleti set, the STATO filter is omitted, so rows with a non-empty STATO are
            ' included too. The company filter still applies.
            If Obsoleti = False Then
                SQL &= " AND (STATO IS NULL OR STATO = '') "
            End If
            If UsaDittaNuovo Then
                SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            SQL &= " ORDER BY ORDINE ASC"

            Dim objReader As IEnumerator(Of DataRow)
            objReader = Utility.GetIEnumerator(DBdata, DBdataTran, SQL, Nothing)

            ' Returned empty when the model has no rows. This is distinct from the Nothing
            ' returned on error.
            Dim Lista As New List(Of ParametroAggiuntivoTicketSave)

            ' One helper instance is shared by every row of the loop.
            Dim FunzioniPa As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)

            While objReader.MoveNext
                Dim Pars = RiempiStrutturaParametroAggiuntivoTicketSave(objReader)
                ' One configuration query per row. A single row whose configuration lacks Campo
                ' throws, and the whole list is discarded in favour of Nothing.
                Pars.Conf = FunzioniPa.RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", objReader.Current("CODICECONF"), True)
                If String.IsNullOrWhiteSpace(Pars.Conf.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & objReader.Current("CODICECONF"))
                ' Each entry keeps the configuration but takes its mandatory flag and name from
                ' its own row.
                Pars.Conf.Obbligatorio = Pars.Obbligatorio
                Pars.Conf.Campo = Pars.Nome
                Lista.Add(Pars)
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Connection-owning wrapper for the parameters inherited from a model's ancestors.
    ''' </summary>
    Public Function RecuperaListaParametriAggPadriModello(ByVal ChiaveModello As Integer) As List(Of ParametroAggiuntivoTicketSave)
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim ListaPa As List(Of ParametroAggiuntivoTicketSave)
            ListaPa = RecuperaListaParametriAggPadriModello(DBData, Nothing, ChiaveModello)

            DBData.Close()

            Return ListaPa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaParametriAggPadriModello(ByRef DBdata As OdbcConnection, ByVal ChiaveModello As Integer) As List(Of ParametroAggiuntivoTicketSave)
        Try
            Return RecuperaListaParametriAggPadriModello(DBdata, Nothing, ChiaveModello)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the parameters defined on the models above ChiaveModello. It prefixes a CTE named
    ''' T, built by CreaSQL_CTE_AlberoTicketAscendente over dt_ticket_save, to a SELECT that keeps
    ''' only rows whose CHIAVEMODELLO is in T.
    ''' </summary>
    Public Function RecuperaListaParametriAggPadriModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveModello As Integer) As List(Of ParametroAggiuntivoTicketSave)
        Try
            Dim SQL As String = CreaSQL_CTE_AlberoTicketAscendente(ChiaveModello, "dt_ticket_save", False, "T") & _
                                "SELECT * FROM an_ticket_save_pa_disp WHERE CHIAVEMODELLO IN (SELECT CHIAVE FROM T) AND CHIAVEMODELLO <> " & ChiaveModello & " AND (STATO IS NULL OR STATO = '') "
            If UsaDittaNuovo Then
                SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            ' Sorting by model key first keeps each model's parameters together, each group in
            ' ORDINE order.
            SQL &= " ORDER BY CHIAVEMODELLO,ORDINE ASC"

            Dim objReader As IEnumerator(Of DataRow)
            objReader = Utility.GetIEnumerator(DBdata, DBdataTran, SQL, Nothing)

            Dim Lista As New List(Of ParametroAggiuntivoTicketSave)

            Dim FunzioniPa As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)

            ' Same per-row configuration loading as the single-model list. Any row without a
            ' usable configuration turns the whole result into Nothing.
            While objReader.MoveNext
                Dim Pars = RiempiStrutturaParametroAggiuntivoTicketSave(objReader)
                Pars.Conf = FunzioniPa.RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", objReader.Current("CODICECONF"), True)
                If String.IsNullOrWhiteSpace(Pars.Conf.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & objReader.Current("CODICECONF"))
                Pars.Conf.Obbligatorio = Pars.Obbligatorio
                Pars.Conf.Campo = Pars.Nome
                Lista.Add(Pars)
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Connection-owning wrapper for the parameters of a model's descendant tree.
    ''' </summary>
    Public Function RecuperaListaParametriAggAlberoModello(ByVal ChiaveModello As Integer) As List(Of ParametroAggiuntivoTicketSave)
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim ListaPa As List(Of ParametroAggiuntivoTicketSave)
            ListaPa = RecuperaListaParametriAggAlberoModello(DBData, Nothing, ChiaveModello)

            DBData.Close()

            Return ListaPa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaParametriAggAlberoModello(ByRef DBdata As OdbcConnection, ByVal ChiaveModello As Integer) As List(Of ParametroAggiuntivoTicketSave)
        Try
            Return RecuperaListaParametriAggAlberoModello(DBdata, Nothing, ChiaveModello)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the ancestor query, but the CTE T comes from CreaSQL_CTE_AlberoTicketDiscendente. No
    ''' condition excludes ChiaveModello here, so its rows are returned whenever T contains it.
    ''' </summary>
    Public Function RecuperaListaParametriAggAlberoModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveModello As Integer) As List(Of ParametroAggiuntivoTicketSave)
        Try
            Dim SQL As String = CreaSQL_CTE_AlberoTicketDiscendente(ChiaveModello, "dt_ticket_save", False, "T") & _
                                "SELECT * FROM an_ticket_save_pa_disp WHERE CHIAVEMODELLO IN (SELECT CHIAVE FROM T) AND (STATO IS NULL OR STATO = '') "
            If UsaDittaNuovo Then
                SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            ' Rows are grouped by model key and ordered by ORDINE within each model.
            SQL &= " ORDER BY CHIAVEMODELLO,ORDINE ASC"

            Dim objReader As IEnumerator(Of DataRow)
            objReader = Utility.GetIEnumerator(DBdata, DBdataTran, SQL, Nothing)

            Dim Lista As New List(Of ParametroAggiuntivoTicketSave)

            Dim FunzioniPa As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)

            ' Each row gets its configuration and row-level overrides. A missing configuration
            ' aborts the list with Nothing after logging.
            While objReader.MoveNext
                Dim Pars = RiempiStrutturaParametroAggiuntivoTicketSave(objReader)
                Pars.Conf = FunzioniPa.RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", objReader.Current("CODICECONF"), True)
                If String.IsNullOrWhiteSpace(Pars.Conf.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & objReader.Current("CODICECONF"))
                Pars.Conf.Obbligatorio = Pars.Obbligatorio
                Pars.Conf.Campo = Pars.Nome
                Lista.Add(Pars)
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
