' Turns query rows into ticket-template and additional-parameter structures, and loads templates
' and single parameter definitions from the company database. Each loader has three overloads: one
' opens and closes its own ODBC connection, one reuses a caller's connection, and one also takes a
' transaction and does the actual work, the other two delegating to it. When UsaDittaNuovo is set,
' queries keep only rows for the current company or rows with no company. Every method logs
' exceptions with Utility.LogRecord and returns Nothing instead of throwing, so callers must test
' the result.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

    '--------------------------------------------------------------------------------------------------
    '--- Recupera ticket dalla struttura dei dati ricevuti             
    '--------------------------------------------------------------------------------------------------
    Public Function RiempiStrutturaTicketSave(RigheDati As IEnumerator) As TicketSave
        ' Reads the row the caller's enumerator is already positioned on, so MoveNext must have
        ' returned True first. Current is indexed late-bound by column name, so a missing column
        ' or a value that cannot convert to its property throws. That exception is caught below
        ' and the whole ticket becomes Nothing.
        Try
            Dim Ritorno As New TicketSave
            Ritorno.InUse = RigheDati.Current("INUSE")
            Ritorno.UserInUse = RigheDati.Current("USERINUSE")
            Ritorno.Chiave = RigheDati.Current("CHIAVE")
            Ritorno.Stato = RigheDati.Current("STATO")
            Ritorno.Numero = RigheDati.Current("NUMERO")
            ' STATOTICKET is converted to String before being handed to StatiTicket, so the stored
            ' text value selects the state whatever the column's database type.
            Ritorno.StatoTicket = StatiTicket(CType(RigheDati.Current("STATOTICKET"), String))
            Ritorno.Priorita = RigheDati.Current("PRIORITA")
            Ritorno.Argomento = RigheDati.Current("ARGOMENTO")
            Ritorno.Tipo = RigheDati.Current("TIPO")
            Ritorno.Oggetto = RigheDati.Current("OGGETTO")
            Ritorno.Descrizione = RigheDati.Current("DESCRIZIONE")
            ' DATAIMMISSIONE is the only column checked for DBNull here; when it is null the
            ' property keeps whatever value New TicketSave gave it.
            If RigheDati.Current("DATAIMMISSIONE") IsNot DBNull.Value Then Ritorno.DataImmissione = RigheDati.Current("DATAIMMISSIONE")
            Ritorno.UtenteImmissione = RigheDati.Current("UTENTEIMMISSIONE")
            Ritorno.UtenteAssegnato = RigheDati.Current("UTENTEASSEGNATO")
            Ritorno.UtentiCoinvolti = RigheDati.Current("UTENTICOINVOLTI")
            Ritorno.GruppoAssegnato = RigheDati.Current("GRUPPOASSEGNATO")
            Ritorno.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            Ritorno.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Ritorno.Impianto = RigheDati.Current("IMPIANTO")
            Ritorno.AzionePreventiva = RigheDati.Current("AZIONEPREVENTIVA")
            Ritorno.UserAzPrev = RigheDati.Current("USERAZPREV")
            Ritorno.DataAzPrevPrev = RigheDati.Current("DATAAZPREVPREV")
            Ritorno.DataAzPrevAtt = RigheDati.Current("DATAAZPREVATT")
            Ritorno.DataAzPrevVer = RigheDati.Current("DATAAZPREVVER")
            Ritorno.AzioneCorrettiva = RigheDati.Current("AZIONECORRETTIVA")
            Ritorno.UserAzCor = RigheDati.Current("USERAZCOR")
            Ritorno.DataAzCorPrev = RigheDati.Current("DATAAZCORPREV")
            Ritorno.DataAzCorAtt = RigheDati.Current("DATAAZCORATT")
            Ritorno.DataAzCorVer = RigheDati.Current("DATAAZCORVER")
            Ritorno.Reparto = RigheDati.Current("REPARTO")
            Ritorno.TicketOrigine = RigheDati.Current("TICKETORIGINE")
            Ritorno.Approvato = RigheDati.Current("APPROVATO")
            Ritorno.DataFinePrevista = RigheDati.Current("DATAFINEPREVISTA")
            Ritorno.DataInizioPrevista = RigheDati.Current("DATAINIZIOPREVISTA")
            Ritorno.OrdineCompletamento = RigheDati.Current("ORDINECOMPLETAMENTO")
            Ritorno.CodColorePers = RigheDati.Current("CODCOLOREPERS")
            Ritorno.CodIconaArgomentoPers = RigheDati.Current("CODICONAARGOMENTOPERS")
            Ritorno.CodIconaTipologiaPers = RigheDati.Current("CODICONATIPOLOGIAPERS")
            Ritorno.KTicketOrigineCopia = RigheDati.Current("KTICKETORIGINECOPIA")
            Ritorno.VersioneCopia = RigheDati.Current("VERSIONECOPIA")
            Ritorno.ListaGGLavorativiConfAlert = RigheDati.Current("LISTAGGLAVORATIVICONFALERT")
            Ritorno.Ricorsivo = RigheDati.Current("RICORSIVO")
            Ritorno.Avanzamento = RigheDati.Current("AVANZAMENTO")
            Ritorno.OreTeoriche = RigheDati.Current("ORETEORICHE")
            Ritorno.DittaOrigine = RigheDati.Current("DITTAORIGINE")
            Ritorno.Condiviso = RigheDati.Current("CONDIVISO")
            Ritorno.UtentiCondivisi = RigheDati.Current("UTENTICONDIVISI")
            Ritorno.Milestone = RigheDati.Current("MILESTONE")
            Ritorno.TipoAvanzamento = RigheDati.Current("TIPOAVANZAMENTO")
            Ritorno.ConteggioOreManuale = RigheDati.Current("CONTEGGIOOREMANUALE")
            Ritorno.DescrizioneModello = RigheDati.Current("DESCRIZIONEMODELLO")
            Ritorno.ChiaveTicketPerSottoTask = RigheDati.Current("CHIAVETICKETPERSOTTOTASK")
            ' Runs after every fixed column is set and receives the whole current row, so it can
            ' add parameter data to the already filled Ritorno.
            LeggiCnsParametroAgg(Ritorno, RigheDati.Current)
            Return Ritorno
        Catch ex As Exception
            ' RecuperaModelloTicket assigns this Nothing to its own result, so a mapping failure
            ' surfaces to its caller as Nothing as well.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Recupera un parametro aggiuntivo dalla struttura dei dati ricevuti (da salvare)
    '--------------------------------------------------------------------------------------------------
    Private Function RiempiStrutturaParametroAggiuntivoTicketSave(RigheDati As IEnumerator) As ParametroAggiuntivoTicketSave
        Try
            Dim Ritorno As New ParametroAggiuntivoTicketSave
            Ritorno.Nome = RigheDati.Current("NOME")
            Ritorno.Ordine = RigheDati.Current("ORDINE")
            ' Any non-empty STATO text marks the parameter as cancelled; a DBNull STATO turns into
            ' an empty string through ToString and counts as active.
            Ritorno.Annullato = (RigheDati.Current("STATO").ToString <> "")
            Ritorno.Chiave = RigheDati.Current("CHIAVE")
            Ritorno.ChiaveModello = RigheDati.Current("CHIAVEMODELLO")
            Ritorno.Obbligatorio = RigheDati.Current("OBBLIGATORIO")
            Ritorno.Descrizione = RigheDati.Current("DESCRIZIONE")
            Ritorno.TxtRichiesta = RigheDati.Current("TXTRICHIESTA")
            Ritorno.CodiceConf = RigheDati.Current("CODICECONF")
            ' The MANTIENI column fills the property named MantieniSuPrj.
            Ritorno.MantieniSuPrj = RigheDati.Current("MANTIENI")
            Ritorno.ValoreCustom = RigheDati.Current("VALORECUSTOM")
            ' EREDITATODA holds comma-separated integers, and blank pieces are skipped: "3,,7"
            ' gives {3, 7}, and DBNull or "" gives an empty list. A non-numeric piece makes
            ' Integer.Parse throw, so the whole parameter comes back as Nothing.
            Ritorno.EreditatoDa = (From S In RigheDati.Current("EREDITATODA").ToString.Split(","c) Where TelnoVan.Extensions.StringIsNotNullOrWhiteSpace(S) Select Integer.Parse(S)).ToList
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Recupera un parametro aggiuntivo dalla struttura dei dati ricevuti (su ticket)
    '--------------------------------------------------------------------------------------------------
    Private Function RiempiStrutturaParametroAggiuntivoTicket(RigheDati As IEnumerator) As ParametroAggiuntivoTicket
        Try
            Dim Ritorno As New ParametroAggiuntivoTicket
            Ritorno.Nome = RigheDati.Current("NOME")
            Ritorno.Ordine = RigheDati.Current("ORDINE")
            Ritorno.Chiave = RigheDati.Current("CHIAVE")
            ' For parameters attached to a ticket, ChiaveModello is filled from CHIAVETICKET,
            ' unlike the save variant, which reads CHIAVEMODELLO.
            Ritorno.ChiaveModello = RigheDati.Current("CHIAVETICKET")
            Ritorno.Obbligatorio = RigheDati.Current("OBBLIGATORIO")
            Ritorno.Descrizione = RigheDati.Current("DESCRIZIONE")
            Ritorno.TxtRichiesta = RigheDati.Current("TXTRICHIESTA")
            Ritorno.Valore = RigheDati.Current("VALORE")
            Ritorno.CodiceConf = RigheDati.Current("CODICECONF")
            Ritorno.DescValore = RigheDati.Current("DESCVAL")
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Restituisce i dati relativi al modello indicato.
    '--------------------------------------------------------------------------------------------------
    Public Function RecuperaModelloTicket(Chiave As Integer, RecuperaPA As Boolean) As TicketSave
        ' The connection is created before Try so that Finally can close it when an exception
        ' leaves it open.
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Ritorno As TicketSave
            ' Passes Nothing as the transaction, so the query runs outside any transaction.
            Ritorno = RecuperaModelloTicket(DBData, Nothing, Chiave, RecuperaPA)
            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs only when an exception skipped the explicit Close, because a closed connection
            ' fails this test.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Restituisce i dati relativi al modello indicato.
    '--------------------------------------------------------------------------------------------------
    Public Function RecuperaModelloTicket(ByRef DBdata As OdbcConnection, Chiave As Integer, RecuperaPA As Boolean) As TicketSave
        Try
            ' The caller owns DBdata: it must already be open, and it is neither opened nor closed
            ' here.
            Return RecuperaModelloTicket(DBdata, Nothing, Chiave, RecuperaPA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Restituisce i dati relativi al modello indicato.
    '--------------------------------------------------------------------------------------------------
    Public Function RecuperaModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, RecuperaPA As Boolean) As TicketSave
        Try
            ' Chiave is an Integer, so only digits enter the SQL; the company name below is the
            ' only text value, and its single quotes are doubled.
            Dim sSql As String = "SELECT * FROM dt_ticket_save WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then sSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSql, Nothing)
            ' If no row matches, the loop never runs and an empty TicketSave comes back rather
            ' than Nothing. A caller can tell "not found" from a failure only by inspecting the
            ' fields.
            Dim Ritorno As New TicketSave
            ' If several rows share the key, each one overwrites Ritorno, so the last row read
            ' wins and its parameters are reloaded on every pass.
            While RigheDati.MoveNext
                Ritorno = RiempiStrutturaTicketSave(RigheDati)
                If RecuperaPA Then
                    ' Parameters are read on the same connection and transaction, so they see the
                    ' same uncommitted data as the template row.
                    Ritorno.ParametriAgg = RecuperaListaParametriAggModello(DBdata, DBdataTran, Chiave, False)
                    ' A Nothing list counts as a failure; the exception is caught below, so the
                    ' whole template comes back as Nothing and only the log shows the key.
                    If Ritorno.ParametriAgg Is Nothing Then Throw New Exception("er_RecuperaListaParametriAggModello_" & Chiave)
                End If
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Restituisce la struttura dei dati riferita ad una configurazione.
    '--------------------------------------------------------------------------------------------------
    Public Function RecuperaParametroAggModello(ChiaveConf As Integer) As ParametroAggiuntivoTicketSave
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Ritorno As ParametroAggiuntivoTicketSave
            Ritorno = RecuperaParametroAggModello(DBData, Nothing, ChiaveConf)
            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection only when an exception skipped the explicit Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Restituisce la struttura dei dati riferita ad una configurazione.
    '--------------------------------------------------------------------------------------------------
    Public Function RecuperaParametroAggModello(ByRef DBdata As OdbcConnection, ChiaveConf As Integer) As ParametroAggiuntivoTicketSave
        Try
            ' Reuses the caller's open connection without a transaction and leaves it open.
            Return RecuperaParametroAggModello(DBdata, Nothing, ChiaveConf)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    '--- Restituisce la struttura dei dati riferita ad una configurazione.
    '--------------------------------------------------------------------------------------------------
    Public Function RecuperaParametroAggModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveConf As Integer) As ParametroAggiuntivoTicketSave
        Try
            ' Only rows with a null or empty STATO are selected, so the Annullato flag derived
            ' from STATO is always False for a parameter returned here.
            Dim sSql As String = "SELECT * FROM an_ticket_save_pa_disp WHERE CHIAVE=" & ChiaveConf & " AND (STATO IS NULL OR STATO = '') "
            If UsaDittaNuovo Then sSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            ' Sorting by ORDINE while reading only the first row means that, if several active
            ' rows share the key, the one with the lowest ORDINE is returned.
            sSql &= " ORDER BY ORDINE ASC"

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSql, Nothing)
            ' When no row is found, this empty structure is returned without a Conf, which differs
            ' from the Nothing returned on errors.
            Dim Ritorno As New ParametroAggiuntivoTicketSave
            If RigheDati.MoveNext Then
                Ritorno = RiempiStrutturaParametroAggiuntivoTicketSave(RigheDati)

                Dim FP As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)
                ' The configuration is looked up by the row's CODICECONF on the same connection
                ' and transaction as the parameter itself.
                Ritorno.Conf = FP.RecuperaConfigurazioneParametroAgg(DBdata, DBdataTran, "", CStr(RigheDati.Current("CODICECONF")), True)
                ' A configuration whose Campo is blank is treated as missing; throwing here makes
                ' the method log the error and return Nothing.
                If String.IsNullOrWhiteSpace(Ritorno.Conf.Campo) Then Throw New Exception("er_RecuperaConfigurazioneParametroAgg_" & NomeTabPAGenerici & "_" & RigheDati.Current("CODICECONF"))
                ' The parameter's own Obbligatorio and Nome override the configuration's values.
                ' The blank-Campo check must come first, because Campo is overwritten with Nome on
                ' the next line.
                Ritorno.Conf.Obbligatorio = Ritorno.Obbligatorio
                Ritorno.Conf.Campo = Ritorno.Nome
            End If
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
