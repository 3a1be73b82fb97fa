' Reads deadline rows from the dt_scad table over ODBC and turns each row into a Scadenza through
' RiempiStrutturaScadenza, returning a list, a single record or, in one case, a count-based
' stResult. Each lookup has up to three overloads: one that opens and closes its own connection
' from Login.DBAziendaString, one that takes an already open connection, and one that also takes
' an optional transaction. The first two delegate to the transaction-aware one, which builds the
' SQL, creates the command, fills a DataTable and maps the rows. Most queries filter on company
' through Login.Azienda but also accept rows whose DITTA is null or empty. Exceptions are logged
' with Login.Utente and turned into Nothing or stResult.Eccezione, so callers must check the
' return value instead of catching.
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Delegates with no transaction; a Nothing result means the lookup failed, while an effect
    ''' with no deadlines gives an empty list.
    ''' </summary>
    Public Function PrelevaListaScadenzeDaKEffetto(ByRef DBdata As OdbcConnection, ByVal KEffetto As Int32) As ArrayList

        '***************************************************************************
        'trova il dati delle scadenze
        '
        'INPUT
        '
        'KEffetto   =   Chiave dell'effetto dal quale prelevare le scadenze
        '
        'OUTPUT
        'ArrayList  =   lista delle scadenze trovate
        '***************************************************************************
        Try
            Return PrelevaListaScadenzeDaKEffetto(DBdata, Nothing, KEffetto)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every deadline of the effect without filtering on STATO, so closed or cancelled rows
    ''' are included as well, unlike the open-deadline searches below.
    ''' </summary>
    Public Function PrelevaListaScadenzeDaKEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEffetto As Int32) As ArrayList

        '***************************************************************************
        'trova il dati delle scadenze
        '
        'INPUT
        '
        'KEffetto   =   Chiave dell'effetto dal quale prelevare le scadenze
        '
        'OUTPUT
        'ArrayList  =   lista delle scadenze trovate
        '***************************************************************************
        Try
            Dim ListaScad As New ArrayList
            Dim SQLString As String
            ' KEffetto is concatenated as an integer; the company clause accepts rows with DITTA
            ' null, empty or equal to the current company.
            SQLString = "SELECT * FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVEEFFETTO=" & KEffetto
            Dim SQLCommand As OdbcCommand = Nothing
            ' When the caller has a pending transaction on the connection, the command must be
            ' enlisted in it, otherwise ADO.NET refuses to run it; with Nothing it runs on the
            ' bare connection.
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim SQLDataReader As New OdbcDataAdapter(SQLCommand)
            Dim tb As New DataTable
            ' Fill loads all matching rows at once; DataAdapter.Fill opens the connection itself
            ' if it is closed and closes it again afterwards.
            SQLDataReader.Fill(tb)

            Dim rowsEnumerator As System.Collections.IEnumerator = tb.Rows.GetEnumerator()
            Do While rowsEnumerator.MoveNext
                ' RiempiStrutturaScadenza receives the enumerator itself and reads the row from
                ' its Current position, so it must be called only after MoveNext returned True.
                ListaScad.Add(RiempiStrutturaScadenza(rowsEnumerator))
            Loop

            Return ListaScad

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a private connection for the lookup; the Finally block closes it even when the inner
    ''' call or Open throws.
    ''' </summary>
    Public Function PrelevaScadenzaDaKAntBon(ByVal KantBon As Integer) As Scadenza

        '***************************************************************************
        'trova il dati della scadenza legata al kantbon
        '
        'INPUT
        '
        'KantBon    =   Chiave assoluta della scadenza
        '
        'OUTPUT
        'Scadenza   =   la scadenza trovata
        '***************************************************************************
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Nothing is passed as transaction, so the command runs outside any transaction on
            ' this short-lived connection.
            Dim Scad As Scadenza = PrelevaScadenzaDaKAntBon(DBData, Nothing, KantBon)
            DBData.Close()
            Return Scad

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Thin wrapper for callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function PrelevaScadenzaDaKAntBon(ByRef DBdata As OdbcConnection, ByVal KantBon As Integer) As Scadenza

        '***************************************************************************
        'trova il dati della scadenza legata al kantbon
        '
        'INPUT
        '
        'KantBon    =   Chiave assoluta della scadenza
        '
        'OUTPUT
        'Scadenza   =   la scadenza trovata
        '***************************************************************************
        Try
            Return PrelevaScadenzaDaKAntBon(DBdata, Nothing, KantBon)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ricerca la scadenza legata al kantbon e ritorna l'ultima trovata
    ''' </summary>
    Public Function PrelevaScadenzaDaKAntBon(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KantBon As Integer) As Scadenza

        '***************************************************************************
        'trova il dati della scadenza legata al kantbon
        '
        'INPUT
        '
        'KantBon    =   Chiave assoluta della scadenza
        '
        'OUTPUT
        'Scadenza   =   la scadenza trovata
        '***************************************************************************
        Try
            Dim SQLString As String
            Dim tb As DataTable
            Dim rowsEnumerator As System.Collections.IEnumerator

            ' Starts as an empty Scadenza, so when no row matches the caller gets this blank
            ' object rather than Nothing; Nothing is returned only after an exception.
            Dim Scadenza As New Scadenza

            ' Only open rows (STATO null or empty) of the current company are considered, narrowed
            ' below to the given KANTBON.
            SQLString = "SELECT * FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLString &= " AND KANTBON=" & KantBon

            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim SQLDataReader As New OdbcDataAdapter(SQLCommand)
            tb = New DataTable
            SQLDataReader.Fill(tb)

            rowsEnumerator = tb.Rows.GetEnumerator()
            Do While rowsEnumerator.MoveNext
                ' Each row overwrites the previous one, so with several matches the result is the
                ' last row the adapter filled, as the summary states; earlier matches are
                ' discarded.
                Scadenza = RiempiStrutturaScadenza(rowsEnumerator)
            Loop

            Return Scadenza

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point: opens a connection, runs the transactional overload without a
    ''' transaction and closes the connection in Finally.
    ''' </summary>
    Public Function RecuperaListaScadenzeAperteDaTipoPag(ByVal TipoPag As String, ByVal NonMaxSollecito As Boolean, ByVal IncludiAnticipi As Boolean) As ArrayList

        '***************************************************************************
        'recupera la lista delle scadenze aperte di uno specifico tipo pagamento
        '***************************************************************************
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaScadAperte As ArrayList = RecuperaListaScadenzeAperteDaTipoPag(DBData, Nothing, TipoPag, NonMaxSollecito, IncludiAnticipi)
            DBData.Close()
            Return ListaScadAperte
        Catch exp As Exception
            Utility.LogRecord(exp, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for callers holding an open connection; passes Nothing as transaction.
    ''' </summary>
    Public Function RecuperaListaScadenzeAperteDaTipoPag(ByRef DBData As OdbcConnection, ByVal TipoPag As String, ByVal NonMaxSollecito As Boolean, ByVal IncludiAnticipi As Boolean) As ArrayList

        '***************************************************************************
        'recupera la lista delle scadenze aperte di uno specifico tipo pagamento
        '***************************************************************************
        Try
            Return RecuperaListaScadenzeAperteDaTipoPag(DBData, Nothing, TipoPag, NonMaxSollecito, IncludiAnticipi)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the open-deadline search for one payment type, optionally limited to deadlines still
    ''' below the maximum reminder level of that type.
    ''' </summary>
    Public Function RecuperaListaScadenzeAperteDaTipoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoPag As String, ByVal NonMaxSollecito As Boolean, ByVal IncludiAnticipi As Boolean) As ArrayList

        '***************************************************************************
        'recupera la lista delle scadenze aperte di uno specifico tipo pagamento
        '***************************************************************************
        Try
            Dim SQLString As String
            Dim SQLCommand As OdbcCommand
            Dim SQLDataReader As OdbcDataAdapter
            Dim tb As DataTable
            Dim rowsEnumerator As System.Collections.IEnumerator
            Dim ListaScadAperte As ArrayList

            'Elenco delle scadenze aperte non ancora in sollecito da tipo pag non dei tipi di pagamento anticipati
            SQLString = "SELECT * FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The integer 0 is concatenated, producing TIPOSCADENZIARIO=0; only rows of that
            ' ledger type are searched.
            SQLString &= " AND TIPOSCADENZIARIO=" & 0
            'controllo x nn far sollecitare le sb iniziali delle note di credito
            SQLString &= " AND (IMPORTO - TOTALEPAGATO - IMPABBUONO ) > 0"

            ' Opens a parenthesised OR group over the accepted PAGAMENTO codes; the optional
            ' clause below is added inside it.
            SQLString &= " AND (PAGAMENTO='Z' OR PAGAMENTO='I' OR PAGAMENTO ='N' "
            '           INCLUDIAMO I CREDITI PER ANTICIPI 
            If IncludiAnticipi Then SQLString &= " OR (PAGAMENTO<>'A' AND CAUSALE='ANT') "
            ' Closes the OR group so the alternatives do not escape the surrounding AND
            ' conditions.
            SQLString &= " ) "

            ' A Nothing TipoPag becomes an empty string and the value is trimmed before
            ' ValidateString, so a null type searches for TIPOPAGAMENTO = ''.
            SQLString &= " AND TIPOPAGAMENTO = '" & Utility.ValidateString(If(TipoPag, "").Trim, TelnoVan.TelnoVan.MatchType.StringaMatchSQL) & "'"

            ' Only rows with KSCADRICHIAMATA equal to 0 are returned.
            SQLString &= " AND KSCADRICHIAMATA=0"


            'rev15 - 12/10/2011: dati.ricerca.tipoPagamento = anticipato
            'Aggiungiamo un controllo iniziale x effettuare ricerca sui soli pagam con max lev di sollecito:
            If NonMaxSollecito Then
                Dim LivelloMassimoSollecito As Integer
                ' Reads the maximum reminder level configured for this payment type, using the
                ' same connection and transaction.
                LivelloMassimoSollecito = RecuperaLivelloMassimoSollecitoTipoPag(DBData, DBDataTran, TipoPag)
                ' Integer.MaxValue is the failure result of the level lookup; raising here sends
                ' control to the Catch, which logs and returns Nothing instead of running an
                ' unbounded search.
                If LivelloMassimoSollecito = Integer.MaxValue Then Throw New Exception("er_RecuperaLivelloMassimoSollecitoTipoPag_" & TipoPag)
                ' Strict less-than: with a maximum of 3, rows at levels 0, 1 and 2 are returned
                ' and rows already at level 3 are left out.
                SQLString &= " AND LIVELLO < " & LivelloMassimoSollecito
            End If

            SQLCommand = Nothing
            If DBDataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBData)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If

            ' The adapter executes the assembled SQL in one round trip; the rows are then mapped
            ' one by one into the result list.
            SQLDataReader = New OdbcDataAdapter(SQLCommand)
            tb = New DataTable
            SQLDataReader.Fill(tb)

            rowsEnumerator = tb.Rows.GetEnumerator()
            ListaScadAperte = New ArrayList
            Do While rowsEnumerator.MoveNext
                ListaScadAperte.Add(RiempiStrutturaScadenza(rowsEnumerator))
            Loop

            Return ListaScadAperte

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, delegates without a transaction and always closes the connection
    ''' in Finally; returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaScadenzeAperteCliente(ByVal Intestatario As String, ByVal IncludiAnticipi As Boolean) As ArrayList

        '***************************************************************************
        'recupera la lista delle scadenze aperte di uno specifico cliente
        'IncludiAnticipi  False non include; True include
        '***************************************************************************
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaScadAperte As ArrayList = RecuperaListaScadenzeAperteCliente(DBData, Nothing, Intestatario, IncludiAnticipi)
            DBData.Close()
            Return ListaScadAperte
        Catch exp As Exception
            Utility.LogRecord(exp, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for an already open connection; passes Nothing as transaction.
    ''' </summary>
    Public Function RecuperaListaScadenzeAperteCliente(ByRef DBData As OdbcConnection, ByVal Intestatario As String, ByVal IncludiAnticipi As Boolean) As ArrayList

        '***************************************************************************
        'recupera la lista delle scadenze aperte di uno specifico cliente
        '***************************************************************************
        Try
            Return RecuperaListaScadenzeAperteCliente(DBData, Nothing, Intestatario, IncludiAnticipi)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same open-deadline filters as the payment-type search, but keyed on the holder and with no
    ''' reminder-level limit.
    ''' </summary>
    Public Function RecuperaListaScadenzeAperteCliente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Intestatario As String, ByVal IncludiAnticipi As Boolean) As ArrayList

        '***************************************************************************
        'recupera la lista delle scadenze aperte di uno specifico cliente
        '***************************************************************************
        Try
            Dim SQLString As String
            Dim SQLCommand As OdbcCommand
            Dim SQLDataReader As OdbcDataAdapter
            Dim tb As DataTable
            Dim rowsEnumerator As System.Collections.IEnumerator
            Dim ListaScadAperte As ArrayList

            'Elenco delle scadenze aperte da cliente non ancora in sollecito da tipo pag 
            '(che nn siano dei tipi di pagamento anticipati)
            SQLString = "SELECT * FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLString &= " AND TIPOSCADENZIARIO=" & 0
            'controllo x nn far sollecitare le sb iniziali delle note di credito
            SQLString &= " AND (IMPORTO - TOTALEPAGATO - IMPABBUONO) <> 0"

            ' Same PAGAMENTO group as the payment-type search, closed after the optional CAUSALE
            ' 'ANT' alternative.
            SQLString &= " AND (PAGAMENTO='Z' OR PAGAMENTO='I' OR PAGAMENTO ='N' "
            '           INCLUDIAMO I CREDITI PER ANTICIPI 
            If IncludiAnticipi Then SQLString &= " OR (PAGAMENTO<>'A' AND CAUSALE='ANT') "
            SQLString &= " ) "

            SQLString &= " AND KSCADRICHIAMATA=0"
            ' A Nothing holder becomes an empty string and is trimmed, then passed through
            ' ValidateString before being quoted into the SQL.
            SQLString &= " AND INTESTATARIO = '" & Utility.ValidateString(If(Intestatario, "").Trim, TelnoVan.TelnoVan.MatchType.StringaMatchSQL) & "'"

            SQLCommand = Nothing
            If DBDataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBData)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If

            SQLDataReader = New OdbcDataAdapter(SQLCommand)
            tb = New DataTable
            SQLDataReader.Fill(tb)

            rowsEnumerator = tb.Rows.GetEnumerator()
            ListaScadAperte = New ArrayList
            Do While rowsEnumerator.MoveNext
                ListaScadAperte.Add(RiempiStrutturaScadenza(rowsEnumerator))
            Loop

            Return ListaScadAperte

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns stResult.Ok when at least one matching open deadline exists outside ChiaviScad,
    ''' stResult.No when none does, and stResult.Eccezione on any failure.
    ''' </summary>
    Public Function ControllaPresenzaAltreScadenzeAperteCliente(ByVal Intestatario As String, ByVal ChiaviScad As String, ByVal IncludiAnticipi As Boolean) As TelnoVan.TelnoVan.stResult

        '***************************************************************************
        'Controlla se esistono delle ulteriori scadenze 
        'Altrimenti si genera un flusso infinito nel web service
        '***************************************************************************
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ritorno As TelnoVan.TelnoVan.stResult = ControllaPresenzaAltreScadenzeAperteCliente(DBData, Nothing, Intestatario, ChiaviScad, IncludiAnticipi)
            DBData.Close()
            Return Ritorno
        Catch exp As Exception
            Utility.LogRecord(exp, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Eccezione
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for an already open connection; any exception here is logged and mapped to
    ''' stResult.Eccezione rather than Nothing.
    ''' </summary>
    Public Function ControllaPresenzaAltreScadenzeAperteCliente(ByRef DBData As OdbcConnection, ByVal Intestatario As String, ByVal ChiaviScad As String, ByVal IncludiAnticipi As Boolean) As TelnoVan.TelnoVan.stResult

        '***************************************************************************
        'Controlla se esistono delle ulteriori scadenze 
        'Altrimenti si genera un flusso infinito nel web service
        '***************************************************************************
        Try
            Return ControllaPresenzaAltreScadenzeAperteCliente(DBData, Nothing, Intestatario, ChiaviScad, IncludiAnticipi)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Eccezione
        End Try
    End Function

    ''' <summary>
    ''' Counts rather than loads rows, and restricts to KANTBON=0 in addition to the holder filters
    ''' of RecuperaListaScadenzeAperteCliente, so it checks a narrower set than that list returns.
    ''' </summary>
    Public Function ControllaPresenzaAltreScadenzeAperteCliente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Intestatario As String, ByVal ChiaviScad As String, ByVal IncludiAnticipi As Boolean) As TelnoVan.TelnoVan.stResult

        '***************************************************************************
        'Controlla se esistono delle ulteriori scadenze 
        'Altrimenti si genera un flusso infinito nel web service
        '***************************************************************************
        Try
            Dim SQLString As String
            Dim SQLCommand As OdbcCommand

            'Elenco delle scadenze aperte da cliente non ancora in sollecito da tipo pag 
            '(che nn siano dei tipi di pagamento anticipati)
            SQLString = "SELECT COALESCE(COUNT(*), 0) FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLString &= " AND TIPOSCADENZIARIO=" & 0
            'controllo x nn far sollecitare le sb iniziali delle note di credito
            SQLString &= " AND (IMPORTO - TOTALEPAGATO - IMPABBUONO) <> 0"

            SQLString &= " AND (PAGAMENTO='Z' OR PAGAMENTO='I' OR PAGAMENTO ='N' "
            '           INCLUDIAMO I CREDITI PER ANTICIPI 
            If IncludiAnticipi Then SQLString &= " OR (PAGAMENTO<>'A' AND CAUSALE='ANT') "
            SQLString &= " ) "

            ' Only rows with KANTBON 0 are counted, a condition the client list query does not
            ' apply.
            SQLString &= " AND KANTBON=0"
            SQLString &= " AND KSCADRICHIAMATA=0"
            SQLString &= " AND INTESTATARIO = '" & Utility.ValidateString(If(Intestatario, "").Trim, TelnoVan.TelnoVan.MatchType.StringaMatchSQL) & "'"
            'le chiavi devono essere un elenco di numeri separati da virgola
            If Not Regex.IsMatch(If(ChiaviScad, ""), "^[0-9\s,\-]*$") Then Throw New Exception("er_ChiaviScadNonValide")
            ' Empty or whitespace-only keys pass the pattern but add no clause, so every matching
            ' deadline of the holder is counted; otherwise "12, 15" becomes CHIAVE NOT IN(12, 15).
            If Not String.IsNullOrWhiteSpace(ChiaviScad) Then SQLString &= " AND CHIAVE NOT IN(" & ChiaviScad & ")"

            SQLCommand = Nothing
            If DBDataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBData)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If

            ' ExecuteScalar returns the count as an Object, compared late-bound with 0: a count of
            ' 2 gives Ok, a count of 0 gives No.
            If SQLCommand.ExecuteScalar > 0 Then Return stResult.Ok
            Return stResult.No

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return stResult.Eccezione
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and forwards the optional ledger type; the default Nessuno means no
    ''' TIPOSCADENZIARIO filter.
    ''' </summary>
    Public Function RecuperaListaScadenzeDaTestataPagamento(ByVal KtestataPagamento As Integer, _
        Optional ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Nessuno) As ArrayList

        '***************************************************************************
        'trova il dati delle scadenze
        '
        'INPUT
        '
        'KtestataPagamento  =   Chiave della testata pagamento dalla quale prelevare le scadenze
        '
        'OUTPUT
        'ArrayList  =   lista delle scadenze trovate
        '***************************************************************************
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaScad As ArrayList = RecuperaListaScadenzeDaTestataPagamento(DBData, Nothing, KtestataPagamento, TipoScadenziario)
            DBData.Close()
            Return ListaScad

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for an already open connection; forwards the ledger type unchanged and passes
    ''' Nothing as transaction.
    ''' </summary>
    Public Function RecuperaListaScadenzeDaTestataPagamento(ByRef DBdata As OdbcConnection, ByVal KtestataPagamento As Integer, _
          Optional ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Nessuno) As ArrayList

        '***************************************************************************
        'trova il dati delle scadenze
        '
        'INPUT
        '
        'KtestataPagamento  =   Chiave della testata pagamento dalla quale prelevare le scadenze
        '
        'OUTPUT
        'ArrayList  =   lista delle scadenze trovate
        '***************************************************************************
        Try
            Return RecuperaListaScadenzeDaTestataPagamento(DBdata, Nothing, KtestataPagamento, TipoScadenziario)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds deadlines through the link table dt_scad_pag: every CHIAVESCADENZA linked to the
    ''' payment header becomes one CHIAVE to load from dt_Scad.
    ''' </summary>
    Public Function RecuperaListaScadenzeDaTestataPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KtestataPagamento As Integer, _
        Optional ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Nessuno) As ArrayList

        '***************************************************************************
        'trova il dati delle scadenze
        '
        'INPUT
        '
        'KtestataPagamento  =   Chiave della testata pagamento dalla quale prelevare le scadenze
        '
        'OUTPUT
        'ArrayList  =   lista delle scadenze trovate
        '***************************************************************************
        Try
            Dim ListaScad As New ArrayList
            Dim SQLString As String
            ' No STATO filter is applied, so linked deadlines are returned whatever their state.
            SQLString = "SELECT * FROM dt_Scad WHERE CHIAVE IN "
            ' The company filter sits inside the subquery and applies to dt_scad_pag rows; the
            ' outer dt_Scad rows are not filtered by DITTA.
            SQLString &= " (SELECT DISTINCT CHIAVESCADENZA FROM dt_scad_pag WHERE (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLString &= " AND CHIAVEPAGAMENTO=" & KtestataPagamento & ")"
            ' Appended after the subquery's closing parenthesis, so the TIPOSCADENZIARIO condition
            ' restricts the outer dt_Scad rows, not the link rows; Nessuno skips it.
            If TipoScadenziario <> FunzioniScadenziari.TipoScadenziario.Nessuno Then
                SQLString &= " AND TIPOSCADENZIARIO=" & TipoScadenziario
            End If
            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim SQLDataReader As New OdbcDataAdapter(SQLCommand)
            Dim tb As New DataTable
            SQLDataReader.Fill(tb)

            Dim rowsEnumerator As System.Collections.IEnumerator = tb.Rows.GetEnumerator()
            Do While rowsEnumerator.MoveNext
                ListaScad.Add(RiempiStrutturaScadenza(rowsEnumerator))
            Loop

            Return ListaScad

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, follows the chain of linked deadlines back to its start and closes
    ''' the connection in Finally.
    ''' </summary>
    Public Function RecuperaScadenzaOriginaleDaScadenzaCollegata(ByVal KscadColl As Integer) As Scadenza

        '***************************************************************************
        'Ricerca la scadenza ORIGINALE (kscadcoll=0) 
        '***************************************************************************
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Scad As Scadenza = RecuperaScadenzaOriginaleDaScadenzaCollegata(DBData, Nothing, KscadColl)
            DBData.Close()
            Return Scad

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for an already open connection; passes Nothing as transaction.
    ''' </summary>
    Public Function RecuperaScadenzaOriginaleDaScadenzaCollegata(ByRef DBdata As OdbcConnection, ByVal KscadColl As Integer) As Scadenza
        '***************************************************************************
        'Ricerca la scadenza ORIGINALE (kscadcoll=0) 
        '***************************************************************************
        Try
            Return RecuperaScadenzaOriginaleDaScadenzaCollegata(DBdata, Nothing, KscadColl)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows KSCADCOLL links recursively until reaching a row whose KSCADCOLL is 0 and returns
    ''' that row; every step reuses the same connection and transaction.
    ''' </summary>
    Public Function RecuperaScadenzaOriginaleDaScadenzaCollegata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KscadColl As Integer) As Scadenza
        '***************************************************************************
        'Ricerca la scadenza ORIGINALE (kscadcoll=0) 
        '***************************************************************************
        Try
            Dim SQLString As String
            Dim tb As DataTable
            Dim rowsEnumerator As System.Collections.IEnumerator
            ' Starts empty, so when KscadColl matches no open row of the company the caller
            ' receives a blank Scadenza, not Nothing.
            Dim OldScadenza As New Scadenza

            SQLString = "SELECT * FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLString &= " AND CHIAVE=" & KscadColl

            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim SQLDataReader As New OdbcDataAdapter(SQLCommand)
            tb = New DataTable
            SQLDataReader.Fill(tb)

            rowsEnumerator = tb.Rows.GetEnumerator()
            ' Only the first row is examined; CHIAVE identifies a single deadline.
            If rowsEnumerator.MoveNext Then
                ' Example chain: key 30 has KSCADCOLL 20, key 20 has KSCADCOLL 10, key 10 has
                ' KSCADCOLL 0, so the call for 30 returns the row for key 10.
                If rowsEnumerator.Current("KSCADCOLL") > 0 Then
                    OldScadenza = RecuperaScadenzaOriginaleDaScadenzaCollegata(DBdata, DBdataTran, rowsEnumerator.Current("KSCADCOLL"))
                    ' A nested result with non-positive Chiave means the linked row was not found
                    ' as open for this company; the chain is treated as broken and the exception
                    ' text carries the missing key.
                    If OldScadenza.Chiave <= 0 Then Throw New Exception("er_RecuperaScadenzaOriginaleDaScadenzaCollegata_" & rowsEnumerator.Current("KSCADCOLL"))
                Else
                    ' KSCADCOLL is 0 (or negative), so this row is the start of the chain and is
                    ' mapped directly.
                    OldScadenza = RiempiStrutturaScadenza(rowsEnumerator)
                End If
            End If

            Return OldScadenza

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the lookup through the recalled-deadline key and closes it in
    ''' Finally; returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaScadenzaOriginaleDaScadenzaRichiamata(ByVal KScadRichiamata As Integer) As Scadenza

        '***************************************************************************
        'Ricerca la scadenza ORIGINALE (la riferita dalla scaden richiamata) 
        '***************************************************************************
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Scad As Scadenza = RecuperaScadenzaOriginaleDaScadenzaRichiamata(DBData, Nothing, KScadRichiamata)
            DBData.Close()
            Return Scad

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for an already open connection; delegates with Nothing as transaction, and any
    ''' exception is logged and returned as Nothing.
    ''' </summary>
    Public Function RecuperaScadenzaOriginaleDaScadenzaRichiamata(ByRef DBdata As OdbcConnection, ByVal KScadRichiamata As Integer) As Scadenza
        '***************************************************************************
        'Ricerca la scadenza ORIGINALE (la riferita dalla scaden richiamata) 
        '***************************************************************************
        Try
            Return RecuperaScadenzaOriginaleDaScadenzaRichiamata(DBdata, Nothing, KScadRichiamata)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
