' Reads, inserts and deletes planned production phases in dt_ordprz_fspv, and reads and inserts
' phase variants in dt_ordprz_fasi_variant, over ODBC for the company held in Login.Azienda. Most
' operations come as a set of overloads. One opens its own connection from Login.DBAziendaString
' and, for writes, its own transaction that it commits or rolls back. Another takes an open
' connection and an optional transaction, so a caller can group several writes into one unit.
' Every method catches its own exceptions, logs them with Utility.LogRecord and returns Nothing,
' -1 or False, so outer wrappers test those values and throw to reach their rollback.
Imports System.IO

Partial Public Class FunzioniOrdiniProduzione

#Region " Fasi di Produzione Previste "

    ''' <summary>
    ''' Recupero della tabella delle fasi delle flle di produzione previste per il processo a partire dalla Chiave dell'ordine
    ''' </summary>
    Public Function RecuperaFasidiProduzionePrevisteDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As ArrayList

        ' Any failure, including a connection or query error, is logged and becomes a Nothing
        ' return, so callers must test for Nothing before treating the result as a list.
        Try

            Dim ListaFasi As New ArrayList

            ' Only rows whose DITTA equals the current company are read here, unlike the variant
            ' queries below, which also accept a null or empty DITTA; the order key is an Integer
            ' appended as text.
            Dim sqlQuery As String = "SELECT * FROM dt_ordprz_fspv" _
                                   & " WHERE DITTA=?"

            sqlQuery &= " AND CHIAVEORDINE=" & ChiaveOrdine

            'Creazione del command
            Dim cmd As Odbc.OdbcCommand
            ' With a transaction the command joins it and can see rows written earlier in the same
            ' uncommitted transaction; without one it runs on the bare connection.
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata)
            End If
            ' ODBC binds ? placeholders by position, not by name; appending "" turns a Nothing
            ' company into an empty string, so the bound value is never null.
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Da As New Odbc.OdbcDataAdapter(cmd)
            Dim table As New DataTable()
            Da.Fill(table)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(table.Rows.GetEnumerator(), IEnumerator(Of DataRow))
            While RigheDati.MoveNext()
                ' Each row reached through the enumerator is mapped by
                ' RiempiStrutturaFasediProduzionePrevista and appended in the order the database
                ' returns it; the query has no ORDER BY.
                ListaFasi.Add(RiempiStrutturaFasediProduzionePrevista(RigheDati))
            End While

            ' An order with no phases yields an empty list, which is distinct from the Nothing
            ' returned on error.
            Return ListaFasi

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Inserisce i dati della fase di produzione prevista per il processo dalla chiave dell'Ordine
    ''' </summary>
    Public Function InserisciFaseDiProduzionePrevista(ByVal ChiaveOrdine As String,
                                                      ByVal CodiceFase As String, ByVal CodiceProdotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal CentroDiLavoro As String,
                                                      ByVal TempoAttrezzaggio As Decimal, ByVal TempoManodopera As Decimal, ByVal NumeroAddetti As Integer, ByVal TempoMacchina As Decimal,
                                                      ByVal NumeroMacchine As Decimal, ByVal TempoSovrapposizione As Decimal, ByVal OperazioneEsterna As Boolean, ByVal CodiceAttrezzo As String,
                                                      ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal LineaProduzione As String, ByVal Reparto As String) As Integer

        ' The connection is created before Try so the Finally block can always reach it, even when
        ' Open fails.
        Dim DBdata As New Odbc.OdbcConnection, DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            '- Inizializzazione delle Transazione (connessione condivisa fra l'altro...)
            DBdataTran = DBdata.BeginTransaction()

            ' The inner insert runs inside the transaction just begun, so the key read and the
            ' INSERT are committed or undone together.
            Dim ValoreChiaveFase As Integer

            ' Delegates to the overload that takes a connection and a transaction; that overload
            ' computes the unit times and calls InserisciFaseDiProduzionePrevista_Dati.
            ValoreChiaveFase = InserisciFaseDiProduzionePrevista(DBdata, DBdataTran, ChiaveOrdine, CodiceFase, CodiceProdotto, UnitaMisura, Quantita, CentroDiLavoro,
                                                                 TempoAttrezzaggio, TempoManodopera, NumeroAddetti, TempoMacchina, NumeroMacchine,
                                                                 TempoSovrapposizione, OperazioneEsterna, CodiceAttrezzo, DataInizio, DataFine,
                                                                 Sequenza, LineaProduzione, Reparto)

            ' The inner overloads report failure as -1 instead of throwing; turning that into an
            ' exception sends control to Catch, where the transaction is rolled back.
            If ValoreChiaveFase <= 0 Then
                Throw New Exception("er_InserisciFaseDiProduzionePrevista")
            End If

            '- Chiusura della Transazione
            DBdataTran.Commit()
            ' Finally closes only when the state is not Closed, so closing here after the commit
            ' does not conflict with it.
            DBdata.Close()
            Return ValoreChiaveFase

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' -1 signals failure, because valid keys computed by the _Dati overload start at 1.
            Return -1

        Finally

            '- Chiusura Forzata della Connessione al DB Dati nel caso sia ancora previsto il collegamento
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inserisce i dati della fase di produzione prevista per il processo dalla chiave dell'Ordine (overload)
    ''' </summary>
    Public Function InserisciFaseDiProduzionePrevista(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                      ByVal ChiaveOrdine As String,
                                                      ByVal CodiceFase As String, ByVal CodiceProdotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal CentroDiLavoro As String,
                                                      ByVal TempoAttrezzaggio As Decimal, ByVal TempoManodopera As Decimal, ByVal NumeroAddetti As Integer, ByVal TempoMacchina As Decimal,
                                                      ByVal NumeroMacchine As Decimal, ByVal TempoSovrapposizione As Decimal, ByVal OperazioneEsterna As Boolean, ByVal CodiceAttrezzo As String,
                                                      ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal LineaProduzione As String, ByVal Reparto As String) As Integer

        ' This overload does not roll back or close anything; that is left to whoever owns the
        ' connection and the transaction.
        Try

            ' Unit times are the totals divided by the quantity. For example, TempoManodopera 30
            ' with Quantita 12 gives 2.5 per unit. A Quantita of 0 makes Decimal.Divide throw
            ' DivideByZeroException, which is caught below, so no row is written and -1 is
            ' returned.
            Dim TempoManodoperaUnitario As Decimal = Decimal.Divide(TempoManodopera, Quantita)
            Dim TempoMacchinaUnitario As Decimal = Decimal.Divide(TempoMacchina, Quantita)

            Dim ValoreChiaveFase As Integer

            ' Both the totals and the derived unit times are passed on, so the row stores each
            ' pair.
            ValoreChiaveFase = InserisciFaseDiProduzionePrevista_Dati(DBdata, DBdataTran, ChiaveOrdine, CodiceFase, CodiceProdotto, UnitaMisura, Quantita, CentroDiLavoro,
                                                                      TempoAttrezzaggio, TempoManodopera, NumeroAddetti, TempoMacchina, NumeroMacchine,
                                                                      TempoSovrapposizione, OperazioneEsterna, CodiceAttrezzo, DataInizio, DataFine,
                                                                      Sequenza, LineaProduzione, Reparto, TempoManodoperaUnitario, TempoMacchinaUnitario)

            ' A non-positive key from the _Dati overload is turned into an exception so it is
            ' logged here as well before -1 is returned.
            If ValoreChiaveFase <= 0 Then
                Throw New Exception("er_InserisciFaseDiProduzionePrevista_Dati")
            End If

            Return ValoreChiaveFase

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Inserisce i dati della fase di produzione prevista per il processo dalla chiave dell'Ordine (overload) - dati
    ''' </summary>
    Public Function InserisciFaseDiProduzionePrevista_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                           ByVal ChiaveOrdine As String,
                                                           ByVal CodiceFase As String, ByVal CodiceProdotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal CentroDiLavoro As String,
                                                           ByVal TempoAttrezzaggio As Decimal, ByVal TempoManodopera As Decimal, ByVal NumeroAddetti As Integer, ByVal TempoMacchina As Decimal,
                                                           ByVal NumeroMacchine As Decimal, ByVal TempoSovrapposizione As Decimal, ByVal OperazioneEsterna As Boolean, ByVal CodiceAttrezzo As String,
                                                           ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal LineaProduzione As String, ByVal Reparto As String,
                                                           ByVal TempoManodoperaUnitario As Decimal, ByVal TempoMacchinaUnitario As Decimal) As Integer

        Try

            '- Determinazione del valore della nuova chiave
            Dim ValoreChiaveFase As Integer = 1
            ' The new key is the highest CHIAVE in the whole table plus one, not filtered by
            ' company or order, and it is read inside the caller's transaction.
            Dim sqlQuery As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_fspv"
            Dim cmd As New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            ' ExecuteScalar returns DBNull when the table is empty; concatenating it with "" gives
            ' an empty string, so the key stays 1. With a current MAX of 41, the new key is 42.
            Dim kCausale As String = cmd.ExecuteScalar & ""
            If Not kCausale = "" Then ValoreChiaveFase = Integer.Parse(kCausale) + 1

            '- Salvataggio dei dati della fase del processo
            sqlQuery = "INSERT INTO dt_ordprz_fspv (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            sqlQuery &= "CHIAVEORDINE,CODICEFASE,CODICEPRODOTTO,UM,QUANTITA,CENTRODILAVORO,"
            sqlQuery &= "TEMPOATTREZZAGGIO,TEMPOMANODOPERA,NUMEROADDETTI,TEMPOMACCHINA,NUMEROMACCHINE,TEMPOSOVRAPPOSIZIONE,"
            sqlQuery &= "OPERAZIONEESTERNA,CODICEATTREZZO,DATAINIZIO,DATAFINE,SEQUENZA,LINEAPRODUZIONE,REPARTO,"
            sqlQuery &= "TEMPOMANODOPERAUNITARIO,TEMPOMACCHINAUNITARIO)"

            ' The in-use markers are reset (INUSE 0, USERINUSE and PRGINUSE empty), PWDATA takes
            ' the server timestamp, and PWUTENTE and PWPROGRAMMA are the first two ? placeholders.
            sqlQuery &= " VALUES(0,'','',"
            sqlQuery &= "CURRENT_TIMESTAMP,?,?,"
            ' DITTA goes through Utility.ValidateString before it is quoted, and STATO is written
            ' as an empty string.
            sqlQuery &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "','',"
            sqlQuery &= ValoreChiaveFase & ","
            ' ChiaveOrdine arrives as a string and must parse as a Long; a non-numeric value
            ' throws FormatException, which is caught, so nothing is inserted and -1 is returned.
            sqlQuery &= Long.Parse(ChiaveOrdine) & ","
            sqlQuery &= "'" & Utility.ValidateString(CodiceFase, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "',"
            sqlQuery &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "',"
            ' This third placeholder is the unit of measure, bound below as UM.
            sqlQuery &= "?,"
            ' Decimal.ToString uses the current culture, so Replace turns a comma separator into
            ' the point an SQL literal needs. For example, 2.1234567 rounds to 2.123457, and under
            ' an Italian culture "2,123457" becomes "2.123457". Quantities and counts keep 6
            ' decimals, while times keep 8.
            sqlQuery &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sqlQuery &= "'" & Utility.ValidateString(CentroDiLavoro, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "',"
            sqlQuery &= Math.Round(TempoAttrezzaggio, 8).ToString.Replace(",", ".") & ","
            sqlQuery &= Math.Round(TempoManodopera, 8).ToString.Replace(",", ".") & ","
            ' NumeroAddetti is converted to Decimal so it goes through the same rounding and
            ' formatting as the other numeric columns.
            sqlQuery &= Math.Round(CType(NumeroAddetti, Decimal), 6).ToString.Replace(",", ".") & ","
            sqlQuery &= Math.Round(TempoMacchina, 8).ToString.Replace(",", ".") & ","
            sqlQuery &= Math.Round(NumeroMacchine, 6).ToString.Replace(",", ".") & ","
            sqlQuery &= Math.Round(TempoSovrapposizione, 8).ToString.Replace(",", ".") & ","
            ' The Boolean is stored as quoted lowercase text, either 'true' or 'false'.
            sqlQuery &= "'" & OperazioneEsterna.ToString.ToLower & "',"
            sqlQuery &= "'" & Utility.ValidateString(CodiceAttrezzo, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "',"
            ' DataInizio, DataFine and Sequenza are Integers written as unquoted literals, with no
            ' conversion.
            sqlQuery &= DataInizio & ","
            sqlQuery &= DataFine & ","
            sqlQuery &= Sequenza & ","
            sqlQuery &= "'" & Utility.ValidateString(LineaProduzione, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "',"
            sqlQuery &= "'" & Utility.ValidateString(Reparto, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "',"
            ' The unit times computed by the calling overload are rounded to 8 decimals, like the
            ' totals they derive from.
            sqlQuery &= Math.Round(TempoManodoperaUnitario, 8).ToString.Replace(",", ".") & ","
            sqlQuery &= Math.Round(TempoMacchinaUnitario, 8).ToString.Replace(",", ".") & ")"

            cmd = New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            ' Parameters must be added in placeholder order: PWUTENTE, PWPROGRAMMA, then UM. ODBC
            ' ignores the names, so adding them in another order would silently swap the values.
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("UM", UnitaMisura & "")
            ' Exactly one row must be inserted; any other count becomes an exception, which is
            ' logged, and -1 is returned.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciFaseDiProduzionePrevista_Dati")
            ' The returned key is the one computed before the insert, so callers can link further
            ' rows to the new phase.
            Return ValoreChiaveFase

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Deletes one planned phase by key in its own transaction and returns True only when the inner
    ''' overload succeeded and the commit went through.
    ''' </summary>
    Public Function EliminaFaseDiProduzionePrevista(ByVal ChiaveFase As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection, DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            '- Inizializzazione delle Transazione (connessione condivisa fra l'altro...)
            DBdataTran = DBdata.BeginTransaction()

            ' A False from the inner overload is turned into an exception so the Catch block rolls
            ' the transaction back.
            If EliminaFaseDiProduzionePrevista(DBdata, DBdataTran, ChiaveFase) = False Then
                Throw New Exception("er_EliminaFaseDiProduzionePrevista")
            End If

            '- Chiusura della Transazione
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' The rollback runs only if a transaction was begun; the error is then logged and
            ' False is returned.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            '- Chiusura Forzata della Connessione al DB Dati nel caso sia ancora previsto il collegamento
            If DBdata.State = ConnectionState.Open Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by CHIAVE alone, with no company condition, through Utility.DeleteRecord using the
    ''' caller's connection and transaction.
    ''' </summary>
    Public Function EliminaFaseDiProduzionePrevista(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFase As Integer) As Boolean

        Try

            Dim StrWhere As New Collections.Specialized.StringCollection
            StrWhere.Add("CHIAVE=" & ChiaveFase)

            ' Any result from Utility.DeleteRecord other than 1 is treated as failure, which is
            ' logged, and False is returned.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_fspv", StrWhere, True) <> 1 Then
                Throw New Exception("er_EliminaFaseDiProduzionePrevista")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " Fasi di Produzione Variabili "

    ''' <summary>
    ''' Riempie la struttura dalla riga della tabella dt_ordprz_fasi_variant
    ''' </summary>
    ''' <param name="RigheDati">Riga della tabella </param>
    Private Function RiempiStrutturaVarianteFaseDiProduzione(ByVal RigheDati As IEnumerator(Of DataRow)) As VarianteFaseDiProduzione

        ' Copies eight columns of the enumerator's current row into a new
        ' VarianteFaseDiProduzione, so MoveNext must already have been called. If an assignment
        ' throws, the error is logged and Nothing is returned, and the list builders below still
        ' add that Nothing to their lists.
        Try

            Dim StrutturaTemp As New VarianteFaseDiProduzione
            StrutturaTemp.Chiave = RigheDati.Current("CHIAVE")
            StrutturaTemp.KFase = RigheDati.Current("KFASE")
            StrutturaTemp.KOrdine = RigheDati.Current("KORDINE")
            StrutturaTemp.Variante = RigheDati.Current("VARIANTE")
            StrutturaTemp.Quantita = RigheDati.Current("QUANTITA")
            StrutturaTemp.QuantitaScarti = RigheDati.Current("QUANTITASCARTI")
            StrutturaTemp.QuantitaVersata = RigheDati.Current("QUANTITAVERSATA")
            StrutturaTemp.Stoccaggio = RigheDati.Current("STOCCAGGIO")
            Return StrutturaTemp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera la variante fase produzione dalla chiave di tabella
    ''' </summary>
    Public Function RecuperaVarianteFaseDiProduzione(ByVal Chiave As Integer) As VarianteFaseDiProduzione

        ' The connection is declared before Try so Finally can close it whatever happens after
        ' Open.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            '- Connessione al Data Base
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' This goes through the two-argument overload, so the read runs without a transaction.
            Dim Struttura As VarianteFaseDiProduzione = RecuperaVarianteFaseDiProduzione(DBdata, Chiave)

            DBdata.Close()
            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            '- Chiusura Forzata della Connessione al DB Dati nel caso sia ancora previsto il collegamento
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera la variante fase produzione dalla chiave di tabella
    ''' </summary>
    Public Function RecuperaVarianteFaseDiProduzione(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As VarianteFaseDiProduzione

        Try

            ' Passing Nothing as the transaction makes the three-argument overload build its
            ' command on the bare connection.
            Return RecuperaVarianteFaseDiProduzione(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera la variante fase produzione dalla chiave della variante
    ''' </summary>
    Public Function RecuperaVarianteFaseDiProduzione(ByRef DBdata As Odbc.OdbcConnection,
                                                     ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As VarianteFaseDiProduzione

        Try

            '- Dichiarazione della struttura per l'emissione
            Dim Struttura As New VarianteFaseDiProduzione

            '- Preparazione della query
            Dim sqlQuery As String = "SELECT * FROM dt_ordprz_fasi_variant" _
                                   & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                                   & " AND CHIAVE=" & Chiave

            'Creazione del command
            Dim cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata)
            End If
            ' The DITTA condition accepts rows with no company as well as rows of the current
            ' company, and STATO is not filtered in this lookup.
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Da As New Odbc.OdbcDataAdapter(cmd)
            Dim table As New DataTable()
            Da.Fill(table)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(table.Rows.GetEnumerator(), IEnumerator(Of DataRow))
            While RigheDati.MoveNext()
                ' Each matching row overwrites the previous one, so when several rows match, the
                ' last one read is returned.
                Struttura = RiempiStrutturaVarianteFaseDiProduzione(RigheDati)
            End While

            ' When no row matches, the empty structure created at the start is returned rather
            ' than Nothing, so only an error produces Nothing.
            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera la variante fase produzione dalla chiave della variante
    ''' </summary>
    Public Function RecuperaVarianteFaseDiProduzioneDaVariante(ByRef DBdata As Odbc.OdbcConnection,
                                                               ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFase As Integer, ByVal Variante As String) As VarianteFaseDiProduzione
        ' Finds a variant by phase key plus variant code and returns it the same way as the lookup
        ' by key: an empty structure when nothing matches, and the last row when several match.
        Try

            '- Dichiarazione della struttura per l'emissione
            Dim Struttura As New VarianteFaseDiProduzione

            '- Preparazione della query
            Dim sqlQuery As String = "SELECT * FROM dt_ordprz_fasi_variant" _
                                   & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                                   & " AND KFASE=" & ChiaveFase

            ' The variant code passes through Utility.ValidateString and is quoted in the text,
            ' while the company is bound as a parameter.
            sqlQuery &= " AND VARIANTE='" & Utility.ValidateString(Variante, TelnoVan.TelnoVan.MatchType.CodeOrDescriptCode) & "'"
            'Creazione del command
            Dim cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Da As New Odbc.OdbcDataAdapter(cmd)
            Dim table As New DataTable()
            Da.Fill(table)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(table.Rows.GetEnumerator(), IEnumerator(Of DataRow))
            While RigheDati.MoveNext()
                Struttura = RiempiStrutturaVarianteFaseDiProduzione(RigheDati)
            End While

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Recupera le varianti fase produzione dalla chiave della fase
    ''' </summary>
    Public Function RecuperaVariantiFasediProduzioneDaFase(ByVal KFase As Integer) As ArrayList

        ' Opens a connection for a single read and opens no transaction.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            '- Connessione al Data Base
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBtran As Odbc.OdbcTransaction = Nothing

            ' The list is built before Finally runs, so the connection is closed only after the
            ' result is ready.
            Return RecuperaVariantiFasediProduzioneDaFase(DBdata, DBtran, KFase)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            '- Chiusura Forzata della Connessione al DB Dati nel caso sia ancora previsto il collegamento
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera le varianti fase produzione dalla chiave della fase
    ''' </summary>
    Public Function RecuperaVariantiFasediProduzioneDaFase(ByRef DBdata As Odbc.OdbcConnection, ByVal KFase As Integer) As ArrayList

        Try

            ' Passing Nothing as the transaction makes the three-argument overload run the query
            ' on the bare connection.
            Return RecuperaVariantiFasediProduzioneDaFase(DBdata, Nothing, KFase)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera le varianti fase produzione dalla chiave della fase
    ''' </summary>
    Public Function RecuperaVariantiFasediProduzioneDaFase(ByRef DBdata As Odbc.OdbcConnection,
                                                           ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFase As Integer) As ArrayList

        Try

            Dim ListaVarianti As New ArrayList

            '- Preparazione della query
            Dim sqlQuery As String = "SELECT * FROM dt_ordprz_fasi_variant" _
                                   & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                                   & " AND (STATO IS NULL OR STATO='')"

            ' Only variants with a null or empty STATO are listed, unlike the single lookups
            ' above, which ignore STATO.
            sqlQuery &= " AND KFASE=" & KFase

            'Creazione del command
            Dim cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Da As New Odbc.OdbcDataAdapter(cmd)
            Dim table As New DataTable()
            Da.Fill(table)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(table.Rows.GetEnumerator(), IEnumerator(Of DataRow))
            While RigheDati.MoveNext()
                ' Every row is added in database order, including a Nothing entry if
                ' RiempiStrutturaVarianteFaseDiProduzione fails for that row.
                ListaVarianti.Add(RiempiStrutturaVarianteFaseDiProduzione(RigheDati))
            End While

            ' A phase with no matching variants gives an empty list, whereas Nothing means the
            ' read failed.
            Return ListaVarianti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera le varianti fase produzione dalla chiave dell'ordine
    ''' </summary>
    Public Function RecuperaVariantiFasidiProduzioneDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As ArrayList

        ' Like the lookup by phase, this opens its own connection for one read and closes it in
        ' Finally.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            '- Connessione al Data Base
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBtran As Odbc.OdbcTransaction = Nothing

            ' No transaction is opened, so the read sees only committed data from other
            ' connections.
            Return RecuperaVariantiFasidiProduzioneDaChiaveOrdine(DBdata, DBtran, ChiaveOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            '- Chiusura Forzata della Connessione al DB Dati nel caso sia ancora previsto il collegamento
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera le varianti fase produzione dalla chiave dell'ordine
    ''' </summary>
    Public Function RecuperaVariantiFasidiProduzioneDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer) As ArrayList

        Try

            ' The two-argument form forwards with a Nothing transaction.
            Return RecuperaVariantiFasidiProduzioneDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera le varianti fase produzione dalla chiave dell'ordine
    ''' </summary>
    Public Function RecuperaVariantiFasidiProduzioneDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection,
                                                                   ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As ArrayList

        Try

            Dim ListaVarianti As New ArrayList

            '- Preparazione della query
            Dim sqlQuery As String = "SELECT * FROM dt_ordprz_fasi_variant" _
                                   & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                                   & " AND (STATO IS NULL OR STATO='')"

            ' Variants are selected by the order key stored in KORDINE, with the same company and
            ' STATO conditions as the lookup by phase.
            sqlQuery &= " AND KORDINE=" & ChiaveOrdine
            ' Sorting by KFASE groups the variants of each phase together; no order is set within
            ' one phase.
            sqlQuery &= " ORDER BY KFASE"

            'Creazione del command
            Dim cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sqlQuery, DBdata)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Da As New Odbc.OdbcDataAdapter(cmd)
            Dim table As New DataTable()
            Da.Fill(table)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(table.Rows.GetEnumerator(), IEnumerator(Of DataRow))
            While RigheDati.MoveNext()
                ' The rows arrive sorted by KFASE, so the list keeps variants of the same phase
                ' next to each other.
                ListaVarianti.Add(RiempiStrutturaVarianteFaseDiProduzione(RigheDati))
            End While

            Return ListaVarianti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Inserisce la variante fase di produzione per il processo
    ''' </summary>
    ''' <returns>Chiave della nuova variante</returns>
    Public Function InserisciVarianteFaseDiProduzione(ByVal ChiaveOrdine As String, ByVal KFase As String,
                                                      ByVal Variante As String, ByVal Quantita As Double, ByVal QtaScarti As Decimal,
                                                      ByVal QtaVers As Decimal, ByVal Stoccaggio As Boolean) As Integer

        ' Same pattern as the phase insert wrapper: a dedicated connection and transaction,
        ' committed only when the inner insert returns a positive key.
        Dim DBdata As New Odbc.OdbcConnection, DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            '- Inizializzazione delle Transazione (connessione condivisa fra l'altro...)
            DBdataTran = DBdata.BeginTransaction()

            ' Delegates to the overload that takes the open connection and transaction; a zero or
            ' negative result from it means failure.
            Dim ValoreChiaveVariante As Integer = InserisciVarianteFaseDiProduzione(DBdata, DBdataTran, ChiaveOrdine, KFase, Variante, Quantita, QtaScarti, QtaVers, Stoccaggio)

            ' The failure value is turned into an exception so that Catch performs the rollback.
            If ValoreChiaveVariante <= 0 Then
                Throw New Exception("er_InserisciVarianteFaseDiProduzione")
            End If

            '- Chiusura della Transazione
            DBdataTran.Commit()
            DBdata.Close()
            Return ValoreChiaveVariante

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error is logged first and then the transaction is rolled back, if one was begun.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            ' -1 is the failure value; a successful insert returns the positive key of the new
            ' variant.
            Return -1

        Finally

            '- Chiusura Forzata della Connessione al DB Dati nel caso sia ancora previsto il collegamento
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

#End Region
End Class
