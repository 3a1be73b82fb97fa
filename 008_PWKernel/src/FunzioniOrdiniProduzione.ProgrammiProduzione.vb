' Reads, inserts and updates production program rows in dt_ordprz_prog, with each operation
' offered as layered overloads. The outermost overload opens its own ODBC connection from
' Login.DBAziendaString. For writes it also starts a transaction and opens a second plain
' connection that is passed on as dbDataRead. It then calls the overload that takes a connection
' and an optional transaction, which builds the SQL as text and runs it there. Errors are logged
' through Utility.LogRecord and returned as Nothing, -1 or False rather than rethrown, so every
' caller must check the return value. Inserts and updates can go on to update phase progress,
' order progress and production load, and an insert can also add a MES queue entry, all inside the
' caller's transaction.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniOrdiniProduzione

#Region "Programmi di Produzione"

#Region "Elenco dei programmi"

    ''' <summary>
    ''' Opens a fresh connection with no transaction and delegates. An empty list means nothing
    ''' matched, while Nothing means the connection or the query failed.
    ''' </summary>
    Public Function RecuperaProgrammadiProduzioneDaImpiantiDate(Impianti As List(Of String), DataInizio As Date, DataFine As Date) As System.Collections.Generic.List(Of ProgrammaProduzione)
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passing Nothing as the transaction makes the core overload build a plain command on
            ' this connection.
            Dim listaProgrammi As System.Collections.Generic.List(Of ProgrammaProduzione) = RecuperaProgrammadiProduzioneDaImpiantiDate(DBdata, Nothing, Impianti, DataInizio, DataFine)
            DBdata.Close()
            Return listaProgrammi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both the success and failure paths. The state check skips a connection that
            ' the success path already closed or that never opened.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's already open connection without a transaction. The caller keeps ownership
    ''' of the connection and must close it, because this overload never does.
    ''' </summary>
    Public Function RecuperaProgrammadiProduzioneDaImpiantiDate(ByRef DBdata As System.Data.Odbc.OdbcConnection, Impianti As List(Of String), DataInizio As Date, DataFine As Date) As System.Collections.Generic.List(Of ProgrammaProduzione)
        Try
            Return RecuperaProgrammadiProduzioneDaImpiantiDate(DBdata, Nothing, Impianti, DataInizio, DataFine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core query. Returns the programs of the current company, or of no company, whose STATO is
    ''' empty. An optional plant list restricts the rows further. DATAINIZIO must fall between the
    ''' start of DataInizio's day and the last second of DataFine's day, forecasts are excluded, and
    ''' the rows come back sorted by start.
    ''' </summary>
    Public Function RecuperaProgrammadiProduzioneDaImpiantiDate(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Impianti As List(Of String), DataInizio As Date, DataFine As Date) As System.Collections.Generic.List(Of ProgrammaProduzione)
        Try
            Dim listaProgrammi As New System.Collections.Generic.List(Of ProgrammaProduzione)
            Dim SQL As String = "SELECT * FROM dt_ordprz_prog"
            ' Rows with a NULL or empty DITTA are shared by every company, so they are returned
            ' whatever Login.Azienda is.
            SQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Rows whose STATO holds any value are left out; both inserts below write STATO as an
            ' empty string, so new programs pass this filter.
            SQL &= " AND (STATO IS NULL OR STATO='')"
            ' A Nothing or empty plant list adds no plant condition, so programs of all plants are
            ' returned.
            If Impianti IsNot Nothing AndAlso Impianti.Count > 0 Then
                ' Each code goes through ValidateString and is then quoted. For example,
                ' {"A1","B2"} produces IMPIANTO IN ('A1','B2').
                SQL &= " AND IMPIANTO IN ('" & String.Join("','", Impianti.Select(Function(I) Utility.ValidateString(I))) & "')" 'PARAMETRI
            End If
            ' Only the date part of each bound is used, with a fixed time appended. A DataFine
            ' carrying any time of day still includes that whole day up to 23:59:59.
            SQL &= " AND DATAINIZIO>='" & DataInizio.ToString("yyyy-MM-dd") & " 00:00:00'" 'PARAMETRI
            SQL &= " AND DATAINIZIO<='" & DataFine.ToString("yyyy-MM-dd") & " 23:59:59'" 'PARAMETRI
            ' 'L' is the code the insert and update methods below write for
            ' StatoOrdineProduzione.Previsione.
            SQL &= " AND STATOPROGRAMMA<>'L'" 'Escludo quelli di tipo previsione
            SQL &= " ORDER BY DATAINIZIO"
            Dim ODBCcmd As System.Data.Odbc.OdbcCommand = Nothing
            ' When a transaction is supplied, the command is bound to it so the read runs inside
            ' the caller's pending transaction.
            If DBdataTran IsNot Nothing Then
                ODBCcmd = New System.Data.Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            Else
                ODBCcmd = New System.Data.Odbc.OdbcCommand(SQL, DBdata)
            End If
            Dim ODBCdap As New System.Data.Odbc.OdbcDataAdapter(ODBCcmd)
            Dim DataSetProgetti As New DataTable
            ODBCdap.Fill(DataSetProgetti)
            For Each DRprogetto As DataRow In DataSetProgetti.Rows
                ' Each row becomes one ProgrammaProduzione through
                ' RiempiStrutturaProgrammaProduzione, keeping the DATAINIZIO order of the query.
                listaProgrammi.Add(RiempiStrutturaProgrammaProduzione(DRprogetto))
            Next
            Return listaProgrammi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i programmi di produzione aperti nella finestra
    ''' </summary>
    ''' <param name="Impianti">Elenco impianti separati dalla virgola</param>
    ''' <param name="DataLimite">Data limite inserita nel filtro</param>
    ''' <param name="CodiceCommessa">Filtro commessa</param>
    ''' <param name="LineeDiProduzione">Filtro linea di produzione, separati da virgola</param>
    Public Function RecuperaProgrammiDiProduzioneDaPrelevare(Impianti As String, DataLimite As Date, CodiceCommessa As String, LineeDiProduzione As String, DisabilitaControlloPrel As Boolean) As ArrayList
        ' Same wrapper pattern as the list query above: a fresh connection, no transaction, and
        ' Nothing on any failure. The result is an untyped ArrayList of ProgrammaProduzione.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim listaProgrammi As ArrayList = RecuperaProgrammiDiProduzioneDaPrelevare(DBdata, Nothing, Impianti, DataLimite, CodiceCommessa, LineeDiProduzione, DisabilitaControlloPrel)
            DBdata.Close()
            Return listaProgrammi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera i programmi di produzione aperti nella finestra
    ''' </summary>
    ''' <param name="Impianti">Elenco impianti separati dalla virgola</param>
    ''' <param name="DataLimite">Data limite inserita nel filtro</param>
    ''' <param name="CodiceCommessa">Filtro commessa</param>
    ''' <param name="LineeDiProduzione">Filtro linea di produzione, separati da virgola</param>
    Public Function RecuperaProgrammiDiProduzioneDaPrelevare(ByRef DBdata As System.Data.Odbc.OdbcConnection, Impianti As String, DataLimite As Date, CodiceCommessa As String, LineeDiProduzione As String, DisabilitaControlloPrel As Boolean) As ArrayList
        ' Runs on the caller's open connection without a transaction; the caller closes it.
        Try
            Return RecuperaProgrammiDiProduzioneDaPrelevare(DBdata, Nothing, Impianti, DataLimite, CodiceCommessa, LineeDiProduzione, DisabilitaControlloPrel)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i programmi di produzione aperti nella finestra
    ''' </summary>
    ''' <param name="Impianti">Elenco impianti separati dalla virgola</param>
    ''' <param name="DataLimite">Data limite inserita nel filtro</param>
    ''' <param name="CodiceCommessa">Filtro commessa</param>
    ''' <param name="LineeDiProduzione">Filtro linea di produzione, separati da virgola</param>
    Public Function RecuperaProgrammiDiProduzioneDaPrelevare(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Impianti As String, DataLimite As Date, CodiceCommessa As String, LineeDiProduzione As String, DisabilitaControlloPrel As Boolean) As ArrayList
        ' Core query for programs that still need components picked. It applies the company and
        ' STATO rules of the list query, requires one of the given plants, a start before the end
        ' of DataLimite's day, and a quantity still to be versata. Unless the check is disabled,
        ' it also requires a component line with something left to pick.
        Try
            Dim listaProgrammi As New ArrayList
            ' The LEFT JOIN brings in the order columns so the job order filter can be applied.
            ' Without that filter, programs with no matching order row are still returned.
            Dim SQL As String = "SELECT * FROM dt_ordprz_prog AS PROG LEFT JOIN dt_ordprz AS PROD ON PROG.CHIAVEORDINE = PROD.CHIAVE"
            SQL &= " WHERE (PROG.DITTA IS NULL OR PROG.DITTA='' OR PROG.DITTA='" & Login.Azienda & "') AND (PROG.STATO IS NULL OR PROG.STATO='')"
            ' Impianti is a comma-separated string and empty entries are dropped, so "A1,,B2"
            ' yields A1 and B2. A Nothing string makes Split throw, which the catch turns into a
            ' Nothing result.
            SQL &= " AND PROG.IMPIANTO IN (" & Impianti.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToSqList(Login) & ")" 'PARAMETRI
            ' Programs whose AVANZPRELIEVO equals 2 are excluded; the insert below starts every
            ' program at 0.
            SQL &= " AND PROG.AVANZPRELIEVO<>" & 2 'PARAMETRI
            ' There is no lower bound, so programs started on any earlier day are included. The
            ' comparison is strict, so a start at exactly 23:59:59 of DataLimite is left out.
            SQL &= " AND PROG.DATAINIZIO<'" & DataLimite.ToString("yyyy-MM-dd") & " 23:59:59'" 'PARAMETRI
            ' 'F' is the code written for FinitoConfermato, so confirmed finished programs are
            ' excluded along with forecasts.
            SQL &= " AND PROG.STATOPROGRAMMA NOT IN ('L','F')" 'DA INPUT PARAMETRO
            ' For example, a program of 100 with 100 already versata drops out, while one with 60
            ' versata stays.
            SQL &= " AND PROG.QUANTITA-PROG.QUANTITAVERSATA>0"

            ' se sto in modalità di prelievo rapido (cioè il prelievo dei componenti lo faccio a livello di commessa
            ' filtrando direttamente sulla mancanza di componenti da prelevare non devo cercare la presenza effettiva di realizzazioni da prelevare
            If Not DisabilitaControlloPrel Then
                ' A component line counts only when QUANTITA minus QUANTITAPRELEVATA minus
                ' QUANTITAIMPEGNATA is positive. For example, 10 - 6 - 4 = 0 does not count, while
                ' 10 - 6 - 3 = 1 does.
                SQL &= " AND EXISTS (SELECT 1 FROM dt_ordprz_dis AS DIS WHERE DIS.CHIAVEORDINE = PROG.CHIAVEORDINE AND (DIS.QUANTITA - DIS.QUANTITAPRELEVATA - DIS.QUANTITAIMPEGNATA) > 0)"
            End If

            ' In Visual Basic a Nothing string compares equal to "", so both Nothing and empty
            ' skip the line filter.
            If LineeDiProduzione <> "" Then
                ' Single quotes are doubled first, then each comma becomes a quote-comma-quote
                ' separator, so "L1,L2" becomes IN ('L1','L2').
                SQL &= " AND PROG.LINEAPRODUZIONE IN ('" & LineeDiProduzione.Trim.Replace("'", "''").Replace(",", "','") & "')" 'PARAMETRI
            End If
            ' A Nothing, empty or all-blank job order code skips the filter.
            If If(CodiceCommessa, "").Trim <> "" Then
                ' The equality fails on a NULL from the LEFT JOIN, so this filter keeps only
                ' programs whose order row carries this job order code.
                SQL &= " AND PROD.CODICECOMMESSA = '" & Utility.ValidateString(CodiceCommessa) & "'"
            End If
            SQL &= " ORDER BY PROG.DATAINIZIO"
            Dim ODBCcmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                ODBCcmd = New System.Data.Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            Else
                ODBCcmd = New System.Data.Odbc.OdbcCommand(SQL, DBdata)
            End If
            Dim ODBCdap As New System.Data.Odbc.OdbcDataAdapter(ODBCcmd)
            Dim DataSetProgetti As New DataTable
            ODBCdap.Fill(DataSetProgetti)
            ' Rows are mapped one by one in DATAINIZIO order, exactly as in the list query.
            For Each DRprogetto As DataRow In DataSetProgetti.Rows
                listaProgrammi.Add(RiempiStrutturaProgrammaProduzione(DRprogetto))
            Next
            Return listaProgrammi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Inserimento"

    ''' <summary>
    ''' Inserisce un record all'interno della tabella dt_ordprz_prog.
    ''' </summary>
    ''' <returns>-1 in caso di errore, la chiave del programma altrimenti</returns>
    Public Function InserisciProgrammaProduzione(ChiaveOrdine As Integer, ChiaveFase As Integer, CodiceProdotto As String, UM As String,
                                                 Quantita As Decimal, Impianto As String, LineaProduzione As String, Reparto As String, DataInizio As Date, DataFine As Date, Turno As String,
                                                 NumeroOperai As Decimal, NumeroMacchine As Decimal, Avanzamento As String, OperazioneEsterna As Boolean, StatoProgramma As StatoOrdineProduzione,
                                                 AggFase As Boolean, AggOrdine As Boolean, RicalcolaCaricoProd As Boolean, Efficienza As Decimal) As Integer
        ' DBdata carries the transaction that holds every write, and DBdata2 is a separate plain
        ' connection passed on as dbDataRead. Both are opened before any work begins, and the two
        ' are closed on every path.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBdata2 As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBdata2.ConnectionString = Login.DBAziendaString
            DBdata2.Open()
            Dim ChiaveRecordInseritoOK As Integer = InserisciProgrammaProduzione(DBdata2, DBdata, DBdataTran, ChiaveOrdine, ChiaveFase, CodiceProdotto, UM,
                                                                                 Quantita, Impianto, LineaProduzione, Reparto, DataInizio, DataFine, Turno,
                                                                                 NumeroOperai, NumeroMacchine, Avanzamento, OperazioneEsterna, StatoProgramma, AggFase, AggOrdine, RicalcolaCaricoProd, Efficienza)
            ' A key of zero or less means the inner chain failed and has already logged the error.
            ' Throwing here sends control to the rollback.
            If ChiaveRecordInseritoOK <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione")
            ' The commit happens only after the row and every requested cascading update have
            ' succeeded, so either all of them persist or none do.
            DBdataTran.Commit()
            DBdata.Close()
            DBdata2.Close()
            Return ChiaveRecordInseritoOK
        Catch ex As Exception
            ' The transaction is still Nothing if opening DBdata failed, and then there is nothing
            ' to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdata2.State <> ConnectionState.Closed Then
                DBdata2.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un record all'interno della tabella dt_ordprz_prog.
    ''' </summary>
    ''' <returns>-1 in caso di errore, la chiave del programma altrimenti</returns>
    Public Function InserisciProgrammaProduzione(ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ChiaveOrdine As Integer, ChiaveFase As Integer, CodiceProdotto As String,
                                                 UM As String, Quantita As Decimal, Impianto As String, LineaProduzione As String, Reparto As String, DataInizio As Date, DataFine As Date, Turno As String,
                                                 NumeroOperai As Decimal, NumeroMacchine As Decimal, Avanzamento As String, OperazioneEsterna As Boolean, StatoProgramma As StatoOrdineProduzione,
                                                 AggFase As Boolean, AggOrdine As Boolean, RicalcolaCaricoProd As Boolean, Efficienza As Decimal) As Integer
        ' The steps run in a fixed order: insert the row, then optionally update phase progress,
        ' order progress and the production load for the new key, and finally add a MES queue
        ' entry. Any failure throws and returns -1. Writes already done stay pending in
        ' DBdataTran, and the owner of the transaction must roll them back.
        Try
            Dim ChiaveRecordInseritoOK As Integer = InserisciProgrammaProduzione_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveFase, CodiceProdotto, UM,
                                                                                 Quantita, Impianto, LineaProduzione, Reparto, DataInizio, DataFine, Turno,
                                                                                 NumeroOperai, NumeroMacchine, Avanzamento, OperazioneEsterna, StatoProgramma, Efficienza)
            ' InserisciProgrammaProduzione_Dati returns -1 on failure, so no follow-up step runs
            ' without a new key.
            If ChiaveRecordInseritoOK <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione_Dati")

            ' Phase progress uses the ChiaveFase argument as passed, not a value read back from
            ' the table.
            If AggFase AndAlso Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
            ' dbDataRead is handed only to the order progress update; every write still goes
            ' through DBdata and DBdataTran.
            If AggOrdine AndAlso Not AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
            ' The load recalculation receives the newly generated program key.
            If RicalcolaCaricoProd AndAlso Not RicalcolaCaricoProduzioneProgramma(DBdata, DBdataTran, ChiaveRecordInseritoOK, "") Then Throw New Exception("er_RicalcolaCaricoProduzioneProgramma")

            Dim funzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            ' se l'impianto è valorizzato prelevo l'impianto di produzione.
            If If(Impianto, "").Trim <> "" Then
                ' The plant lookup runs inside the transaction. A plant code with no record comes
                ' back with an empty Codice and aborts the whole insert.
                Dim impiantoOrd As FunzioniAnagrafiche.ImpiantoProduzione = funzioniAnagrafiche.RecuperaImpiantoProduzione(DBdata, DBdataTran, Impianto)
                If If(impiantoOrd.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & Impianto)
                ' se l'impianto non è gestito dal MES, non lo inserisco
                If impiantoOrd.AbilitaMES Then
                    ' A program with no order key of 1 or more is never queued, even on a plant
                    ' with MES enabled.
                    If ChiaveOrdine > 0 Then
                        ' per inserire correttamente nella coda devo recuperare la priorità e la chiave dell'ordine
                        Dim ordineProduzione As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        ' The queue entry takes the new program key, the order key and priority
                        ' read from the order, the plant code from the lookup, and the program
                        ' quantity.
                        If Not funzioniAnagrafiche.InserisciOrdInCoda(DBdata, DBdataTran, ChiaveRecordInseritoOK, ordineProduzione.Chiave, impiantoOrd.Codice, Quantita, ordineProduzione.Priorita) Then Throw New Exception("er_InserisciOrdInCoda_" & ChiaveRecordInseritoOK)
                    End If
                End If
            End If


            Return ChiaveRecordInseritoOK
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    '''     Inserisce un record all'interno della tabella dt_ordprz_prog. Restituisce -1 in caso di errore.
    ''' </summary>
    ''' <returns>La chiave di programma inserita</returns>
    Private Function InserisciProgrammaProduzione_Dati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ChiaveOrdine As Integer, ChiaveFase As Integer, CodiceProdotto As String, UM As String,
                                                 Quantita As Decimal, Impianto As String, LineaProduzione As String, Reparto As String, DataInizio As Date, DataFine As Date, Turno As String,
                                                 NumeroOperai As Decimal, NumeroMacchine As Decimal, Avanzamento As String, OperazioneEsterna As Boolean, StatoProgramma As StatoOrdineProduzione, Efficienza As Decimal) As Integer
        Try
            ' The new key is one more than the current maximum, so a maximum of 41 gives 42. When
            ' MAX returns no value, the string below is empty and the key stays at 1.
            Dim ChiaveNuovoProgramma As Integer = 1
            Dim OdbcSQL As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_prog"
            Dim OdbcCmd As New System.Data.Odbc.OdbcCommand(OdbcSQL, DBdata, DBdataTran)
            Dim MaxChiaveProgramma As String = OdbcCmd.ExecuteScalar & ""
            If MaxChiaveProgramma <> "" Then ChiaveNuovoProgramma = Integer.Parse(MaxChiaveProgramma) + 1
            ' The column list and the VALUES built below must stay in the same order; each
            ' appended piece fills the next column.
            OdbcSQL = "INSERT INTO dt_ordprz_prog (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            OdbcSQL &= "CHIAVEORDINE,CHIAVEFASE,CODICEPRODOTTO,UM,QUANTITA,QUANTITAPRODOTTA,QUANTITACONTROLLATA,QUANTITASCARTI,QUANTITARECUPERATA,QUANTITANONRECUPERATA,QUANTITAVERSATA,"
            OdbcSQL &= "IMPIANTO,LINEAPRODUZIONE,REPARTO,DATAINIZIO,DATAFINE,TURNO,NUMEROOPERAI,NUMEROMACCHINE,AVANZAMENTO,OPERAZIONEESTERNA,TOTALEORE,TOTOREPAUSAOR,TOTOREPAUSAST,STATOPROGRAMMA,AVANZPRELIEVO,"
            OdbcSQL &= "ORDINAMENTO,OREFORZATE,EFFICIENZA)"
            ' INUSE is set to 0, and USERINUSE and PRGINUSE are empty strings.
            OdbcSQL &= " VALUES(0,'','',"
            ' PWDATA comes from the database clock, while the user, application and company come
            ' from Login. STATO is empty, which keeps the row visible to both read queries above.
            OdbcSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            OdbcSQL &= ChiaveNuovoProgramma & ","
            OdbcSQL &= ChiaveOrdine & ","
            OdbcSQL &= ChiaveFase & ","
            OdbcSQL &= "'" & Utility.ValidateString(CodiceProdotto) & "',"
            OdbcSQL &= "'" & If(UM, "").Replace("'", "''") & "',"
            ' Rounded to 6 decimals and formatted in the current culture, then any comma becomes a
            ' point. For example, 12,5 under an Italian culture is written as 12.5.
            OdbcSQL &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' QUANTITAPRODOTTA, QUANTITACONTROLLATA, QUANTITASCARTI, QUANTITARECUPERATA,
            ' QUANTITANONRECUPERATA and QUANTITAVERSATA all start at zero.
            OdbcSQL &= "0,0,0,0,0,0,"
            OdbcSQL &= "'" & Utility.ValidateString(Impianto) & "',"
            OdbcSQL &= "'" & Utility.ValidateString(LineaProduzione) & "',"
            OdbcSQL &= "'" & Utility.ValidateString(Reparto) & "',"
            ' The invariant culture keeps the date and time text in the same form under any user
            ' locale.
            OdbcSQL &= "'" & DataInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            OdbcSQL &= "'" & DataFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            OdbcSQL &= "'" & Utility.ValidateString(Turno) & "',"
            ' Workers and machines are rounded to 2 decimals, with the same comma-to-point
            ' conversion as the quantity.
            OdbcSQL &= Math.Round(NumeroOperai, 2).ToString.Replace(",", ".") & ","
            OdbcSQL &= Math.Round(NumeroMacchine, 2).ToString.Replace(",", ".") & ","
            OdbcSQL &= "'" & If(Avanzamento, "").Replace("'", "''") & "',"
            ' The Boolean is stored as the text 'true' or 'false'.
            OdbcSQL &= "'" & OperazioneEsterna.ToString.ToLower & "',"
            ' TOTALEORE, TOTOREPAUSAOR and TOTOREPAUSAST start at zero.
            OdbcSQL &= "0,0,0,"
            ' Maps the enum to single-letter codes. NonIniziato and any unlisted value are both
            ' stored as an empty string, so they cannot be told apart when read back.
            Select Case StatoProgramma
                Case StatoOrdineProduzione.Confermato
                    OdbcSQL &= "'C',"
                Case StatoOrdineProduzione.Rilasciato
                    OdbcSQL &= "'R',"
                Case StatoOrdineProduzione.Incorso
                    OdbcSQL &= "'I',"
                Case StatoOrdineProduzione.Pausa
                    OdbcSQL &= "'P',"
                Case StatoOrdineProduzione.InProduzione
                    OdbcSQL &= "'V',"
                Case StatoOrdineProduzione.InFasePrincipale
                    OdbcSQL &= "'W',"
                Case StatoOrdineProduzione.FinitoConfermato
                    OdbcSQL &= "'F',"
                Case StatoOrdineProduzione.NonIniziato
                    OdbcSQL &= "'',"
                Case StatoOrdineProduzione.Previsione
                    OdbcSQL &= "'L',"
                Case Else
                    OdbcSQL &= "'',"
            End Select
            ' AVANZPRELIEVO starts at 0, which passes the AVANZPRELIEVO<>2 filter of the picking
            ' query.
            OdbcSQL &= 0 & ","
            ' ORDINAMENTO is computed by the database as one above the highest value for the same
            ' order, or 1 for its first program. For example, existing values 1, 2 and 3 give 4.
            OdbcSQL &= "(SELECT COALESCE(MAX(ORDINAMENTO)+1,1) FROM dt_ordprz_prog AS NEWORD WHERE CHIAVEORDINE=" & ChiaveOrdine & "),"
            ' OREFORZATE starts at 0.
            OdbcSQL &= "0,"
            ' Efficienza is formatted by the ToSql extension with a precision argument of 6.
            OdbcSQL &= Efficienza.ToSql(6)
            OdbcSQL &= ")"
            OdbcCmd = New System.Data.Odbc.OdbcCommand(OdbcSQL, DBdata, DBdataTran)
            ' Exactly one row must be inserted; any other count counts as a failure.
            If OdbcCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciProgrammaProduzione")
            Return ChiaveNuovoProgramma
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region


#Region "Modifica"

    ''' <summary>
    ''' Aggiorna un record all'interno della tabella dt_ordprz_prog.
    ''' </summary>
    ''' <returns>True in caso di successo, false altrimenti</returns>
    Public Function ModificaProgrammaProduzione(ChiaveProgramma As Integer,
                                                Quantita As Decimal, DataInizio As Date, DataFine As Date, NumeroOperai As Decimal,
                                                StatoProgramma As StatoOrdineProduzione, AggFase As Boolean, AggOrdine As Boolean, RicalcolaCaricoProd As Boolean, Impianto As String, Efficienza As Decimal) As Boolean
        ' Same two-connection, single-transaction wrapper as the insert. A False result from the
        ' inner overload is turned into an exception so that the catch rolls back.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBdata2 As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBdata2.ConnectionString = Login.DBAziendaString
            DBdata2.Open()
            ' primo step: ModificaProgrammaProduzione
            If Not ModificaProgrammaProduzione(DBdata2, DBdata, DBdataTran, ChiaveProgramma,
                                               Quantita, DataInizio, DataFine, NumeroOperai,
                                               StatoProgramma, AggFase, AggOrdine, RicalcolaCaricoProd, Impianto, Efficienza) Then
                Throw New Exception("er_ModificaProgrammaProduzione")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            DBdata2.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdata2.State <> ConnectionState.Closed Then
                DBdata2.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna un record all'interno della tabella dt_ordprz_prog.
    ''' </summary>
    ''' <returns>True in caso di successo, false altrimenti</returns>
    Public Function ModificaProgrammaProduzione(ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ChiaveProgramma As Integer,
                                                Quantita As Decimal, DataInizio As Date, DataFine As Date, NumeroOperai As Decimal,
                                                StatoProgramma As StatoOrdineProduzione, AggFase As Boolean, AggOrdine As Boolean, RicalcolaCaricoProd As Boolean, Impianto As String, Efficienza As Decimal) As Boolean
        Try
            ' The program is read first, so an unknown key fails before any update runs. The phase
            ' and order keys used by the cascades come from this stored row, not from parameters.
            Dim ProgrammaProd As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma)
            If ProgrammaProd.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")
            ' Only the audit fields, quantity, worker count, dates, plant, state, forced hours and
            ' efficiency are rewritten. Progress quantities and ordering are left as stored.
            Dim sql As String = "UPDATE dt_ordprz_prog"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE='" & Login.Utente & "',"
            sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sql &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sql &= " NUMEROOPERAI=" & Math.Round(NumeroOperai, 2).ToString.Replace(",", ".") & ","
            sql &= " DATAINIZIO='" & DataInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            sql &= " DATAFINE='" & DataFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' The plant is overwritten on every call, but unlike the insert, no MES queue entry is
            ' added or changed here.
            sql &= " IMPIANTO='" & Utility.ValidateString(Impianto) & "',"
            ' Uses the same enum-to-code mapping as the insert, so a state written by one is read
            ' the same way by the other.
            Select Case StatoProgramma
                Case StatoOrdineProduzione.Confermato
                    sql &= " STATOPROGRAMMA='C',"
                Case StatoOrdineProduzione.Rilasciato
                    sql &= " STATOPROGRAMMA='R',"
                Case StatoOrdineProduzione.Incorso
                    sql &= " STATOPROGRAMMA='I',"
                Case StatoOrdineProduzione.Pausa
                    sql &= " STATOPROGRAMMA='P',"
                Case StatoOrdineProduzione.InProduzione
                    sql &= " STATOPROGRAMMA='V',"
                Case StatoOrdineProduzione.InFasePrincipale
                    sql &= " STATOPROGRAMMA='W',"
                Case StatoOrdineProduzione.FinitoConfermato
                    sql &= " STATOPROGRAMMA='F',"
                Case StatoOrdineProduzione.NonIniziato
                    sql &= " STATOPROGRAMMA='',"
                Case StatoOrdineProduzione.Previsione
                    sql &= " STATOPROGRAMMA='L',"
                Case Else
                    sql &= " STATOPROGRAMMA='',"
            End Select
            ' come dagli altri punti in cui agisce il programma di produzione (inserisci, elimina) resetto sempre le ore forzate, se no non eliminabile
            sql &= " OREFORZATE=0,"
            ' Efficienza goes through ToSql without the precision argument that the insert passes.
            sql &= " EFFICIENZA = " & Efficienza.ToSql()
            sql &= " WHERE CHIAVE=" & ChiaveProgramma
            Dim OdbcCmd As New System.Data.Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            ' The update must touch exactly one row; with a unique CHIAVE, zero rows means the
            ' program vanished after it was read.
            If OdbcCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_Dati")
            If AggFase AndAlso Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ProgrammaProd.ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
            If AggOrdine AndAlso Not AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, ProgrammaProd.ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
            ' The object passed here was read before the UPDATE, so its fields hold the values
            ' stored before this call.
            If RicalcolaCaricoProd AndAlso Not RicalcolaCaricoProduzioneProgramma(DBdata, DBdataTran, ProgrammaProd, "") Then Throw New Exception("er_RicalcolaCaricoProduzioneProgramma")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the five-argument overload in a transaction with a separate read connection. A False
    ''' result from that overload is thrown so the catch rolls back, logs the error and returns
    ''' False.
    ''' </summary>
    Public Function ModificaImpiantoProgrammaProduzione(ChiaveProgramma As Integer, Impianto As String) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBdata2 As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBdata2.ConnectionString = Login.DBAziendaString
            DBdata2.Open()
            If Not ModificaImpiantoProgrammaProduzione(DBdata2, DBdata, DBdataTran, ChiaveProgramma, Impianto) Then
                Throw New Exception("er_ModificaInpiantoProgrammaProduzione_" & ChiaveProgramma)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            DBdata2.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdata2.State <> ConnectionState.Closed Then
                DBdata2.Close()
            End If
        End Try

    End Function

#End Region

#End Region

End Class
