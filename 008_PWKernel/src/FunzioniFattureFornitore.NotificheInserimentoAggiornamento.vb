' Records and updates supplier electronic-invoice notifications in dt_fattele_suppl and their
' attachments in dt_fattele_suppl_al, and links notifications to invoices in dt_fatfor_head. Each
' operation comes as a chain of overloads. The outermost opens a connection from
' Login.DBAziendaString, and a transaction where the change must be atomic. A middle overload,
' where present, passes a Nothing transaction, and the innermost builds and runs the SQL. The
' update and insert statements must each affect exactly one row, and every method logs exceptions
' through Utility.LogRecord and signals failure by returning False, -1 or an empty string. New
' keys are computed inside the INSERT and read back by filtering on the session id stored in
' USERINUSE, so the insert and the read-back must share the same connection and transaction.
Imports System.Data.Odbc
Imports System.IO


Partial Public Class FunzioniFattureFornitore


    ''' <summary>
    ''' Lega il documento allegato alla fattura xml della notifica
    ''' </summary>
    Public Function AggiornaAllegatoNotifica(ChiaveAllegato As Integer, ChiaveDocSalvato As Integer) As Boolean

        ' The connection is created before Try so the Finally block can still close it when Open
        ' or the update fails.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' No transaction is opened here, so the update runs in autocommit and is persisted as
            ' soon as the inner overload returns True.
            Dim OK1 = AggiornaAllegatoNotifica(DBData, ChiaveAllegato, ChiaveDocSalvato)

            DBData.Close()

            Return OK1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes only when still open; on the success path the connection was already closed
            ' above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lega il documento allegato alla fattura xml della notifica
    ''' </summary>
    Public Function AggiornaAllegatoNotifica(ByRef DBData As OdbcConnection, ChiaveAllegato As Integer, ChiaveDocSalvato As Integer) As Boolean
        Try
            ' Passes Nothing as the transaction so the innermost overload builds the command
            ' without one; the caller's connection must already be open.
            Dim result = AggiornaAllegatoNotifica(DBData, Nothing, ChiaveAllegato, ChiaveDocSalvato)
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lega il documento allegato alla fattura xml della notifica
    ''' </summary>
    Public Function AggiornaAllegatoNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveAllegato As Integer, ChiaveDocSalvato As Integer) As Boolean
        Try
            Dim Sql As String

            ' The row matches only if its DITTA is empty, null or the current company and its
            ' STATO is empty or null; audit columns get the server time, the current user and the
            ' tab application; KDOC receives the saved document key.
            Sql = "UPDATE dt_fattele_suppl_al SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', KDOC = " & ChiaveDocSalvato & _
            " WHERE (DITTA IS NULL OR DITTA  = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & ChiaveAllegato
            Dim cmd As OdbcCommand = Nothing
            ' Chooses the command constructor by whether the caller supplied a transaction, so the
            ' same code serves both autocommit and transactional callers.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBData)
            Else
                cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            ' Any count other than one, for example 0 for a missing key or a row excluded by the
            ' DITTA/STATO filter, becomes an exception caught below, so the method returns False
            ' instead of throwing.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaAllegatoNotifica_" & ChiaveAllegato)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    Public Function AggiornaKTicketCostApprFatturaElettronica(Chiave As Integer, KTicketCostAppr As Integer) As Boolean

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Without a transaction the update is final when it returns; the connection is closed
            ' only by the Finally block.
            Dim OK = AggiornaKTicketCostApprFatturaElettronica(DBData, Chiave, KTicketCostAppr)

            Return OK
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function AggiornaKTicketCostApprFatturaElettronica(ByRef DBData As OdbcConnection, Chiave As Integer, KTicketCostAppr As Integer) As Boolean
        Try
            ' Nothing as transaction means the inner overload runs the update in autocommit on the
            ' given connection.
            Dim result = AggiornaKTicketCostApprFatturaElettronica(DBData, Nothing, Chiave, KTicketCostAppr)

            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function AggiornaKTicketCostApprFatturaElettronica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, KTicketCostAppr As Integer) As Boolean
        Try
            Dim Sql As String

            ' Sets KTICKETCOSTAPP on a notification row, which InserisciNotificaFattEleFornitore
            ' always creates with 0 in that column.
            Sql = "UPDATE dt_fattele_suppl SET "
            Sql &= " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', "
            Sql &= " KTICKETCOSTAPP=" & KTicketCostAppr
            ' Matches on CHIAVE alone, without the DITTA and STATO conditions used by the
            ' attachment and link updates in this class.
            Sql &= " WHERE CHIAVE = " & Chiave
            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBData)
            Else
                cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            ' Zero or several affected rows are turned into a logged exception and a False result.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaKTicketCostApprFatturaElettronica_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Modifica dello stato di approvazione della notifica
    ''' SULLA BASE DI KNOTIFICA
    ''' </summary>
    Public Function ModificaStatoApprovazioneNotificaFattura(ByVal KNotifica As Integer, StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction makes the inner update all-or-nothing; it is committed only when the
            ' inner call reports success.
            DBDataTran = DBData.BeginTransaction

            ' The inner overload swallows its own exceptions and returns False, so the result is
            ' converted back into an exception here to reach the rollback path.
            If Not ModificaStatoApprovazioneNotificaFattura(DBData, DBDataTran, KNotifica, StatoApprovazione) Then Throw New Exception("er_ModificaStatoApprovazioneNotificaFattura_" & KNotifica)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception

            ' Logging happens before the rollback so the original error is recorded even if
            ' rolling back fails.
            Utility.LogRecord(ex, Login.Utente)
            '* Roolback dati
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            ' Returning False after rollback leaves STATOAPPROVAZIONE unchanged for the
            ' notification.
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica dello stato di approvazione della notifica
    ''' SULLA BASE DI KNOTIFICA
    ''' </summary>
    Public Function ModificaStatoApprovazioneNotificaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                             ByVal KNotifica As Integer,
                                                             StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean
        Try
            Dim Scad As New FunzioniScadenziari(Login)

            Dim Sql As String
            Sql = "UPDATE dt_fattele_suppl"

            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The enum is concatenated as its underlying number, not its name, so the column holds
            ' the numeric approval state.
            Sql &= " STATOAPPROVAZIONE=" & StatoApprovazione

            ' Matches on CHIAVE only; no company or STATO filter applies to approval changes.
            Sql &= " WHERE CHIAVE=" & KNotifica

            ' The command is always bound to the given transaction, so this overload expects an
            ' open connection and the caller's transaction.
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Exactly one row must change; a missing key gives 0 rows and a False result.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaStatoApprovazioneNotificaFattura_" & KNotifica)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Inserisce una notifica della fattura xml
    ''' </summary>
    ''' <param name="Formato">(codice in elenco Agenzia delle Entrate = FPR12)</param>
    ''' <param name="SeqNum">n. di reinvii del messaggio da parte del ricevente (SWNotificaScarto di SwService)</param>
    ''' <param name="StatoApprDoc">stato di approvazione contabile documento (SWStatoDocumento di SwService)</param>
    Public Function InserisciNotificaFattEleFornitore(ByVal NomeDocumentoXml As String, ByVal Formato As String, IdMessaggio As String, Tentativi As Integer,
                 DataRicezione As Integer, CodiceRicevente As String, IdSdI As String, Token As String,
                 Visualizzata As FunzioniFattureFornitore.StatoFattura, PaPr As FunzioniElementi.PaPr, Fornitore As String, RagioneSociale As String, CodiceFiscale As String,
                 NumFattura As String, DataFatt As Integer, Importo As Decimal, TipoDoc As String, Divisa As String,
                 ChiaveFattura As Integer, XmlFilePath As String, AssoSWFilePath As String, OrdinarioFilePath As String, SeqNum As Integer,
                 StatoApprDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Integer

        Dim DbData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            ' The insert and the key read-back must run in the same transaction for the read-back
            ' to see the new row before commit.
            DbDataTran = DbData.BeginTransaction

            ' The inner overload returns the new key, or -1 when it logged a failure.
            Dim NewK = InserisciNotificaFattEleFornitore(DbData, DbDataTran, NomeDocumentoXml, Formato, IdMessaggio, Tentativi,
                 DataRicezione, CodiceRicevente, IdSdI, Token,
                 Visualizzata, PaPr, Fornitore, RagioneSociale, CodiceFiscale,
                 NumFattura, DataFatt, Importo, TipoDoc, Divisa,
                 ChiaveFattura, XmlFilePath, AssoSWFilePath, OrdinarioFilePath, SeqNum, StatoApprDoc)

            DbDataTran.Commit()
            DbData.Close()

            Return NewK

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            '* Roolback dati
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()

            ' -1 marks failure; real keys produced by the insert start at 1.
            Return -1

        Finally
            '* Chiusura connessioni
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inserisce una notifica della fattura xml
    ''' </summary>
    ''' <param name="SeqNum">n. di reinvii del messaggio da parte del ricevente (SWNotificaScarto di SwService)</param>
    ''' <param name="StatoApprDoc">stato di approvazione contabile documento (SWStatoDocumento di SwService)</param>
    Public Function InserisciNotificaFattEleFornitore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NomeDocumentoXml As String, ByVal Formato As String, IdMessaggio As String, Tentativi As Integer,
                 DataRicezione As Integer, CodiceRicevente As String, IdSdI As String, Token As String,
                 Visualizzata As FunzioniFattureFornitore.StatoFattura, PaPr As FunzioniElementi.PaPr, Fornitore As String, RagioneSociale As String, CodiceFiscale As String,
                 NumFattura As String, DataFatt As Integer, Importo As Decimal, TipoDoc As String, Divisa As String,
                 ChiaveFattura As Integer, XmlFilePath As String, AssoSWFilePath As String, OrdinarioFilePath As String, SeqNum As Integer, StatoApprDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Integer
        Try
            Dim sqlInsert As String
            ' Values below are appended in the same order as this column list, one per column, so
            ' adding a column means adding its value at the matching position.
            sqlInsert = "INSERT INTO dt_fattele_suppl (INUSE, USERINUSE, PRGINUSE, PWUTENTE, PWDATA, PWPROGRAMMA, STATO, DITTA, CHIAVE, NOMEDOCUMENTOXML, FORMATO, IDMESSAGGIO, NUMTENTATIVI, DATARICEZIONE, CODICERICEV, IDSDI, TOKEN, VISUALIZZATA, PAPR, FORNITORE, RAGIONESOCIALE, CODICEFISCALE, NUMEROFATTURA, DATAFATTURA, IMPORTO, TIPODOC, DIVISA, CHIAVEFATTURA, XMLFILEPATH, ASSOSWFILEPATH, ORDINARIOFILEPATH, KDOCXML, KDOCASSOSW, KDOCORDINARIO, SEQNUM, REGCOGE, KREGCOGE,STATOAPPROVAZIONE,KTICKETCOSTAPP) VALUES"
            ' USERINUSE receives the session id that the read-back query relies on; STATO is empty
            ' and DITTA is the current company, so the row passes the filters used by
            ' LegaFatturaNotifica.
            sqlInsert += "(0,'" & Login.SessionID & "', '', '" & Login.Utente & "', CURRENT_TIMESTAMP, '" & Login.ApplicazioneDelTab & "', '', '" & Login.Azienda & "',"
            ' The key is computed by the database within the insert: with an existing maximum of
            ' 41 the new row gets 42, and on an empty table COALESCE turns the NULL maximum into
            ' 1.
            sqlInsert += "(SELECT COALESCE(MAX(CHIAVE) + 1, 1) FROM dt_fattele_suppl AS NEWK),"
            sqlInsert += "'" & Utility.ValidateString(NomeDocumentoXml, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(Formato, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(IdMessaggio, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            ' Numeric columns are written without quotes, while text values are wrapped in single
            ' quotes after validation.
            sqlInsert += "" & Tentativi & ","
            ' The integer date passes through the same validation as text and is written unquoted.
            sqlInsert += "" & Utility.ValidateString(DataRicezione, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & ","
            sqlInsert += "'" & Utility.ValidateString(CodiceRicevente, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(IdSdI, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(Token, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            ' Both enum values are concatenated as their numeric values.
            sqlInsert += "" & Visualizzata & ","
            sqlInsert += "" & PaPr & ","
            sqlInsert += "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(RagioneSociale, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(CodiceFiscale, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            ' Backslashes in the invoice number become forward slashes before validation, so 12\A
            ' is stored as 12/A.
            sqlInsert += "'" & Utility.ValidateString(NumFattura.Replace("\", "/"), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "" & Utility.ValidateString(DataFatt, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & ","
            ' Rounded to six decimals, then any decimal comma from the current culture is replaced
            ' by a dot: 12.3456789 in an Italian culture becomes 12,345679 and then 12.345679 in
            ' the SQL text.
            sqlInsert += "" & Math.Round(Importo, 6).ToString().Replace(",", ".") & ","
            sqlInsert += "'" & Utility.ValidateString(TipoDoc, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(Divisa, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "" & Utility.ValidateString(ChiaveFattura, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & ","
            sqlInsert += "'" & Utility.ValidateString(XmlFilePath, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(AssoSWFilePath, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(OrdinarioFilePath, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            ' KDOCXML, KDOCASSOSW and KDOCORDINARIO start at 0, followed by SeqNum and zeros for
            ' REGCOGE and KREGCOGE.
            sqlInsert += "0,0,0, " & SeqNum & ", 0,0,"
            sqlInsert += "" & StatoApprDoc & ","
            ' KTICKETCOSTAPP starts at 0 and is set later by
            ' AggiornaKTicketCostApprFatturaElettronica.
            sqlInsert += "0)"

            Dim CmdInsert As New OdbcCommand(sqlInsert, DBData, DBDataTran)
            ' The insert must report exactly one row, otherwise the method logs and returns -1.
            If CmdInsert.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciNotificaFattEleFornitore")

            Dim NewK As Integer = 0
            Dim SqlScalar As String
            ' Reads the highest key among rows stamped with this session id; because keys only
            ' grow, inside this transaction that is the row just inserted.
            SqlScalar = "SELECT MAX(CHIAVE) FROM dt_fattele_suppl WHERE USERINUSE='" & Login.SessionID & "'"
            Dim Cmd As New OdbcCommand(SqlScalar, DBData, DBDataTran)
            ' Appending an empty string converts a NULL maximum into text, so when no row matches
            ' the parse is skipped and NewK stays 0.
            Dim Str As String = Cmd.ExecuteScalar() & ""
            If Str <> "" Then
                NewK = Integer.Parse(Str)
            End If

            Return NewK

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 distinguishes failure from a successful insert; the caller's transaction is left
            ' for the caller to roll back.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce un allegato alla notifica della fattura xml
    ''' </summary>
    ''' <param name="KNotifica">chiave della notifica xml su dt_fattele_suppl</param>
    ''' <param name="KDoc">chiave del documento principale su gd_doc_head</param>
    ''' <param name="Path">percorso di memorizzazione dell'allegato</param>
    ''' <param name="NomeFile">nome del file allegato</param>
    ''' <param name="Mime">codice MIME del file</param>
    ''' <param name="Descrizione">descrizione del file</param>
    Public Function InserisciAllegatoNotificaFattEle(ByVal KNotifica As Integer, ByVal KDoc As Integer, ByVal Path As String, NomeFile As String, Mime As String, Descrizione As String) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Insert and key read-back share this transaction, which is committed only after both
            ' have run.
            DBDataTran = DBData.BeginTransaction

            Dim NewK = InserisciAllegatoNotificaFattEle(DBData, DBDataTran, KNotifica, KDoc, Path, NomeFile, Mime, Descrizione)

            DBDataTran.Commit()
            DBData.Close()

            Return NewK

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            '* Roolback dati
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            ' -1 after rollback means no attachment row was stored.
            Return -1

        Finally
            '* Chiusura connessioni
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inserisce un allegato alla notifica della fattura xml
    ''' </summary>
    ''' <param name="KNotifica">chiave della notifica xml su dt_fattele_suppl</param>
    ''' <param name="KDoc">chiave del documento principale su gd_doc_head</param>
    ''' <param name="Path">percorso di memorizzazione dell'allegato</param>
    ''' <param name="NomeFile">nome del file allegato</param>
    ''' <param name="Mime">codice MIME del file</param>
    ''' <param name="Descrizione">descrizione del file</param>
    Public Function InserisciAllegatoNotificaFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotifica As Integer,
                                                     ByVal KDoc As Integer, ByVal Path As String, NomeFile As String, Mime As String, Descrizione As String) As Integer
        Try
            Dim sqlInsert As String
            ' Same key and session-stamp scheme as the notification insert, applied to the
            ' attachment table.
            sqlInsert = "INSERT INTO dt_fattele_suppl_al (INUSE, USERINUSE, PRGINUSE, PWUTENTE, PWDATA, PWPROGRAMMA, STATO, DITTA, CHIAVE, KNOTIFICA, KDOC, PATH, NOMEFILE, MIME, DESCRIZIONE) VALUES"
            sqlInsert += "(0,'" & Login.SessionID & "', '', '" & Login.Utente & "', CURRENT_TIMESTAMP, '" & Login.ApplicazioneDelTab & "', '', '" & Login.Azienda & "',"
            ' The new key is MAX(CHIAVE) + 1 over the attachment table, or 1 when the table is
            ' empty.
            sqlInsert += "(SELECT COALESCE(MAX(CHIAVE) + 1, 1) FROM dt_fattele_suppl_al AS NEWK),"
            ' KNotifica and KDoc are written as given; their existence is not checked here.
            sqlInsert += "" & KNotifica & ","
            sqlInsert += "" & KDoc & ","
            ' Nothing becomes an empty string and surrounding spaces are trimmed before
            ' validation, so a null path is stored as an empty quoted value.
            sqlInsert += "'" & Utility.ValidateString(If(Path, "").Trim(), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(If(NomeFile, "").Trim(), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(If(Mime, "").Trim(), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            sqlInsert += "'" & Utility.ValidateString(If(Descrizione, "").Trim(), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "')"

            Dim CmdInsert As New OdbcCommand(sqlInsert, DBData, DBDataTran)
            If CmdInsert.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAllegatoNotifica_" & KNotifica)

            Dim NewK As Integer = 0
            Dim SqlScalar As String
            ' Finds the attachment just inserted as the highest key stamped with this session id.
            SqlScalar = "SELECT MAX(CHIAVE) FROM dt_fattele_suppl_al WHERE USERINUSE='" & Login.SessionID & "'"
            Dim Cmd As New OdbcCommand(SqlScalar, DBData, DBDataTran)
            Dim Str As String = Cmd.ExecuteScalar() & ""
            If Str <> "" Then
                ' Integer.Parse throws on non-numeric text, which the Catch turns into -1.
                NewK = Integer.Parse(Str)
            End If

            Return NewK

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Gestisce il legame tra fattura e notifica
    ''' </summary>
    Public Function LegaFatturaNotifica(ByVal ChiaveFattura As Integer, ChiaveNotifica As Integer, annullaLink As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Both link updates share this transaction so the invoice and notification sides
            ' change together or not at all.
            DBDataTran = DBData.BeginTransaction

            Dim OK1 = LegaFatturaNotifica(DBData, DBDataTran, ChiaveFattura, ChiaveNotifica, annullaLink)
            ' A False result is converted into an exception so the rollback below undoes a first
            ' update that may already have succeeded.
            If Not OK1 Then Throw New Exception("er_LegaFatturaNotifica_" & ChiaveFattura)

            DBDataTran.Commit()
            DBData.Close()

            Return OK1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Gestisce il legame tra fattura e notifica
    ''' </summary>
    Public Function LegaFatturaNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ChiaveNotifica As Integer, Optional annullaLink As Boolean = False) As Boolean
        Try
            '* Aggiorno il legame all'xml della notifica
            Dim Sql As String = "UPDATE dt_fatfor_head SET"
            ' With annullaLink the invoice's CHIAVENOTIFICA is reset to 0, while ChiaveNotifica is
            ' still needed below to locate the notification row to clear.
            If annullaLink Then
                Sql &= " CHIAVENOTIFICA = 0"
            Else
                Sql &= " CHIAVENOTIFICA = " & ChiaveNotifica
            End If
            ' The invoice row must belong to the current company or have no company, and have an
            ' empty or null STATO.
            Sql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')  AND CHIAVE = " & ChiaveFattura
            Dim cmd As New OdbcCommand(Sql, DBData, DBDataTran)
            ' Exactly one invoice row must change before the notification side is touched.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE CHIAVENOTIFICA dt_fatfor_head")

            '* Aggiorno il legame alla fattura
            Dim Sql2 As String = "UPDATE dt_fattele_suppl SET"
            ' The notification side mirrors the invoice side: 0 when unlinking, otherwise the
            ' invoice key, so both rows point at each other.
            If annullaLink Then
                Sql2 &= " CHIAVEFATTURA = 0"
            Else
                Sql2 &= " CHIAVEFATTURA = " & ChiaveFattura
            End If
            Sql2 &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')  AND CHIAVE = " & ChiaveNotifica
            Dim cmd2 As New OdbcCommand(Sql2, DBData, DBDataTran)
            ' If this second update fails after the first succeeded, only False is returned; the
            ' caller must roll back its transaction to undo the first update, as the wrapper above
            ' does.
            If cmd2.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE CHIAVEFATTURA dt_fattele_suppl")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compone il file ZIP delle fatture
    ''' </summary>
    Public Function GeneraZipFattureEle(ByVal DataDa As String, ByVal DataA As String, ByVal NumeroDa As String, ByVal NumeroA As String,
                                ByVal Fornitore As String, ByVal Causale As String, includiAllegati As Boolean,
                                CercaCentroDiCosto As String, CercaVoceDiCosto As String, CercaAvanzamentoPagamento As String, DataUltPagDa As String, DataUltPagA As String) As String

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Runs without a transaction; the connection is closed right after, and again only if
            ' still open in Finally.
            Dim pathZip = GeneraZipFattureEle(DBData, DataDa, DataA, NumeroDa, NumeroA, Fornitore, Causale, includiAllegati,
                                       CercaCentroDiCosto, CercaVoceDiCosto, CercaAvanzamentoPagamento, DataUltPagDa, DataUltPagA)

            DBData.Close()

            Return pathZip
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An empty string tells the caller no ZIP path was produced.
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Compone il file ZIP delle fatture
    ''' </summary>
    Public Function GeneraZipFattureEle(ByRef DBData As OdbcConnection, ByVal DataDa As String, ByVal DataA As String, ByVal NumeroDa As String, ByVal NumeroA As String,
                                 ByVal Fornitore As String, ByVal Causale As String, includiAllegati As Boolean,
                                 CercaCentroDiCosto As String, CercaVoceDiCosto As String, CercaAvanzamentoPagamento As String, DataUltPagDa As String, DataUltPagA As String) As String
        Try
            ' Delegates with a Nothing transaction and passes the returned path through unchanged.
            Return GeneraZipFattureEle(DBData, Nothing, DataDa, DataA, NumeroDa, NumeroA, Fornitore, Causale, includiAllegati,
                               CercaCentroDiCosto, CercaVoceDiCosto, CercaAvanzamentoPagamento, DataUltPagDa, DataUltPagA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Failures surface to the caller only as an empty string, with the exception recorded
            ' in the log.
            Return ""
        End Try
    End Function

End Class
