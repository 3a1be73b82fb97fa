' Reads and writes rows of the cost tables dt_costcontclie and dt_costcontclie_sud, and reads rows
' of dt_premi_comp_default and dt_premi_budget, through ODBC, mapping each row into a structure.
' Most operations come in layers. An overload without a connection opens its own from
' Login.DBAziendaString (for writes, also a transaction it commits or rolls back), then calls an
' overload that takes the caller's connection and optional transaction, which runs the query.
' Inserts compute the next CHIAVE inside the INSERT and read it back through the session ID stored
' in USERINUSE. Errors are logged with Utility.LogRecord and returned as Nothing, False or -1
' instead of being rethrown, so callers must check return values.
Imports PWKernel
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Drawing.Imaging
Imports TelnoVan
Imports Ionic.Zip
Imports TelnoVan.TelnoVan
Imports System.Data.Common
Imports System.Linq
Imports System.Web

Namespace Global.PWKernel
Partial Public Class FunzioniPremi



#Region "Funzioni generiche"
#Region "CostiContrClie"
    ''' <summary>
    ''' Looks up one dt_costcontclie row by CHIAVE, limited to rows whose DITTA is null, empty or
    ''' the logged-in company and whose STATO is null or empty. Each matching row overwrites Valore
    ''' in turn, so with duplicates the last row read wins. With no match, the freshly created
    ''' CostiContrClie is returned unchanged. Any exception is logged and Nothing is returned.
    ''' </summary>
    Public Function RecuperaCostiContrClie(ByRef DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As CostiContrClie
        Try
            Dim Sql As String = "SELECT * FROM dt_costcontclie WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')" _
                                 & " AND CHIAVE = " & Chiave

            Dim DbCommand As Odbc.OdbcCommand
            ' Uses the caller's transaction when one is given, so rows inserted earlier in the
            ' same uncommitted transaction are visible to this query.
            If DBDataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(Sql, DBData)
            Else
                DbCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim DbDatsAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim Tabella As New DataTable
            DbDatsAdapter.Fill(Tabella)
            Dim TabellaControllo As IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Valore As New CostiContrClie
            Do While TabellaControllo.MoveNext
                Valore = RiempiStrutturaCostiContrClie(TabellaControllo)
            Loop
            Return Valore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, delegates to the overload that works on a caller's
    ''' connection, then commits. The inner call reports failure as -1 instead of by exception, so
    ''' in that case the commit still runs and only the return value becomes False. A key of 0 from
    ''' the read-back also gives False.
    ''' </summary>
    Public Function InserisciCostiContrClie(ByVal Entita As String, ByVal TipoEntita As String, ByVal Causale As String, ByVal Giustificazione As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal AnnoConsegna As Integer, ByVal ImportoNetto As Decimal, ByVal MeseDa As Integer, _
                                                           ByVal MeseA As Integer, ByVal Suddiviso As Boolean) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            dbdataTran = DBData.BeginTransaction()

            Dim Chiave As Integer = InserisciCostiContrClie(DBData, dbdataTran, Entita, TipoEntita, Causale, Giustificazione, NumeroFattura, DataFattura, AnnoConsegna, ImportoNetto, MeseDa, _
                                                           MeseA, Suddiviso)
            dbdataTran.Commit()
            DBData.Close()
            Return Chiave > 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' dbdataTran is still Nothing if opening the connection or starting the transaction
            ' failed, so there is nothing to roll back.
            If Not dbdataTran Is Nothing Then
                dbdataTran.Rollback()
            End If
            Return False
        Finally
            ' Closes the connection on every exit path, including failures that happen before the
            ' Close inside the Try block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un record nella tabella dei costi legati al contratto cliente
    ''' </summary>
    Public Function InserisciCostiContrClie(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Entita As String, ByVal TipoEntita As String, ByVal Causale As String, ByVal Giustificazione As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal AnnoConsegna As Integer, ByVal ImportoNetto As Decimal, ByVal MeseDa As Integer, _
                                                           ByVal MeseA As Integer, ByVal Suddiviso As Boolean) As Integer
        ' Lets a caller that holds its own connection and transaction get -1 on failure;
        ' committing or rolling back remains that caller's responsibility.
        Try
            Return InserisciCostiContrClie_Dati(DBData, DBDataTran, Entita, TipoEntita, Causale, Giustificazione, NumeroFattura, DataFattura, AnnoConsegna, ImportoNetto, MeseDa, _
                                                           MeseA, Suddiviso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT statement and returns the CHIAVE it assigned, 0 if the read-back finds
    ''' nothing, or -1 on any error. The row is tagged with the session ID in USERINUSE, the current
    ''' company in DITTA and the database's CURRENT_TIMESTAMP in PWDATA. The other audit columns are
    ''' left blank and INUSE is 0.
    ''' </summary>
    Private Function InserisciCostiContrClie_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal dbdataTran As Odbc.OdbcTransaction, ByVal Entita As String, ByVal TipoEntita As String, ByVal Causale As String, ByVal Giustificazione As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal AnnoConsegna As Integer, ByVal ImportoNetto As Decimal, ByVal MeseDa As Integer, _
                                                             ByVal MeseA As Integer, ByVal Suddiviso As Boolean) As Integer
        Try
            Dim Sql As String


            Sql = "INSERT INTO dt_costcontclie (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, DITTA, CHIAVE, ENTITA, TIPOENTITA, CAUSALE, GIUSTIFICAZIONE, NUMEROFATTURA, DATAFATTURA, ANNOCONSEGNA, IMPORTONETTO, MESEDA, MESEA, SUDDIVISO)"
            Sql += " VALUES(0,'" & Login.SessionID & "','',"
            Sql += "CURRENT_TIMESTAMP, '','','','" & Login.Azienda & "',"
            ' The new key is computed inside the statement as the table's highest CHIAVE plus one.
            ' When the table is empty, MAX returns NULL and COALESCE turns it into 1. For example,
            ' existing keys 4 and 7 give 8.
            Sql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_costcontclie AS NEWK),"

            ' Each text value goes through Utility.ValidateString with MatchType.FrenchQuoted
            ' before being wrapped in single quotes.
            Sql += "'" & Utility.ValidateString(Entita, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(TipoEntita, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(Causale, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(Giustificazione, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(NumeroFattura, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(DataFattura, MatchType.FrenchQuoted) & "',"
            ' Integer values are concatenated as plain unquoted numbers.
            Sql += AnnoConsegna & ","
            ' Rounds to 6 decimals with halves going away from zero, then turns a comma into a dot
            ' so the literal stays valid SQL under a culture that writes commas. For example,
            ' 1234.56789055 becomes 1234.567891; such a culture prints it as 1234,567891, and the
            ' SQL receives 1234.567891.
            Sql += Math.Round(ImportoNetto, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sql += MeseDa & ","
            Sql += MeseA & ","
            ' A Boolean concatenated to a string becomes the text True or False, so SUDDIVISO is
            ' sent as that literal.
            Sql += Suddiviso & ");"


            Dim DbCommand As New Odbc.OdbcCommand(Sql, DBData, dbdataTran)
            ' Anything other than exactly one affected row counts as failure and ends in the
            ' Catch, which returns -1.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_costcontclie")

            Dim Chiave As Integer = 0
            ' Reads the key back as the highest CHIAVE among rows carrying this session ID. Keys
            ' grow by MAX+1 and the query runs in the same transaction, so this picks the row just
            ' added.
            Sql = "SELECT MAX(CHIAVE) FROM dt_costcontclie WHERE USERINUSE='" & Login.SessionID & "'"
            DbCommand = New Odbc.OdbcCommand(Sql, DBData, dbdataTran)
            ' Appending an empty string turns a Nothing or DBNull result into an empty string, so
            ' when no row matches, Chiave stays 0 instead of Integer.Parse throwing.
            Dim Risultato As String = DbCommand.ExecuteScalar & ""
            If Risultato <> "" Then Chiave = Integer.Parse(Risultato)

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region

#Region "CostiContrClie Suddivisi"
    ''' <summary>
    ''' Inserisce un record nella tabella dei costi legati al contratto cliente con suddivisione per cliente
    ''' </summary>
    Public Function InserisciCostiContrClieSuddiviso(ByVal ChiaveBudget As Integer, ByVal Entita As String, ByVal TipoEntita As String, ByVal ClieSped As String, ByVal ClieFatt As String, ByVal ImportoNetto As Decimal,
                                                     ByVal Percentuale As Decimal, ByVal ImportoSuddiviso As Decimal, ByVal Agente As String, ByVal Capozona As String) As Integer
        ' Follows the same self-contained pattern as the single insert, but returns the key
        ' itself: a positive CHIAVE on success, 0 if the read-back found nothing, and -1 on
        ' failure.
        Dim DBData As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            dbdataTran = DBData.BeginTransaction()

            Dim Chiave As Integer = InserisciCostiContrClieSuddiviso(DBData, dbdataTran, ChiaveBudget, Entita, TipoEntita, ClieSped, ClieFatt, ImportoNetto, Percentuale, ImportoSuddiviso, Agente, Capozona)

            ' The commit still runs when the inner call returned -1, because that failure arrives
            ' as a value, not an exception.
            dbdataTran.Commit()
            DBData.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not dbdataTran Is Nothing Then
                dbdataTran.Rollback()
            End If
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Funzione per l'inserimento dei dati per la riga specificata nella tabella dei costi legati al contratto cliente suddivisi per cliente
    ''' </summary>
    ''' <param name="DBData">Database connection</param>
    ''' <param name="dbdataTran">Database transaction</param>
    ''' <param name="ChiaveBudget">Chiave di collegamento alla tabella padre</param>
    ''' <param name="Entita">Entità scrittura</param>
    ''' <param name="TipoEntita">Tipo entità della scrittura</param>
    ''' <param name="ClieSped">Cliente spedizione</param>
    ''' <param name="ClieFatt">Cliente fatturazione</param>
    ''' <param name="ImportoNetto">Importo netto</param>
    ''' <param name="Percentuale">Importo percentuale</param>
    ''' <param name="ImportoSuddiviso">Importo suddiviso</param>
    ''' <param name="Agente">Agente</param>
    ''' <param name="Capozona">Capozona</param>
    Public Function InserisciCostiContrClieSuddiviso(ByRef DBData As Odbc.OdbcConnection, ByRef dbdataTran As Odbc.OdbcTransaction, ByVal ChiaveBudget As Integer, ByVal Entita As String, ByVal TipoEntita As String, ByVal ClieSped As String, ByVal ClieFatt As String, ByVal ImportoNetto As Decimal,
                                                     ByVal Percentuale As Decimal, ByVal ImportoSuddiviso As Decimal, ByVal Agente As String, ByVal Capozona As String) As Integer
        ' Only adds a logging layer around the data method; transaction control stays with the
        ' caller.
        Try
            Return InserisciCostiContrClieSuddiviso_dati(DBData, dbdataTran, ChiaveBudget, Entita, TipoEntita, ClieSped, ClieFatt, ImportoNetto, Percentuale, ImportoSuddiviso, Agente, Capozona)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one split row linked to its parent through CHIAVEBUDGET. It uses the same key
    ''' generation, audit columns and session read-back as InserisciCostiContrClie_Dati.
    ''' ChiaveBudget is written unquoted, and the three decimals are each rounded to 6 places away
    ''' from zero with a dot separator.
    ''' </summary>
    Private Function InserisciCostiContrClieSuddiviso_dati(ByRef DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveBudget As Integer, ByVal Entita As String, ByVal TipoEntita As String, ByVal ClieSped As String, ByVal ClieFatt As String, ByVal ImportoNetto As Decimal,
                                                              ByVal Percentuale As Decimal, ByVal ImportoSuddiviso As Decimal, ByVal Agente As String, ByVal Capozona As String) As Integer

        Try
            Dim Sql As String
            Sql = "INSERT INTO dt_costcontclie_sud (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, DITTA, CHIAVE, CHIAVEBUDGET, ENTITA, TIPOENTITA, CLIESPED, CLIEFATT, IMPORTONETTO, PERCENTUALE, IMPORTOSUDDIVISO, AGENTE, CAPOZONA)"
            Sql += " VALUES(0,'" & Login.SessionID & "','',"
            Sql += "CURRENT_TIMESTAMP, '','','','" & Login.Azienda & "',"
            ' Key generation runs against dt_costcontclie_sud itself, so split rows are numbered
            ' independently of the parent table.
            Sql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_costcontclie_sud AS NEWK),"
            Sql += ChiaveBudget & ","

            Sql += "'" & Utility.ValidateString(Entita, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(TipoEntita, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(ClieSped, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(ClieFatt, MatchType.FrenchQuoted) & "',"
            Sql += Math.Round(ImportoNetto, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sql += Math.Round(Percentuale, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sql += Math.Round(ImportoSuddiviso, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sql += "'" & Utility.ValidateString(Agente, MatchType.FrenchQuoted) & "',"
            Sql += "'" & Utility.ValidateString(Capozona, MatchType.FrenchQuoted) & "');"

            Dim DbCommand As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_costcontclie")

            Dim Chiave As Integer = 0
            ' The read-back is limited to the split table and this session ID, so it returns the
            ' highest split key this session has written.
            Sql = "SELECT MAX(CHIAVE) FROM dt_costcontclie_sud WHERE USERINUSE='" & Login.SessionID & "'"
            DbCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Dim Risultato As String = DbCommand.ExecuteScalar & ""
            If Risultato <> "" Then Chiave = Integer.Parse(Risultato)

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection with a transaction for writes and a second connection without one, runs
    ''' the calculation, then commits. A failure inside the inner method comes back as False and is
    ''' still followed by the commit. Both connections are closed in Finally whatever the outcome.
    ''' </summary>
    Public Function CalcolaCostiContrClieSuddiviso(ByVal ChiaveBudget As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            dbdataTran = DBData.BeginTransaction()
            ' This second connection stays outside the transaction and is passed to the inner
            ' method as DBDataRead.
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            Dim bRtn As Boolean = CalcolaCostiContrClieSuddiviso(DBData, dbdataTran, DBDataRead, ChiaveBudget)

            dbdataTran.Commit()
            DBData.Close()
            Return bRtn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not dbdataTran Is Nothing Then
                dbdataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the parent cost row for kCostCont through the write connection and its transaction, so
    ''' a parent inserted earlier in the same transaction is found. It returns True once that row's
    ''' Chiave is positive.
    ''' </summary>
    Public Function CalcolaCostiContrClieSuddiviso(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal kCostCont As Integer) As Boolean

        Try
            Dim fa As New FunzioniAnagrafiche(Login)

            Dim ValoriContrClie As CostiContrClie = RecuperaCostiContrClie(DBData, DBDataTran, kCostCont)
            ' A Chiave that is not positive raises an exception whose message carries the
            ' requested key, for example er_CostiContrClie_15 for key 15. The Catch logs it and
            ' returns False.
            If ValoriContrClie.Chiave <= 0 Then Throw New Exception("er_CostiContrClie_" & kCostCont)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
#Region "Competenza per default"

    ''' <summary>
    ''' Copies the current row of an open reader into a CompetenzaDefault. The numeric codes in
    ''' MODALITARICONOSCIMENTO, DATACALCOLO, TIPOPOSTSCAD, SEGNO, TIPOVALORIZ and
    ''' MODRIPORTAINCASHFLOW are cast to their enum types with CType. The caller must already have
    ''' called Read and got True. If any column cannot be converted to its field, the exception is
    ''' logged and Nothing is returned for the whole row.
    ''' </summary>
    Private Function RiempiStrutturaCompetenzaDefault(ByRef DBRead As Odbc.OdbcDataReader) As CompetenzaDefault
        Try
            Dim Valore As CompetenzaDefault
            With Valore
                ' TIPODOCUMENTO, which is also the lookup key in RecuperaCompetenzaDefault, is
                ' stored as Codice.
                .Codice = DBRead.Item("TIPODOCUMENTO")
                .CausaleVendita = DBRead.Item("CAUSALEVENDITA")
                .CodiceSpesa = DBRead.Item("CODICESPESA")
                .ModPagamento = DBRead.Item("MODPAGAMENTO")
                .Provvigioni = DBRead.Item("PROVVIGIONI")
                .ModRiconoscimento = CType(DBRead.Item("MODALITARICONOSCIMENTO"), RiconoscimentoPremio)
                .SuddivisoPremiClienti = DBRead.Item("SUDDIVISIONECLIENTIPREMI")
                .DataCalcolo = CType(DBRead.Item("DATACALCOLO"), DataCalcoloPremio)
                .UsaInCashflow = DBRead.Item("USAINCASHFLOW")
                .CodGruppo = DBRead.Item("CODGRUPPO")
                .ContoCashflow = DBRead.Item("CONTOCASHFLOW")
                .Banca = DBRead.Item("BANCA")
                .TipoPosticipoScad = CType(DBRead.Item("TIPOPOSTSCAD"), FunzioniCashflow.TipoPosticipoScadenze)
                .PosticipoScad = DBRead.Item("POSTSCAD")
                .Segno = CType(DBRead.Item("SEGNO"), FunzioniCashflow.Segno)
                .CentroDiCosto = DBRead.Item("CENTRODICOSTO")
                .VoceDiCosto = DBRead.Item("VOCEDICOSTO")
                .TipoValoriz = CType(DBRead.Item("TIPOVALORIZ"), FunzioniAnagraficheCoge.TipoValorizzazioneBudget)
                .ModRiportaInCashflow = CType(DBRead.Item("MODRIPORTAINCASHFLOW"), FunzioniAnagraficheCoge.ModRiportoCashflow)
            End With
            Return Valore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and reads without a transaction; Finally closes the connection on
    ''' every path.
    ''' </summary>
    Public Function RecuperaCompetenzaDefault(ByVal Codice As String) As CompetenzaDefault
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim valori As CompetenzaDefault = RecuperaCompetenzaDefault(DBData, Nothing, Codice)
            DBData.Close()
            Return valori
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For a caller that already holds an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaCompetenzaDefault(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As CompetenzaDefault
        Try
            Return RecuperaCompetenzaDefault(DBdata, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the dt_premi_comp_default row whose TIPODOCUMENTO equals Codice. If no row matches,
    ''' the new CompetenzaDefault created up front is returned. Any exception is logged and gives
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaCompetenzaDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As CompetenzaDefault
        Try
            Dim tabella As CompetenzaDefault
            tabella = New CompetenzaDefault()

            ' The ? marker is bound by position to the single parameter added below; for ODBC the
            ' @TIPODOCUMENTO name is only a label.
            Dim sql As String = "SELECT * FROM dt_premi_comp_default WHERE TIPODOCUMENTO = ?"

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(sql, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' A Nothing Codice is sent as an empty string instead of a null parameter.
            DbCommand.Parameters.AddWithValue("@TIPODOCUMENTO", If(Codice, ""))
            Dim DBRead As Odbc.OdbcDataReader
            DBRead = DbCommand.ExecuteReader()
            ' Each row read replaces tabella, so with duplicate codes the last row returned wins.
            Do While DBRead.Read
                tabella = RiempiStrutturaCompetenzaDefault(DBRead)
            Loop
            ' Closes the reader before returning so the connection is free for further commands.
            DBRead.Close()
            Return tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
#Region "Collegamento tra piano di budget e premio"

    ''' <summary>
    ''' Maps the row the enumerator currently points at into a CollegamentoBudget, sending VALORE01
    ''' through VALORE12 to Mese01 through Mese12. It reads Current without advancing, so the caller
    ''' must call MoveNext first and get True. It has no Try block, so a missing or unconvertible
    ''' column throws to the caller, whose Catch logs it.
    ''' </summary>
    Private Function RiempiStrutturaCollegamentoBudget(ByVal RigheDati As IEnumerator(Of DataRow)) As CollegamentoBudget
        Dim risultato As New CollegamentoBudget
        With risultato
            .ChiavePremio = RigheDati.Current("CHIAVEPREMIO")
            .Anno = RigheDati.Current("ANNO")
            .ChiaveBudget = RigheDati.Current("CHIAVEBUDGET")
            .Mese01 = RigheDati.Current("VALORE01")
            .Mese02 = RigheDati.Current("VALORE02")
            .Mese03 = RigheDati.Current("VALORE03")
            .Mese04 = RigheDati.Current("VALORE04")
            .Mese05 = RigheDati.Current("VALORE05")
            .Mese06 = RigheDati.Current("VALORE06")
            .Mese07 = RigheDati.Current("VALORE07")
            .Mese08 = RigheDati.Current("VALORE08")
            .Mese09 = RigheDati.Current("VALORE09")
            .Mese10 = RigheDati.Current("VALORE10")
            .Mese11 = RigheDati.Current("VALORE11")
            .Mese12 = RigheDati.Current("VALORE12")
        End With
        Return risultato
    End Function

    ''' <summary>
    ''' Unlike the connection overloads, this self-opened variant treats an empty result as an
    ''' error. A returned ChiavePremio of 0 throws an exception whose message ends with the premio
    ''' key and the year joined by underscores. The Catch logs it and returns Nothing.
    ''' </summary>
    Public Function RecuperaCollegamentoDaPremioAnno(ByVal ChiavePremio As Integer, ByVal Anno As Integer) As CollegamentoBudget
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim risultato As CollegamentoBudget = RecuperaCollegamentoDaPremioAnno(DBData, Nothing, ChiavePremio, Anno)
            If risultato.ChiavePremio = 0 Then Throw New Exception("er_RecuperaCollegamentoDaPremioAnno_" & ChiavePremio & "_" & Anno)
            DBData.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction. Unlike the self-opened variant, it returns the empty
    ''' CollegamentoBudget when nothing matches.
    ''' </summary>
    Public Function RecuperaCollegamentoDaPremioAnno(ByRef DBData As Odbc.OdbcConnection, ByVal ChiavePremio As Integer, ByVal Anno As Integer) As CollegamentoBudget
        Try
            Return RecuperaCollegamentoDaPremioAnno(DBData, Nothing, ChiavePremio, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects dt_premi_budget rows for the given premio and year, adding the condition text
    ''' returned by Utility.SQL_DittaStato(True). Only the first row of the enumeration is mapped
    ''' and any further rows are ignored. With no rows, the empty CollegamentoBudget created here is
    ''' returned, and the self-opened callers test its ChiavePremio against 0.
    ''' </summary>
    Public Function RecuperaCollegamentoDaPremioAnno(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiavePremio As Integer, ByVal Anno As Integer) As CollegamentoBudget
        Try
            Dim strSQL As String = "SELECT * FROM dt_premi_budget WHERE " & Utility.SQL_DittaStato(True) & " AND CHIAVEPREMIO = " & ChiavePremio & " AND ANNO = " & Anno
            Dim IEnumT As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
            ' A Nothing enumerator becomes an exception that carries the SQL text, so the log
            ' shows which query failed.
            If IEnumT Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)
            Dim risultato As New CollegamentoBudget
            If IEnumT.MoveNext Then
                risultato = RiempiStrutturaCollegamentoBudget(IEnumT)
            End If
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the link row for one premio and one budget key on a private connection, with no
    ''' transaction. As in RecuperaCollegamentoDaPremioAnno, a ChiavePremio of 0 counts as not
    ''' found: the exception is logged and Nothing is returned.
    ''' </summary>
    Public Function RecuperaCollegamentoDaChiavi(ByVal ChiavePremio As Integer, ByVal ChiaveBudget As Integer) As CollegamentoBudget
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim risultato As CollegamentoBudget = RecuperaCollegamentoDaChiavi(DBData, DBDataTran, ChiavePremio, ChiaveBudget)
            If risultato.ChiavePremio = 0 Then Throw New Exception("er_RecuperaCollegamentoDaChiavi_" & ChiavePremio & "_" & ChiaveBudget)
            DBData.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction and returns the result as it comes, without the not-found
    ''' check of the self-opened overload.
    ''' </summary>
    Public Function RecuperaCollegamentoDaChiavi(ByRef DBData As Odbc.OdbcConnection, ByVal ChiavePremio As Integer, ByVal ChiaveBudget As Integer) As CollegamentoBudget
        Try
            Return RecuperaCollegamentoDaChiavi(DBData, Nothing, ChiavePremio, ChiaveBudget)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

End Class
End Namespace
