' Reads, versions and creates ticket model rows in dt_ticket_save. Versions form a chain in which
' each copy stores its predecessor's key in KTICKETORIGINECOPIA.
' RecuperaProssimaVersioneModelloTicket takes one step along that chain, and
' RecuperaUltimaVersioneModelloTicket recurses until no further step exists. Each operation has an
' overload that opens its own connection (and, for writes, its own transaction) and delegates to
' an overload that takes the caller's connection and transaction. When UsaDittaNuovo is set, reads
' and inserts are scoped to Login.Azienda. Errors are logged through Utility.LogRecord and become
' a sentinel result (an empty TicketSave, -1 or the default DateTime), so callers must check what
' comes back.
Imports System.Globalization

Imports PWKernel.FunzioniCalendario
Imports PWKernel.FunzioniPianificazioneRisorse
Imports PWKernel.FunzioniAppartamenenti
Imports PWKernel.FunzioniStrutture
Imports System.Web.HttpUtility
Imports System.Data.Odbc
Imports PWKernel.FunzioniFiltroRicerca
Imports PWKernel.FunzioniParametriAggiuntivi
Imports PWKernel.FunzioniImportExportGrid
Imports PWKernel.FunzioniExecuteCommand.FunzioniPreExecuteCommand
Imports PWKernel.FunzioniExecuteCommand.FunzioniPostExecuteCommand
Imports PWKernel.clsDatiClientServer
Imports PWKernel.FunzioniDizionario

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns the copy made from the model at ChiaveTicketPartenza, meaning the row whose
    ''' KTICKETORIGINECOPIA holds that key. The start model is loaded first to confirm it exists. If
    ''' its Chiave is not above zero, the method logs and returns an empty TicketSave. When
    ''' RecuperaPA is True, the copy's additional parameters are loaded as well, and a Nothing list
    ''' counts as failure.
    ''' </summary>
    Public Function RecuperaProssimaVersioneModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicketPartenza As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Try
            Dim tickSave As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, ChiaveTicketPartenza, False)
            If tickSave.Chiave > 0 Then
                ' The key is an Integer, so concatenating it produces a plain numeric literal in
                ' the SQL text.
                Dim strSQLQuery As String = "SELECT * FROM dt_ticket_save WHERE KTICKETORIGINECOPIA=" & tickSave.Chiave
                If UsaDittaNuovo Then
                    ' Rows of the current company and rows with an empty DITTA are both visible.
                    ' Single quotes in Login.Azienda are doubled so the value stays inside the
                    ' string literal, and & "" turns a Nothing company into an empty string.
                    strSQLQuery &= " AND (DITTA='" &
                        (Login.Azienda & "").Replace("'", "''") & "' OR DITTA='')"
                End If
                ' Runs the query on the caller's connection and transaction, with no bound
                ' parameters.
                Dim rec As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, strSQLQuery, Nothing)
                ' Starts as an empty TicketSave, so when no copy exists the caller gets an object
                ' whose Chiave is what RecuperaUltimaVersioneModelloTicket tests to detect the end
                ' of the chain.
                Dim tickSaveNext As New TicketSave
                ' If several rows point to the same start model, each iteration overwrites the
                ' previous one, so the last row the enumerator yields wins.
                While rec.MoveNext
                    tickSaveNext = RiempiStrutturaTicketSave(rec)
                End While
                If RecuperaPA Then
                    tickSaveNext.ParametriAgg = RecuperaListaParametriAggModello(DBdata, DBdataTran, tickSaveNext.Chiave, False)
                    If tickSaveNext.ParametriAgg Is Nothing Then Throw New Exception("er_RecuperaListaParametriAggModello_" & tickSaveNext.Chiave)
                End If
                Return tickSaveNext
            Else
                ' Thrown only to reach the shared catch block, which logs and returns an empty
                ' TicketSave.
                Throw New Exception("er_RecuperaModelloTicket_" & ChiaveTicketPartenza)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSave
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and delegates to the transactional overload with no
    ''' transaction. Any failure yields an empty TicketSave.
    ''' </summary>
    Public Function RecuperaUltimaVersioneModelloTicket(ByVal ChiaveTicketPartenza As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim tickSaveFinale As TicketSave = RecuperaUltimaVersioneModelloTicket(DBdata, Nothing, ChiaveTicketPartenza, RecuperaPA)
            DBdata.Close()
            Return tickSaveFinale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSave
        Finally
            ' Closes the connection when an exception left it open; after the normal Close this
            ' does nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection without a transaction. The caller keeps ownership
    ''' of the connection and must close it.
    ''' </summary>
    Public Function RecuperaUltimaVersioneModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveTicketPartenza As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Try
            Dim tickSaveFinale As TicketSave = RecuperaUltimaVersioneModelloTicket(DBdata, Nothing, ChiaveTicketPartenza, RecuperaPA)
            Return tickSaveFinale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSave
        End Try
    End Function

    ''' <summary>
    ''' Follows the copy chain recursively to its end. Example: if model 10 was copied to 15 and 15
    ''' to 22, the call for 10 finds 15 and recurses, the call for 15 finds 22 and recurses, and the
    ''' call for 22 finds no copy and returns itself, so 22 comes back through both levels.
    ''' Recursion depth equals the chain length. An unknown start key logs and returns an empty
    ''' TicketSave.
    ''' </summary>
    Public Function RecuperaUltimaVersioneModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Try
            Dim tickSave As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, False)
            If tickSave.Chiave > 0 Then
                ' Additional parameters are not requested for the single step, since they are
                ' loaded below for the model this level returns.
                Dim tickSaveFinale As TicketSave = RecuperaProssimaVersioneModelloTicket(DBdata, DBdataTran, tickSave.Chiave, False)
                If tickSaveFinale.Chiave > 0 Then
                    tickSaveFinale = RecuperaUltimaVersioneModelloTicket(DBdata, DBdataTran, tickSaveFinale.Chiave, RecuperaPA)
                Else
                    ' No copy exists, so this model is itself the latest version.
                    tickSaveFinale = tickSave
                End If
                If RecuperaPA Then
                    tickSaveFinale.ParametriAgg = RecuperaListaParametriAggModello(DBdata, DBdataTran, tickSaveFinale.Chiave, False)
                    If tickSaveFinale.ParametriAgg Is Nothing Then Throw New Exception("er_RecuperaListaParametriAggModello_" & tickSaveFinale.Chiave)
                End If
                Return tickSaveFinale
            Else
                Throw New Exception("er_RecuperaModelloTicket_" & Chiave)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New TicketSave
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the PWDATA timestamp of the given model. On any failure
    ''' it returns the default DateTime value, so callers should read that value as unknown.
    ''' </summary>
    Public Function RecuperaDtUtlimaModificaVersioneModelloTicket(ByVal ChiaveTicketPartenza As Integer) As DateTime
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim utlimaModifica As DateTime = RecuperaDtUtlimaModificaVersioneModelloTicket(DBdata, Nothing, ChiaveTicketPartenza)
            DBdata.Close()
            Return utlimaModifica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on the caller's open connection, without a transaction.
    ''' </summary>
    Public Function RecuperaDtUtlimaModificaVersioneModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveTicketPartenza As Integer) As DateTime
        Try
            Dim utlimaModifica As DateTime = RecuperaDtUtlimaModificaVersioneModelloTicket(DBdata, Nothing, ChiaveTicketPartenza)
            Return utlimaModifica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads PWDATA for one model row; the insert sets PWDATA to CURRENT_TIMESTAMP. With
    ''' UsaDittaNuovo the company is bound as an ODBC positional parameter, so its value needs no
    ''' quoting here.
    ''' </summary>
    Public Function RecuperaDtUtlimaModificaVersioneModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As DateTime
        Try
            Dim dataUltimaModifica As DateTime = Nothing
            Dim listaTickEtaParenti As New ArrayList
            Dim sql As String = "SELECT PWDATA FROM dt_ticket_save WHERE CHIAVE=" & ChiaveTicket
            If UsaDittaNuovo Then
                sql &= " AND (DITTA=? OR DITTA='')"
            End If
            Dim cmd As New Odbc.OdbcCommand(sql,
                                          DBdata, DBdataTran)
            If UsaDittaNuovo Then
                cmd.Parameters.AddWithValue("?", Login.Azienda)
            End If

            ' CDate converts the scalar. A value it cannot convert raises an exception, which the
            ' catch turns into the default DateTime.
            Dim rec As DateTime = CDate(cmd.ExecuteScalar)

            ' Comparing with Nothing means comparing with the default DateTime, so only a real
            ' date replaces the initial default.
            If rec > Nothing Then
                dataUltimaModifica = rec
            End If



            Return dataUltimaModifica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a model in its own connection and transaction. The inner overload does the insert,
    ''' the parent date adjustment and the fixed parameters. This wrapper commits only when a
    ''' positive key comes back; a non-positive key or an exception rolls back everything the inner
    ''' call wrote and returns -1.
    ''' </summary>
    Public Function InserisciModelloTicket(ByVal Numero As String,
                                           ByVal Priorita As Priorita,
                                           ByVal Argomento As String,
                                           ByVal Tipo As String,
                                           ByVal Oggetto As String,
                                           ByVal Descrizione As String,
                                           ByVal Impianto As String,
                                           ByVal CodiceElemento As String,
                                           ByVal CodiceProdotto As String,
                                           ByVal Reparto As String,
                                           ByVal TicketOrigine As Integer,
                                           ByVal DataFinePrevista As Integer,
                                           ByVal DataInizioPrevista As Integer,
                                           ByVal OrdineCompletamento As Integer,
                                           ByVal KTicketOrigineCopia As Integer,
                                           ByVal VersioneCopia As Integer,
                                           ByVal ListaGGLavorativiConfAlert As String,
                                           ByVal Ricorsivo As Ricorsivo,
                                           ByVal OreTeoriche As Decimal,
                                           ByVal Condiviso As Boolean,
                                           ByVal Milestone As Boolean,
                                           ByVal TipoAvanzamento As TipoAvanzamento,
                                           ByVal ConteggioOreManuale As Boolean,
                                           ByVal DescrizioneModello As String,
                                           ByVal UsaParametroFissoProdotto As Boolean,
                                           ByVal UsaParametroFissoLotto As Boolean,
                                           ByVal UsaParametroFissoReparto As Boolean,
                                           ByVal UsaParametroFissoImpianto As Boolean,
                                           ByVal Language As Generic.Dictionary(Of String, String),
                                           ByVal UtentiCondivisi As String,
                                           ByVal ChiaveTicketPerSottoTask As Integer) As Integer
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim chiaveTickCreato As Integer = InserisciModelloTicket(DBData, DBDataTran, Numero, Priorita, Argomento, Tipo, Oggetto, Descrizione, Impianto, CodiceElemento, CodiceProdotto, Reparto, TicketOrigine, DataFinePrevista, DataInizioPrevista, OrdineCompletamento, KTicketOrigineCopia, VersioneCopia, ListaGGLavorativiConfAlert, Ricorsivo, OreTeoriche, Condiviso, Milestone, TipoAvanzamento, ConteggioOreManuale, DescrizioneModello, UsaParametroFissoProdotto, UsaParametroFissoLotto, UsaParametroFissoReparto, UsaParametroFissoImpianto, Language, UtentiCondivisi, ChiaveTicketPerSottoTask)
            ' The inner overload reports failure as -1 instead of throwing, so this check is what
            ' turns that failure into a rollback.
            If chiaveTickCreato <= 0 Then
                Throw New Exception("er_InserisciModelloTicket")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return chiaveTickCreato
        Catch ex As Exception
            ' The transaction is Nothing only when Open or BeginTransaction failed, in which case
            ' nothing was written.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one model row and reads back its key. If TicketOrigine points to a parent, it may
    ''' then adjust the parent's planned dates; for a root model it adds the fixed additional
    ''' parameters instead. It writes through the caller's transaction and never rolls back itself.
    ''' On failure it logs and returns -1, and the caller must roll back so the row and any
    ''' parameters already inserted do not remain.
    ''' </summary>
    Public Function InserisciModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal Numero As String,
                                           ByVal Priorita As Priorita,
                                           ByVal Argomento As String,
                                           ByVal Tipo As String,
                                           ByVal Oggetto As String,
                                           ByVal Descrizione As String,
                                           ByVal Impianto As String,
                                           ByVal CodiceElemento As String,
                                           ByVal CodiceProdotto As String,
                                           ByVal Reparto As String,
                                           ByVal TicketOrigine As Integer,
                                           ByVal DataFinePrevista As Integer,
                                           ByVal DataInizioPrevista As Integer,
                                           ByVal OrdineCompletamento As Integer,
                                           ByVal KTicketOrigineCopia As Integer,
                                           ByVal VersioneCopia As Integer,
                                           ByVal ListaGGLavorativiConfAlert As String,
                                           ByVal Ricorsivo As Ricorsivo,
                                           ByVal OreTeoriche As Decimal,
                                           ByVal Condiviso As Boolean,
                                           ByVal Milestone As Boolean,
                                           ByVal TipoAvanzamento As TipoAvanzamento,
                                           ByVal ConteggioOreManuale As Boolean,
                                           ByVal DescrizioneModello As String,
                                           ByVal UsaParametroFissoProdotto As Boolean,
                                           ByVal UsaParametroFissoLotto As Boolean,
                                           ByVal UsaParametroFissoReparto As Boolean,
                                           ByVal UsaParametroFissoImpianto As Boolean,
                                           ByVal Language As Generic.Dictionary(Of String, String),
                                           ByVal UtentiCondivisi As String,
                                           ByVal ChiaveTicketPerSottoTask As Integer) As Integer
        Try

            ' The column order here must match the VALUES list built below one entry at a time.
            ' Adding a column means adding its value at the same position.
            Dim strSQLInsert As String = "INSERT INTO dt_ticket_save (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,NUMERO,STATOTICKET,PRIORITA,ARGOMENTO,TIPO,OGGETTO,DESCRIZIONE,DATAIMMISSIONE," &
            "UTENTEIMMISSIONE,UTENTEASSEGNATO,DATAASSEGNAZIONE,UTENTICOINVOLTI,GRUPPOASSEGNATO,ESITO,CODICEELEMENTO,CODICEPRODOTTO,IMPIANTO," &
            "AZIONEPREVENTIVA,USERAZPREV,DATAAZPREVPREV,DATAAZPREVATT,DATAAZPREVVER,AZIONECORRETTIVA,USERAZCOR,DATAAZCORPREV,DATAAZCORATT,DATAAZCORVER," &
            "REPARTO,TICKETORIGINE,APPROVATO,ORDINECOMPLETAMENTO,DATAINIZIOPREVISTA,DATAFINEPREVISTA," &
            "CODCOLOREPERS,CODICONAARGOMENTOPERS,CODICONATIPOLOGIAPERS,KTICKETORIGINECOPIA,VERSIONECOPIA,LISTAGGLAVORATIVICONFALERT,DITTAORIGINE,RICORSIVO,AVANZAMENTO,ORETEORICHE,CONDIVISO," &
            "MILESTONE,TIPOAVANZAMENTO,CONTEGGIOOREMANUALE,DESCRIZIONEMODELLO,UTENTICONDIVISI,CHIAVETICKETPERSOTTOTASK)"
            Dim ComInsert As New Odbc.OdbcCommand()
            ComInsert.Connection = DBdata
            ComInsert.Transaction = DBdataTran

            ' ODBC parameters are positional, so each "?" appended to the text must be followed by
            ' its AddWithValue in the same order; literal values take no parameter. The first
            ' values fill INUSE, USERINUSE, PRGINUSE and PWDATA, and the database sets PWDATA to
            ' its current time.
            strSQLInsert &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            ComInsert.Parameters.AddWithValue("?", Login.Utente)
            ComInsert.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ' DITTA gets the company only when UsaDittaNuovo is on. Otherwise DITTA is empty,
            ' which the queries above treat as visible to every company.
            If UsaDittaNuovo Then
                strSQLInsert &= "?,"
                ComInsert.Parameters.AddWithValue("?", Login.Azienda)
            Else
                strSQLInsert &= "'',"
            End If
            strSQLInsert &= "'',"
            strSQLInsert &= "?,"
            ' & "" turns a Nothing string into an empty one, so this value is never bound as null.
            ' The same idiom is used for the other text fields.
            ComInsert.Parameters.AddWithValue("?", Numero & "")
            strSQLInsert &= "?,"
            ' STATOTICKET takes the code of the definition returned by the class's default indexer
            ' for this Argomento and Tipo pair.
            ComInsert.Parameters.AddWithValue("?", Me(Argomento, Tipo).Definizione.Codice)

            strSQLInsert &= "?,"
            ' Priority is stored as the text of its enum integer value.
            ComInsert.Parameters.AddWithValue("?", CStr(CInt(Priorita)))
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", Argomento & "")
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", Tipo & "")


            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", Oggetto & "")

            strSQLInsert &= "?,"
            ' The description arrives percent-encoded and is stored decoded; for example, "a%20b"
            ' becomes "a b". A Nothing value makes UnescapeDataString throw, which ends in -1.
            ComInsert.Parameters.AddWithValue("?", Uri.UnescapeDataString(Descrizione))

            strSQLInsert &= "?,"
            ' DATAIMMISSIONE is the local time written as year-month-day hour:minute text with the
            ' invariant culture, so it does not depend on the server locale. UTENTEIMMISSIONE
            ' follows.
            ComInsert.Parameters.AddWithValue("?", Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture))
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", Login.Utente)
            ' UTENTEASSEGNATO is empty, DATAASSEGNAZIONE is NULL, UTENTICOINVOLTI and
            ' GRUPPOASSEGNATO are empty, and ESITO is 0: a new model carries no assignment.
            strSQLInsert &= "'',"
            strSQLInsert &= "NULL,"
            strSQLInsert &= "'',"
            strSQLInsert &= "'',"
            strSQLInsert &= 0 & ","
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", CodiceElemento & "")
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", CodiceProdotto & "")

            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", Impianto & "")

            ' The ten values from AZIONEPREVENTIVA to DATAAZCORVER are empty texts and zero dates.
            strSQLInsert &= "'',"
            strSQLInsert &= "'',"
            strSQLInsert &= "0,"
            strSQLInsert &= "0,"
            strSQLInsert &= "0,"
            strSQLInsert &= "'',"
            strSQLInsert &= "'',"
            strSQLInsert &= "0,"
            strSQLInsert &= "0,"
            strSQLInsert &= "0,"

            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", Reparto & "")
            ' Integer fields are concatenated as numeric literals. The planned dates are integers,
            ' matching the yyyyMMdd parsing applied to the adjusted dates further down. APPROVATO
            ' is always -1 on insert.
            strSQLInsert &= TicketOrigine & ","
            strSQLInsert &= (-1) & ","
            strSQLInsert &= OrdineCompletamento & ","
            strSQLInsert &= DataInizioPrevista & ","
            strSQLInsert &= DataFinePrevista & ","

            ' CODCOLOREPERS, CODICONAARGOMENTOPERS and CODICONATIPOLOGIAPERS start at 0.
            strSQLInsert &= "0,0,0,"
            strSQLInsert &= KTicketOrigineCopia & ","
            strSQLInsert &= VersioneCopia & ","
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", ListaGGLavorativiConfAlert & "")
            strSQLInsert &= "?,"
            ' DITTAORIGINE records the current company whether or not UsaDittaNuovo is on.
            ComInsert.Parameters.AddWithValue("?", Login.Azienda)
            ' RICORSIVO stores the enum value, and AVANZAMENTO starts at 0.
            strSQLInsert &= CInt(Ricorsivo) & ","
            strSQLInsert &= "0,"
            ' Rounded to six decimals away from zero, then converted with the current culture. A
            ' comma decimal separator is then replaced by a point to form a valid SQL literal; for
            ' example, 7.5 under an Italian culture becomes "7,5" and then "7.5".
            strSQLInsert &= Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQLInsert &= Utility.Convert_BooleanToInt(Condiviso) & ","
            strSQLInsert &= Utility.Convert_BooleanToInt(Milestone) & ","
            strSQLInsert &= CInt(TipoAvanzamento) & ","
            strSQLInsert &= Utility.Convert_BooleanToInt(ConteggioOreManuale) & ","
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", DescrizioneModello & "")
            strSQLInsert &= "?,"
            ComInsert.Parameters.AddWithValue("?", UtentiCondivisi & "")
            strSQLInsert &= ChiaveTicketPerSottoTask
            strSQLInsert &= ")"

            ComInsert.CommandText = strSQLInsert

            ' Exactly one inserted row is required; anything else throws and the method returns
            ' -1.
            If ComInsert.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If


            ' The new key is taken as the highest CHIAVE in the table, read inside the same
            ' transaction.
            Dim sqlLast As New Odbc.OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ticket_save",
                                                DBdata, DBdataTran)

            Dim chiaveTickCreato As Integer = CInt(sqlLast.ExecuteScalar)

            ' Re-reads the row just inserted, so the checks that follow use the stored values.
            Dim modelloPadre As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, chiaveTickCreato, False)
            If modelloPadre.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & chiaveTickCreato)
            ' A model with a parent may change the parent's planned window.
            ' ControllaSforoDatePadreFiglio compares the parent's dates with the new model's
            ' dates. When it returns True, the bounds it leaves in DataStartNew and DataEndNew are
            ' written back to the parent row.
            If modelloPadre.TicketOrigine > 0 Then
                Dim funzCal As New FunzioniCalendario(Login)
                Dim modelloGrandPadre As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, modelloPadre.TicketOrigine, False)
                If modelloGrandPadre.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & modelloPadre.TicketOrigine)
                Dim dataInizioPrevistaNew As DateTime = Nothing
                Dim dataFinePrevistaNew As DateTime = Nothing
                Dim DataStartNew As Integer = 0
                Dim DataEndNew As Integer = 0
                If ControllaSforoDatePadreFiglio(modelloGrandPadre.DataInizioPrevista, modelloGrandPadre.DataFinePrevista, DataInizioPrevista, DataFinePrevista, DataStartNew, DataEndNew) Then
                    ' Each bound is parsed as yyyyMMdd only when Utility.IsDate accepts it;
                    ' otherwise that date stays at the default value.
                    If Utility.IsDate(CStr(DataStartNew)) Then dataInizioPrevistaNew = Date.ParseExact(CStr(DataStartNew), "yyyyMMdd", New DateTimeFormatInfo)
                    If Utility.IsDate(CStr(DataEndNew)) Then dataFinePrevistaNew = Date.ParseExact(CStr(DataEndNew), "yyyyMMdd", New DateTimeFormatInfo)

                    Dim orePrevVal As Decimal = Nothing
                    ' Working hours between the new bounds come from FunzioniCalendario. If either
                    ' bound failed to parse, the hours stay 0, and that 0 is written as the
                    ' parent's theoretical hours.
                    If dataInizioPrevistaNew > Nothing AndAlso dataFinePrevistaNew > Nothing Then
                        orePrevVal = funzCal.RecuperaHHLavorativeTraDate(dataInizioPrevistaNew, dataFinePrevistaNew, False)
                    End If


                    ' This overload takes the end date before the start date, hence DataEndNew
                    ' then DataStartNew. All other fields come from the parent row, so
                    ' mainly dates and hours change.
                    If ModificaModelloTicket(DBdata, DBdataTran, CStr(modelloGrandPadre.Chiave), modelloGrandPadre.Priorita, modelloGrandPadre.Argomento, modelloGrandPadre.Tipo, modelloGrandPadre.Oggetto, modelloGrandPadre.Descrizione,
                                                     modelloGrandPadre.GruppoAssegnato, modelloGrandPadre.Impianto, modelloGrandPadre.CodiceElemento, modelloGrandPadre.CodiceProdotto, modelloGrandPadre.Reparto, modelloGrandPadre.DataAzCorPrev,
                                                modelloGrandPadre.DataAzPrevAtt, modelloGrandPadre.TicketOrigine, modelloGrandPadre.Approvato, DataEndNew, DataStartNew, modelloGrandPadre.ListaGGLavorativiConfAlert, modelloGrandPadre.Ricorsivo, orePrevVal, modelloGrandPadre.Condiviso, modelloGrandPadre.Milestone, modelloGrandPadre.TipoAvanzamento, modelloGrandPadre.ConteggioOreManuale, modelloGrandPadre.DescrizioneModello, modelloGrandPadre.UtentiCondivisi, modelloGrandPadre.ChiaveTicketPerSottoTask) <= 0 Then
                        ' The parent update runs in the same transaction, so its failure also
                        ' undoes the insert once the caller rolls back.
                        Throw New Exception("er_ModificaModelloTicket_" & modelloGrandPadre.Chiave)
                    End If
                End If
            End If
            ' Only root models, which have no parent, receive fixed additional parameters; models
            ' under a parent do not.
            If modelloPadre.TicketOrigine = 0 Then

                ' A missing dictionary becomes an empty one, so every label falls back to its
                ' built-in default text.
                If Language Is Nothing Then Language = New Generic.Dictionary(Of String, String)

                Dim nome As String
                Dim desc As String
                Dim prompt As String

                'INSERISCO PARAMETRI AGGIUNTIVI DI BASE
                nome = If(Language.ContainsKey("NOMEPAENTITA"), Language("NOMEPAENTITA"), "ENTITA")
                ' Each fixed parameter reads its name, description and prompt from Language under
                ' its NOMEPA, DESCPA and PROMPTPA keys, and uses the default text when a key is
                ' absent.
                desc = If(Language.ContainsKey("DESCPAENTITA"), Language("DESCPAENTITA"), "Ragione dell'entità selezionata")
                prompt = If(Language.ContainsKey("PROMPTPAENTITA"), Language("PROMPTPAENTITA"), "Seleziona l'entità")
                ' A parameter is inserted only when its configuration names a field; an empty
                ' Campo skips it without error.
                Dim confPAEntita As ConfigurazioneParametroAgg = RecuperaConfParametroAggModelloTipoFisso(TipoPASpecial.Entita)
                If confPAEntita.Campo <> "" Then
                    ' Not applies to the whole comparison, so the exception is thrown whenever the
                    ' insert returns zero or less.
                    If Not InserisciParametroAggModello(DBdata, DBdataTran,
                                                      chiaveTickCreato,
                                                      confPAEntita.Campo,
                                                      nome,
                                                      confPAEntita.Obbligatorio,
                                                      desc,
                                                      prompt,
                                                      True,
                                                      Nothing,
                                                      Nothing) > 0 Then
                        Throw New Exception("er_Inserisci_ParametroFissoEntita")
                    End If
                End If

                ' Like the entity parameter, the users-involved parameter is added to every root
                ' model with no flag controlling it.
                nome = If(Language.ContainsKey("NOMEPAUTENTICOINVOLTI"), Language("NOMEPAUTENTICOINVOLTI"), "UTENTICOINVOLTI")
                desc = If(Language.ContainsKey("DESCPAUTENTICOINVOLTI"), Language("DESCPAUTENTICOINVOLTI"), "Utenti coinvolti")
                prompt = If(Language.ContainsKey("PROMPTPAUTENTICOINVOLTI"), Language("PROMPTPAUTENTICOINVOLTI"), "Seleziona gli utenti coinvolti")
                Dim confPAUtentiCoinvolti As ConfigurazioneParametroAgg = RecuperaConfParametroAggModelloTipoFisso(TipoPASpecial.UtentiCoinvolti)
                If confPAUtentiCoinvolti.Campo <> "" Then
                    If Not InserisciParametroAggModello(DBdata, DBdataTran,
                                                      chiaveTickCreato,
                                                      confPAUtentiCoinvolti.Campo,
                                                      nome,
                                                      confPAUtentiCoinvolti.Obbligatorio,
                                                      desc,
                                                      prompt,
                                                      True,
                                                      Nothing,
                                                      Nothing) > 0 Then
                        Throw New Exception("er_Inserisci_ParametroFissoUtentiCoinvolti")
                    End If
                End If


                ' The product, lot, department and plant parameters are each added only when their
                ' UsaParametroFisso flag is set.
                If UsaParametroFissoProdotto Then
                    Dim ConfPAProdotto As ConfigurazioneParametroAgg = RecuperaConfParametroAggModelloTipoFisso(TipoPASpecial.Prodotto)

                    nome = If(Language.ContainsKey("NOMEPAPRODOTTO"), Language("NOMEPAPRODOTTO"), "PRODOTTO")
                    desc = If(Language.ContainsKey("DESCPAPRODOTTO"), Language("DESCPAPRODOTTO"), "Prodotto")
                    prompt = If(Language.ContainsKey("PROMPTPAPRODOTTO"), Language("PROMPTPAPRODOTTO"), "Seleziona il prodotto")

                    If ConfPAProdotto.Campo <> "" Then
                        If Not InserisciParametroAggModello(DBdata, DBdataTran,
                                                    chiaveTickCreato,
                                                    ConfPAProdotto.Campo,
                                                    nome,
                                                    ConfPAProdotto.Obbligatorio,
                                                    desc,
                                                    prompt,
                                                    True,
                                                    Nothing,
                                                    Nothing) > 0 Then
                            Throw New Exception("er_Inserisci_ParametroFissoProdotto")
                        End If
                    End If
                End If

                If UsaParametroFissoLotto Then
                    Dim ConfPALotto As ConfigurazioneParametroAgg = RecuperaConfParametroAggModelloTipoFisso(TipoPASpecial.Lotto)
                    nome = If(Language.ContainsKey("NOMEPALOTTO"), Language("NOMEPALOTTO"), "LOTTO")
                    desc = If(Language.ContainsKey("DESCPALOTTO"), Language("DESCPALOTTO"), "Lotto")
                    prompt = If(Language.ContainsKey("PROMPTPALOTTO"), Language("PROMPTPALOTTO"), "Seleziona il Lotto")
                    If ConfPALotto.Campo <> "" Then
                        If Not InserisciParametroAggModello(DBdata, DBdataTran,
                                                        chiaveTickCreato,
                                                        ConfPALotto.Campo,
                                                        nome,
                                                        ConfPALotto.Obbligatorio,
                                                        desc,
                                                        prompt,
                                                        True,
                                                        Nothing,
                                                        Nothing) > 0 Then
                            Throw New Exception("er_Inserisci_ParametroFissoLotto")
                        End If


                    End If

                End If
                If UsaParametroFissoReparto Then
                    nome = If(Language.ContainsKey("NOMEPAREPARTO"), Language("NOMEPAREPARTO"), "REPARTO")
                    desc = If(Language.ContainsKey("DESCPAREPARTO"), Language("DESCPAREPARTO"), "Reparto")
                    prompt = If(Language.ContainsKey("PROMPTPAREPARTO"), Language("PROMPTPAREPARTO"), "Seleziona il Reparto")
                    Dim ConfPAReparto As ConfigurazioneParametroAgg = RecuperaConfParametroAggModelloTipoFisso(TipoPASpecial.Reparto)
                    If ConfPAReparto.Campo <> "" Then
                        If Not InserisciParametroAggModello(DBdata, DBdataTran,
                                                    chiaveTickCreato,
                                                    ConfPAReparto.Campo,
                                                    nome,
                                                    ConfPAReparto.Obbligatorio,
                                                    desc,
                                                    prompt,
                                                    True,
                                                    Nothing,
                                                    Nothing) > 0 Then
                            Throw New Exception("er_Inserisci_ParametroFissoReparto")
                        End If

                    End If

                End If
                If UsaParametroFissoImpianto Then
                    Dim ConfPAImpianto As ConfigurazioneParametroAgg = RecuperaConfParametroAggModelloTipoFisso(TipoPASpecial.Impianto)
                    nome = If(Language.ContainsKey("NOMEPAIMPIANTO"), Language("NOMEPAIMPIANTO"), "IMPIANTO")
                    desc = If(Language.ContainsKey("DESCPAIMPIANTO"), Language("DESCPAIMPIANTO"), "Impianto")
                    prompt = If(Language.ContainsKey("PROMPTPAIMPIANTO"), Language("PROMPTPAIMPIANTO"), "Seleziona il Impianto")
                    If ConfPAImpianto.Campo <> "" Then
                        If Not InserisciParametroAggModello(DBdata, DBdataTran,
                                                        chiaveTickCreato,
                                                        ConfPAImpianto.Campo,
                                                        nome,
                                                        ConfPAImpianto.Obbligatorio,
                                                        desc,
                                                        prompt,
                                                        True,
                                                        Nothing,
                                                        Nothing) > 0 Then
                            Throw New Exception("er_Inserisci_ParametroFissoImpianto")
                        End If
                    End If
                End If

            End If

            ' On success, returns the key of the new row.
            Return chiaveTickCreato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates a model in its own connection and transaction. It commits only when the inner
    ''' overload returns a positive key and rolls back otherwise. Chiave is passed as text, and any
    ''' failure returns -1.
    ''' </summary>
    Public Function ModificaModelloTicket(ByVal Chiave As String,
                                          ByVal Priorita As Priorita,
                                          ByVal Argomento As String,
                                          ByVal Tipo As String,
                                          ByVal Oggetto As String,
                                          ByVal Descrizione As String,
                                          ByVal GruppoAssegnato As String,
                                          ByVal Impianto As String,
                                          ByVal CodiceElemento As String,
                                          ByVal CodiceProdotto As String,
                                          ByVal Reparto As String,
                                          ByVal DataAzCorprev As Integer,
                                          ByVal DataAzPrevAtt As Integer,
                                          ByVal ChiaveTicketOrigine As Integer,
                                          ByVal Approvato As approvazioneProject,
                                          ByVal DataFinePrevista As Integer,
                                          ByVal DataInizioPrevista As Integer,
                                          ByVal ListaGGLavorativiConfAlert As String,
                                          ByVal Ricorsivo As Ricorsivo,
                                          ByVal OreTeoriche As Decimal,
                                          ByVal Condiviso As Boolean,
                                          ByVal Milestone As Boolean,
                                          ByVal TipoAvanzamento As TipoAvanzamento,
                                          ByVal ConteggioOreManuale As Boolean,
                                          ByVal DescrizioneModello As String,
                                          ByVal UtentiCondivisi As String,
                                          ByVal ChiaveTicketPerSottoTask As Integer) As Integer
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DByDataTran As OdbcTransaction = Nothing
        Try

            DBdata.Open()
            DByDataTran = DBdata.BeginTransaction
            Dim ChiaveTicketModificato As Integer = ModificaModelloTicket(DBdata, DByDataTran, Chiave, Priorita, Argomento, Tipo, Oggetto, Descrizione, GruppoAssegnato, Impianto, CodiceElemento, CodiceProdotto, Reparto, DataAzCorprev, DataAzPrevAtt, ChiaveTicketOrigine, Approvato, DataFinePrevista, DataInizioPrevista, ListaGGLavorativiConfAlert, Ricorsivo, OreTeoriche, Condiviso, Milestone, TipoAvanzamento, ConteggioOreManuale, DescrizioneModello, UtentiCondivisi, ChiaveTicketPerSottoTask)
            ' The inner overload signals failure with a non-positive result, which this check
            ' turns into a rollback.
            If ChiaveTicketModificato <= 0 Then
                Throw New Exception("er_ModificaModelloTicket_" & Chiave)
            End If
            DByDataTran.Commit()
            DBdata.Close()
            Return ChiaveTicketModificato
        Catch ex As Exception
            If DByDataTran IsNot Nothing Then DByDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
