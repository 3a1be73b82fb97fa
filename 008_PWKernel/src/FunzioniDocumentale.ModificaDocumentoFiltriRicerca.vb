' Updates document records in dt_arch and reads and writes the search-filter rows kept in
' dt_arch_filt for each document. Most operations come in pairs: a public wrapper opens a
' connection from Login.DBAziendaString, begins a transaction, calls the overload that takes a
' connection and transaction, then commits, or rolls back when that overload returns False or
' throws. The inner overloads do the SQL work and never roll back themselves; they log through
' Utility.LogRecord and return False or Nothing, so the transaction owner decides the outcome.
' Attribute and filter edits first ask CheckDocumentoInArchiviazioneSostitutiva and refuse the
' document on a positive or error result. Filter reads run without a transaction when none is
' supplied.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' Rewrites a document's main attributes together with the audit columns PWDATA, PWUTENTE and
    ''' PWPROGRAMMA, inside the caller's transaction. DocPadre defaults to 0, so a caller that omits
    ''' it writes 0 over any parent already stored. Each text value is appended to "" first, so
    ''' Nothing becomes an empty string before it is validated.
    ''' </summary>
    Public Function ModificaAttributiFile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDoc As Integer, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer, ByVal Descrizione As String, ByVal Intestatario As String, Optional DocPadre As Integer = 0) As Boolean
        Try
            Dim Result As stResult
            Dim Sql As String
            Dim DbCommand As OdbcCommand

            ' Only a result that is neither errore nor positivo lets the update go ahead; a failed
            ' check is treated the same as a document already in the archive.
            Result = CheckDocumentoInArchiviazioneSostitutiva(DBdata, DBdataTran, CodiceDoc)
            If Result = stResult.errore Then Throw New Exception("er_CheckDocumentoInArchiviazioneSostitutiva_" & CodiceDoc)
            If Result = stResult.positivo Then Throw New Exception("er_DocumentoInArchiviazioneSostutiva_" & CodiceDoc)

            Sql = "UPDATE dt_arch"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " TIPO='" & Utility.ValidateString(Tipo & "", MatchType.CampoGenerico) & "',"
            Sql = Sql & " NUMERO='" & Utility.ValidateString(Numero & "", MatchType.CampoGenerico) & "',"
            ' Data is an Integer and goes into the statement unquoted, while the text fields are
            ' quoted.
            Sql = Sql & " DATA=" & Data & ","
            Sql = Sql & " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", MatchType.CampoGenerico) & "',"
            Sql = Sql & " ELEINTESTATARIO='" & Utility.ValidateString(Intestatario & "", MatchType.CampoGenerico) & "',"
            Sql = Sql & " DOCPADRE = " & DocPadre
            Sql = Sql & " WHERE CODICE=" & CodiceDoc

            DbCommand = New OdbcCommand(Sql, DBdata, DBdataTran)

            ' Exactly one row must change; an unknown CodiceDoc updates zero rows and is reported
            ' as a failure rather than a silent success.
            If DbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_update_dt_archiviodocumentale")

            Return True
        Catch ex As Exception
            ' The transaction stays open here, and the caller owning it is expected to roll it
            ' back when it sees False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stand-alone entry point that runs the transactional overload in its own connection and
    ''' transaction, for callers that have no transaction open.
    ''' </summary>
    Public Function ModificaRiferimentiDocumento(ByVal CodiceDoc As Integer, ByVal Riferimento As String, ByVal TipoRiferimento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so that the Catch block below performs
            ' the rollback.
            If ModificaRiferimentiDocumento(DBdata, DBdataTran, CodiceDoc, Riferimento, TipoRiferimento) = False Then Throw New Exception("er_ModificaRiferimentiDocumento_" & CodiceDoc)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close above; on the success path
            ' the state is already Closed and nothing more happens.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets RIFERIMENTO and TIPORIFERIMENTO plus the audit columns. Unlike ModificaAttributiFile,
    ''' it does not check substitutive archiving first. It succeeds only when exactly one row with
    ''' that CODICE is updated.
    ''' </summary>
    Public Function ModificaRiferimentiDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDoc As Integer, ByVal Riferimento As String, ByVal TipoRiferimento As String) As Boolean
        Try
            Dim Sql As String
            Dim OdbcCmd As OdbcCommand

            Sql = "UPDATE dt_arch SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE='" & Login.Utente & "', PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " RIFERIMENTO ='" & Utility.ValidateString(Riferimento & "", MatchType.CampoGenerico) & "',"
            Sql = Sql & " TIPORIFERIMENTO ='" & Utility.ValidateString(TipoRiferimento & "", MatchType.CampoGenerico) & "'"
            Sql = Sql & " WHERE CODICE =" & CodiceDoc

            OdbcCmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            If OdbcCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRiferimentiDocumento_" & CodiceDoc)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that gives CreaFascioloDaDocumento its own connection and transaction and commits
    ''' only when the inner call returns True.
    ''' </summary>
    Public Function CreaFascioloDaDocumento(ByVal Codice As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If CreaFascioloDaDocumento(DBdata, DBdataTran, Codice) = False Then Throw New Exception("er_CreaFascioloDaDocumento_" & Codice)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' A Codice of 0 returns True without writing anything, which lets ImpostaCodiceFascicolo pass
    ''' a zero folder code through this step. Otherwise it calls Utility.SetFlag with the table
    ''' dt_arch, the code itself, the column name DOCPADRE and a one-entry condition list. For
    ''' Codice 42 the list holds "CODICE=42", and the call must report 1 or the method fails.
    ''' </summary>
    Public Function CreaFascioloDaDocumento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As Integer) As Boolean

        Try
            If Codice = 0 Then Return True
            Dim PWHashTable As New StringCollection
            PWHashTable.Add("CODICE=" & Codice)

            ' Any result other than 1, including 0 for a missing row, becomes an exception and a
            ' False return.
            If Utility.SetFlag(DBData, DBDataTran, "dt_arch", Codice, "DOCPADRE", PWHashTable) <> 1 Then Throw New Exception("er_CreaFascioloDaDocumento_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Wrapper for the transactional ImpostaCodiceFascicolo; both writes it triggers are committed
    ''' together or rolled back together.
    ''' </summary>
    Public Function ImpostaCodiceFascicolo(ByVal Codice As Integer, ByVal CodiceFascicolo As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If ImpostaCodiceFascicolo(DBdata, DBdataTran, Codice, CodiceFascicolo) = False Then Throw New Exception("er_ImpostaCodiceFascicolo_" & Codice & "_" & CodiceFascicolo)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs two steps in the same transaction. First it calls CreaFascioloDaDocumento on the folder
    ''' code. Then it calls Utility.SetFlag with the folder code as the value and a condition on the
    ''' document code. For Codice 10 and CodiceFascicolo 7, the first call uses 7 with "CODICE=7",
    ''' and the second passes 7 with "CODICE=10". If the second step fails, the wrapper's rollback
    ''' also undoes the first.
    ''' </summary>
    Public Function ImpostaCodiceFascicolo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As Integer, ByVal CodiceFascicolo As Integer) As Boolean

        Try
            If CreaFascioloDaDocumento(DBData, DBDataTran, CodiceFascicolo) = False Then Throw New Exception("er_CreaFascioloDaDocumento_" & CodiceFascicolo)
            Dim PWHashTable As New StringCollection
            PWHashTable.Add("CODICE=" & Codice)

            If Utility.SetFlag(DBData, DBDataTran, "dt_arch", CodiceFascicolo, "DOCPADRE", PWHashTable) <> 1 Then Throw New Exception("er_ImpostaCodiceFascicolo_" & Codice & "_" & CodiceFascicolo)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Approvazione"
    ''' <summary>
    ''' Wrapper for the approval update. Unlike the other wrappers, it logs before rolling back; the
    ''' outcome is the same.
    ''' </summary>
    Public Function AggiornaApprovazioneDocumento(ByVal CodiceDoc As Integer, ByVal StatoAppr As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal UserApprovazione As String, ByVal DataApprovazione As Date) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If AggiornaApprovazioneDocumento(DBdata, DBdataTran, CodiceDoc, StatoAppr, UserApprovazione, DataApprovazione) = False Then Throw New Exception("er_AggiornaApprovazioneDocumento_" & CodiceDoc)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the approval state, the approving user and the approval timestamp, plus the audit
    ''' columns. It needs exactly one row with that CODICE to change.
    ''' </summary>
    Public Function AggiornaApprovazioneDocumento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceDoc As Integer, ByVal StatoAppr As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal UserApprovazione As String, ByVal DataApprovazione As Date) As Boolean
        Try
            Dim Sql As String
            Dim OdbcCmd As OdbcCommand
            Sql = "UPDATE dt_arch SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " STATOAPPROVAZIONE = " & StatoAppr & ","
            ' The user name is the only positional ODBC placeholder. ODBC ignores the name given
            ' to AddWithValue and binds by order, so any added "?" needs its parameter added in
            ' the same position.
            Sql = Sql & " USERAPPROVAZIONE = ?,"
            ' The date is formatted with the invariant culture in a fixed year-month-day 24-hour
            ' pattern, so the SQL text does not depend on the machine's regional settings.
            Sql = Sql & " DATAAPPROVAZIONE = '" & DataApprovazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Sql = Sql & " WHERE CODICE = " & CodiceDoc
            OdbcCmd = New OdbcCommand(Sql, DBData, DBDataTran)
            ' Appending "" turns a Nothing user into an empty string before Trim, so Trim is never
            ' called on Nothing.
            OdbcCmd.Parameters.AddWithValue("USERAPPROVAZIONE", (UserApprovazione & "").Trim)
            If OdbcCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaApprovazioneDocumento_" & CodiceDoc)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Filtri ricerca documenti"

    ''' <summary>
    ''' Copies the row at RigheDati.Current into a FiltriRicercaDocumento, one property per
    ''' same-named column of dt_arch_filt. The caller must already have called MoveNext and got
    ''' True; otherwise Current throws. A missing column or a value that cannot be assigned also
    ''' throws. Every such failure ends in the Catch block.
    ''' </summary>
    Public Function RiempiStrutturaFiltriRicercaDocumento(ByVal RigheDati As IEnumerator(Of DataRow)) As FunzioniDocumentale.FiltriRicercaDocumento
        Try
            Return New FunzioniDocumentale.FiltriRicercaDocumento With {.CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO"),
                                                                        .EleIntestatario = RigheDati.Current("ELEINTESTATARIO"),
                                                                        .Prodotto = RigheDati.Current("PRODOTTO"),
                                                                        .Lotto = RigheDati.Current("LOTTO"),
                                                                        .Commessa = RigheDati.Current("COMMESSA"),
                                                                        .ClieFatt = RigheDati.Current("CLIEFATT"),
                                                                        .RifClieSped = RigheDati.Current("RIFCLIESPED"),
                                                                        .Agente = RigheDati.Current("AGENTE"),
                                                                        .Capozona = RigheDati.Current("CAPOZONA"),
                                                                        .Consorzio = RigheDati.Current("CONSORZIO"),
                                                                        .Associazione = RigheDati.Current("ASSOCIAZIONE"),
                                                                        .CausaleVenditaTrasporto = RigheDati.Current("CAUSALEVENDITATRASPORTO"),
                                                                        .CausaleAcquistoRicezione = RigheDati.Current("CAUSALEACQUISTORICEZIONE"),
                                                                        .Protocollo = RigheDati.Current("PROTOCOLLO"),
                                                                        .DataProtocollo = RigheDati.Current("DATAPROTOCOLLO"),
                                                                        .Valuta = RigheDati.Current("VALUTA"),
                                                                        .Importo = RigheDati.Current("IMPORTO"),
                                                                        .DataAvvisoScad = RigheDati.Current("DATAAVVISOSCAD"),
                                                                        .Avviso = RigheDati.Current("AVVISO"),
                                                                        .UtentiAvviso = RigheDati.Current("UTENTIAVVISO"),
                                                                        .PeriodoDa = RigheDati.Current("PERIODODA"),
                                                                        .PeriodoA = RigheDati.Current("PERIODOA"),
                                                                        .AnnoFiscale = RigheDati.Current("ANNOFISCALE"),
                                                                        .IdSdi = RigheDati.Current("IDSDI"),
                                                                        .Ragione = RigheDati.Current("RAGIONE"),
                                                                        .Nome = RigheDati.Current("NOME"),
                                                                        .Cognome = RigheDati.Current("COGNOME"),
                                                                        .PartitaIva = RigheDati.Current("PARTITAIVA"),
                                                                        .CodiceFiscale = RigheDati.Current("CODICEFISCALE"),
                                                                        .DataChiusura = RigheDati.Current("DATACHIUSURA"),
                                                                        .RagionePA = RigheDati.Current("RAGIONEPA"),
                                                                        .PrimoProtocollo = RigheDati.Current("PRIMOPROTOCOLLO"),
                                                                        .DataPrimoProtocollo = RigheDati.Current("DATAPRIMOPROTOCOLLO"),
                                                                        .UltimoProtocollo = RigheDati.Current("ULTIMOPROTOCOLLO"),
                                                                        .DataUltimoProtocollo = RigheDati.Current("DATAULTIMOPROTOCOLLO")
                                                                       }
        Catch ex As Exception
            ' One bad column discards the whole row: the caller gets Nothing, not a partly filled
            ' structure.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only lookup on its own connection with no transaction; the Integer code is widened to
    ''' reach the Long overload.
    ''' </summary>
    Public Function RecuperaFiltriRicercaDocumento(ByVal CodiceDocumento As Integer) As FunzioniDocumentale.FiltriRicercaDocumento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passing Nothing as the transaction makes the worker build its command without one.
            Dim Result As FunzioniDocumentale.FiltriRicercaDocumento = RecuperaFiltriRicercaDocumento(DBdata, Nothing, CodiceDocumento)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller that already has an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaFiltriRicercaDocumento(ByRef DBdata As OdbcConnection, ByVal CodiceDocumento As Integer) As FunzioniDocumentale.FiltriRicercaDocumento
        Try
            Return RecuperaFiltriRicercaDocumento(DBdata, Nothing, CodiceDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the filter structure for the first dt_arch_filt row of the document. Result starts
    ''' as a freshly constructed instance and is returned unchanged when no row matches.
    ''' SettaFiltriRicercaDocumento depends on this: a CodiceDocumento of 0 or less tells it to
    ''' insert rather than modify. Returns Nothing on any failure.
    ''' </summary>
    Public Function RecuperaFiltriRicercaDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDocumento As Long) As FunzioniDocumentale.FiltriRicercaDocumento
        Try
            Dim Result As New FunzioniDocumentale.FiltriRicercaDocumento
            Dim StSql As String
            Dim OdbcCmd As OdbcCommand
            Dim OdbcDa As OdbcDataAdapter
            Dim DataTblFiltri As DataTable
            Dim RigheDati As IEnumerator(Of DataRow)

            StSql = "SELECT * FROM dt_arch_filt WHERE CODICEDOCUMENTO=" & CodiceDocumento

            ' When the connection has a pending transaction, ADO.NET requires each command on it
            ' to carry that transaction. So the transaction constructor is used whenever one is
            ' supplied.
            If DBdataTran Is Nothing Then
                OdbcCmd = New OdbcCommand(StSql, DBdata)
            Else
                OdbcCmd = New OdbcCommand(StSql, DBdata, DBdataTran)
            End If

            OdbcDa = New OdbcDataAdapter(OdbcCmd)
            DataTblFiltri = New DataTable
            OdbcDa.Fill(DataTblFiltri)

            RigheDati = DataTblFiltri.Rows.GetEnumerator()

            ' Only the first row is used; Exit While stops after one, so duplicate rows for the
            ' same document are ignored.
            While RigheDati.MoveNext
                ' If the row cannot be copied, RiempiStrutturaFiltriRicercaDocumento returns
                ' Nothing, and that Nothing replaces the default instance.
                Result = RiempiStrutturaFiltriRicercaDocumento(RigheDati) : Exit While
            End While

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query as RecuperaFiltriRicercaDocumento, but hands back the raw DataTable with every
    ''' matching row, on a connection opened just for this call.
    ''' </summary>
    Public Function RecuperaDBTableFiltriRicercaDocumento(ByVal CodiceDocumento As Integer) As DataTable
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Result As DataTable = RecuperaDBTableFiltriRicercaDocumento(DBdata, Nothing, CodiceDocumento)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller with an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaDBTableFiltriRicercaDocumento(ByRef DBdata As OdbcConnection, ByVal CodiceDocumento As Integer) As DataTable
        Try
            Return RecuperaDBTableFiltriRicercaDocumento(DBdata, Nothing, CodiceDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty table when the document has no filter row, and Nothing only when the query
    ''' or fill fails. Callers can tell "no filters" apart from "error" this way.
    ''' </summary>
    Public Function RecuperaDBTableFiltriRicercaDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDocumento As Long) As DataTable
        Try
            Dim StSql As String
            Dim OdbcCmd As OdbcCommand
            Dim OdbcDa As OdbcDataAdapter
            Dim DataTblFiltri As DataTable

            StSql = "SELECT * FROM dt_arch_filt WHERE CODICEDOCUMENTO=" & CodiceDocumento

            If DBdataTran Is Nothing Then
                OdbcCmd = New OdbcCommand(StSql, DBdata)
            Else
                OdbcCmd = New OdbcCommand(StSql, DBdata, DBdataTran)
            End If

            OdbcDa = New OdbcDataAdapter(OdbcCmd)
            DataTblFiltri = New DataTable
            OdbcDa.Fill(DataTblFiltri)

            Return DataTblFiltri
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that runs the filter upsert in its own transaction. The optional values go through
    ''' by position, so rifClieFatt arrives as ClieFatt. No extra-columns table is passed, so the
    ''' worker receives Nothing for HashPArchSost. Omitted arguments still reach the worker as empty
    ''' strings and zeros.
    ''' </summary>
    Public Function SettaFiltriRicercaDocumento(ByVal CodiceDocumento As Integer, Optional ByVal EleIntestatario As String = "", Optional ByVal Prodotto As String = "", Optional ByVal Lotto As Integer = 0, Optional ByVal Commessa As String = "", Optional ByVal rifClieFatt As String = "", Optional ByVal rifClieSped As String = "", Optional ByVal Agente As String = "", Optional ByVal Capozona As String = "", Optional ByVal Consorzio As String = "", Optional ByVal Associazione As String = "", Optional ByVal CausaleVenditaTrasporto As String = "", Optional ByVal CausaleAcquistoRicezione As String = "", Optional ByVal Protocollo As String = "", Optional ByVal DataProtocollo As Integer = 0, Optional ByVal Valuta As String = "", Optional ByVal Importo As Decimal = 0D) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, EleIntestatario, Prodotto, Lotto, Commessa, rifClieFatt, rifClieSped, Agente, Capozona, Consorzio, Associazione, CausaleVenditaTrasporto, CausaleAcquistoRicezione, Protocollo, DataProtocollo, Valuta, Importo) = False Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates the document's dt_arch_filt row. It first resolves the document through
    ''' ProprietaDocumento, then refuses documents caught by the substitutive-archive check, and
    ''' finally chooses insert or modify depending on whether a filter row already exists.
    ''' HashPArchSost is an optional table of extra column values that goes to either branch
    ''' unchanged, except for the AVVISO rule below. The document code and its trimmed type come
    ''' from DocumentProp, not from the arguments.
    ''' </summary>
    Public Function SettaFiltriRicercaDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDocumento As Integer, Optional ByVal EleIntestatario As String = "", Optional ByVal Prodotto As String = "", Optional ByVal Lotto As Integer = 0, Optional ByVal Commessa As String = "", Optional ByVal ClieFatt As String = "", Optional ByVal rifClieSped As String = "", Optional ByVal Agente As String = "", Optional ByVal Capozona As String = "", Optional ByVal Consorzio As String = "", Optional ByVal Associazione As String = "", Optional ByVal CausaleVenditaTrasporto As String = "", Optional ByVal CausaleAcquistoRicezione As String = "", Optional ByVal Protocollo As String = "", Optional ByVal DataProtocollo As Integer = 0, Optional ByVal Valuta As String = "", Optional ByVal Importo As Decimal = 0D, Optional HashPArchSost As System.Collections.Hashtable = Nothing) As Boolean
        Try
            Dim DocumentProp As DocumentProperty
            Dim FiltriRicerca As FiltriRicercaDocumento
            Dim Result As stResult

            DocumentProp = ProprietaDocumento(DBdata, DBdataTran, CodiceDocumento)
            ' A Codice of 0 or less means the document could not be resolved, so nothing is
            ' written.
            If DocumentProp.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDocumento)

            Result = CheckDocumentoInArchiviazioneSostitutiva(DBdata, DBdataTran, DocumentProp.Codice)
            If Result = stResult.errore Then Throw New Exception("er_CheckDocumentoInArchiviazioneSostitutiva_" & DocumentProp.Codice)
            If Result = stResult.positivo Then Throw New Exception("er_DocumentoInArchiviazioneSostutiva_" & DocumentProp.Codice)

            FiltriRicerca = RecuperaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento)
            ' No existing filter row, shown by a CodiceDocumento of 0 or less, sends the call to
            ' the insert path.
            If FiltriRicerca.CodiceDocumento <= 0 Then
                If SettaFiltriRicercaDocumento_Inserisci(DBdata, DBdataTran, DocumentProp.Codice, (DocumentProp.TipoDocumento & "").Trim, EleIntestatario, Prodotto, Lotto, Commessa, ClieFatt, rifClieSped, Agente, Capozona, Consorzio, Associazione, CausaleVenditaTrasporto, CausaleAcquistoRicezione, Protocollo, DataProtocollo, Valuta, Importo, HashPArchSost) = False _
                Then Throw New Exception("er_SettaFiltriRicercaDocumento_Inserisci")
            Else
                ' On an existing row whose Avviso flag is set, a new valid DATAAVVISOSCAD that
                ' differs from the stored DataAvvisoScad forces AVVISO to 0. This overrides any
                ' AVVISO value the caller supplied. If the stored date is D1 and the table holds
                ' D2, AVVISO becomes 0; if both hold D1, AVVISO stays as given. The caller's
                ' Hashtable is changed in place, so the caller sees the change after return.
                If FiltriRicerca.Avviso = True AndAlso HashPArchSost IsNot Nothing AndAlso HashPArchSost.ContainsKey("DATAAVVISOSCAD") AndAlso Utility.IsDate(HashPArchSost("DATAAVVISOSCAD")) Then
                    If HashPArchSost("DATAAVVISOSCAD") <> FiltriRicerca.DataAvvisoScad Then
                        If HashPArchSost.ContainsKey("AVVISO") Then
                            HashPArchSost.Item("AVVISO") = 0
                        Else
                            HashPArchSost.Add("AVVISO", 0)
                        End If
                    End If
                End If

                ' Existing row: the same values and the possibly adjusted table go to the modify
                ' routine, and a False result turns into an exception.
                If Not SettaFiltriRicercaDocumento_Modifica(DBdata, DBdataTran, DocumentProp.Codice, (DocumentProp.TipoDocumento & "").Trim, EleIntestatario, Prodotto, Lotto, Commessa, ClieFatt, rifClieSped, Agente, Capozona, Consorzio, Associazione, CausaleVenditaTrasporto, CausaleAcquistoRicezione, Protocollo, DataProtocollo, Valuta, Importo, HashPArchSost) _
                Then Throw New Exception("er_SettaFiltriRicercaDocumento_Modifica")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
