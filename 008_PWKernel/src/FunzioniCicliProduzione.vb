' Reads and writes production-cycle phases in the dt_prz_cicli table, either for one product or
' for a product family. Each public operation has up to three overloads: one opens its own ODBC
' connection from the login's company connection string, one takes an open connection, and one
' also takes a transaction. The outer overloads delegate to the transaction-aware one, which
' builds the command and does the work. Reads fill a DataTable and turn each row into a
' FaseCicloProduzione through RiempiStrutturaCicloProduzione. Inserts first convert hour, minute
' and second inputs to decimal hours, and can then run a lot-time update on the same transaction.
' Errors are logged through Utility with the login's user and reported as Nothing, an empty phase
' or -1 rather than thrown.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniCicliProduzione

    ''' <summary>
    ''' Login data from the constructor; its DBAziendaString, Azienda and Utente supply the
    ''' connection string, the company filter parameter and every log entry.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login; in this class it is used only to log exceptions.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Both fields must be set before any method runs, because every catch block calls
    ''' Utility.LogRecord with Login.Utente.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region " Private Methods "

    ''' <summary>
    ''' Maps the row under the enumerator's Current (a DataRow, reached late-bound) onto a new
    ''' FaseCicloProduzione, so the caller must already have called MoveNext and received True. A
    ''' failure is logged here and rethrown. The calling query's own catch then logs it a second
    ''' time and discards the whole result.
    ''' </summary>
    Private Function RiempiStrutturaCicloProduzione(ByVal RigheDati As IEnumerator) As FaseCicloProduzione
        Try
            Dim Fase As New FaseCicloProduzione
            Fase.Chiave = RigheDati.Current("CHIAVE")
            Fase.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Fase.FaseProduzione = RigheDati.Current("FASEPRODUZIONE")
            Fase.CentroDiLavoro = RigheDati.Current("CENTRODILAVORO")
            Fase.TempoAttrezzaggio = RigheDati.Current("TEMPOATTREZZAGGIO")
            Fase.TempoManodopera = RigheDati.Current("TEMPOMANODOPERA")
            Fase.NumeroAddetti = RigheDati.Current("NUMEROADDETTI")
            Fase.TempoMacchina = RigheDati.Current("TEMPOMACCHINA")
            Fase.NumeroMacchine = RigheDati.Current("NUMEROMACCHINE")
            Fase.QuantitaBase = RigheDati.Current("QUANTITABASE")
            Fase.TempoSovrapposizione = RigheDati.Current("TEMPOSOVRAPPOSIZIONE")
            ' A null or blank column gives False, because DBNull & "" yields "" and the parse is
            ' skipped. Any other text goes to Boolean.Parse, which accepts only True or False in
            ' any letter case and throws on anything else.
            Fase.OperazioneEsterna = False
            If (RigheDati.Current("OPERAZIONEESTERNA") & "").trim() <> "" Then Fase.OperazioneEsterna = Boolean.Parse(RigheDati.Current("OPERAZIONEESTERNA"))
            Fase.CodiceAttrezzo = RigheDati.Current("CODICEATTREZZO")
            Fase.DataInizio = RigheDati.Current("DATAINIZIO")
            Fase.DataFine = RigheDati.Current("DATAFINE")
            Fase.Sequenza = RigheDati.Current("SEQUENZA")
            Fase.MagazzinoPrelievo = RigheDati.Current("MAGAZZINOPRELIEVO")
            Fase.MagazzinoVersamento = RigheDati.Current("MAGAZZINOVERSAMENTO")
            Fase.SoggettaRilevazione = False
            If (RigheDati.Current("SOGGETTARILEVAZIONE") & "").trim() <> "" Then Fase.SoggettaRilevazione = Boolean.Parse(RigheDati.Current("SOGGETTARILEVAZIONE"))
            ' These four columns are converted with CBool and CStr directly, without the blank
            ' check used above for OperazioneEsterna and SoggettaRilevazione.
            Fase.AutoProgramma = CBool(RigheDati.Current("AUTOPROGRAMMA"))
            Fase.Famiglia = CStr(RigheDati.Current("FAMIGLIA"))
            Fase.Master = CBool(RigheDati.Current("MASTER"))
            Fase.CondizioneEreditato = CStr(RigheDati.Current("CONDIZIONEEREDITATO"))
            Return Fase
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function

#End Region

#Region " Funzioni ciclo produzione prodotto "

    ''' <summary>
    ''' Opens its own connection and runs the query with no transaction. The connection is closed in
    ''' Finally whether or not the query succeeded. Returns Nothing if opening the connection fails
    ''' or if the inner overload returns Nothing.
    ''' </summary>
    Public Function RecuperaCicloProdotto(ByVal CodiceProdotto As String, Optional ByVal VersOrdinamento As String = "") As ArrayList
        Dim Ris As New ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Ris = RecuperaCicloProdotto(DBData, Nothing, CodiceProdotto, VersOrdinamento)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' The caller keeps ownership of the connection, which is neither opened nor closed here; the
    ''' query runs without a transaction.
    ''' </summary>
    Public Function RecuperaCicloProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, Optional ByVal VersOrdinamento As String = "") As ArrayList
        Dim Ris As New ArrayList
        Try
            Ris = RecuperaCicloProdotto(DBdata, Nothing, CodiceProdotto, VersOrdinamento)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = Nothing
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Returns the active phases of one product's cycle, sorted by SEQUENZA, or Nothing on any
    ''' error. An unknown product gives an empty list rather than Nothing.
    ''' </summary>
    Public Function RecuperaCicloProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, Optional ByVal VersOrdinamento As String = "") As ArrayList
        Dim Ris As New ArrayList
        Try
            ' Rows with a null or empty DITTA are shared by every company and are returned
            ' together with the logged-in company's rows. Only rows whose STATO is null or empty
            ' are included.
            Dim SQLClause As String = "SELECT * FROM dt_prz_cicli WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SQLClause &= " AND CODICEPRODOTTO=? ORDER BY SEQUENZA"
            ' VersOrdinamento is appended as raw SQL right after ORDER BY SEQUENZA, so it must
            ' continue that clause. For example, "DESC" gives ORDER BY SEQUENZA DESC, and ",
            ' FASEPRODUZIONE" adds a second sort key.
            If (VersOrdinamento & "").Trim() <> "" Then SQLClause &= " " & VersOrdinamento
            Dim SQLCommand As OdbcCommand = Nothing
            ' When a transaction is supplied, the command is enlisted in it, so the read runs
            ' inside the caller's transaction on the same connection.
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLClause, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLClause, DBdata, DBdataTran)
            End If
            ' ODBC placeholders are positional, so the names given here are ignored and the values
            ' bind to the ? marks in the order they are added. DITTA must therefore stay first and
            ' CODICEPRODOTTO second. Appending "" turns a Nothing value into an empty string.
            SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("@CODICEPRODOTTO", CodiceProdotto & "")
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim SQLDataTable As New DataTable
            SQLDataAdapter.Fill(SQLDataTable)
            ' Rows are mapped in order. If any row fails to map, control jumps to the catch below,
            ' so the caller gets Nothing instead of a partial list.
            Dim RigheDati As IEnumerator = SQLDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext()
                Ris.Add(RiempiStrutturaCicloProduzione(RigheDati))
            End While
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = Nothing
        End Try
        Return Ris
    End Function

#End Region

#Region " Funzioni ciclo produzione famiglia "

    ''' <summary>
    ''' Same connection handling as the product version, but phases are selected by FAMIGLIA instead
    ''' of CODICEPRODOTTO.
    ''' </summary>
    Public Function RecuperaCicloFamiglia(ByVal CodiceFamiglia As String, Optional ByVal VersOrdinamento As String = "") As ArrayList
        Dim Ris As New ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Ris = RecuperaCicloFamiglia(DBData, Nothing, CodiceFamiglia, VersOrdinamento)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction, and leaves the connection open.
    ''' </summary>
    Public Function RecuperaCicloFamiglia(ByRef DBdata As OdbcConnection, ByVal CodiceFamiglia As String, Optional ByVal VersOrdinamento As String = "") As ArrayList
        Dim Ris As New ArrayList
        Try
            Ris = RecuperaCicloFamiglia(DBdata, Nothing, CodiceFamiglia, VersOrdinamento)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = Nothing
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Identical to the product query except that the second parameter filters on FAMIGLIA. The
    ''' same positional parameter order and the same ORDER BY suffix rule apply.
    ''' </summary>
    Public Function RecuperaCicloFamiglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceFamiglia As String, Optional ByVal VersOrdinamento As String = "") As ArrayList
        Dim Ris As New ArrayList
        Try
            Dim SQLClause As String = "SELECT * FROM dt_prz_cicli WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SQLClause &= " AND FAMIGLIA=? ORDER BY SEQUENZA"
            If (VersOrdinamento & "").Trim() <> "" Then SQLClause &= " " & VersOrdinamento
            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLClause, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLClause, DBdata, DBdataTran)
            End If
            SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("@FAMIGLIA", CodiceFamiglia & "")
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim SQLDataTable As New DataTable
            SQLDataAdapter.Fill(SQLDataTable)
            Dim RigheDati As IEnumerator = SQLDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext()
                Ris.Add(RiempiStrutturaCicloProduzione(RigheDati))
            End While
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = Nothing
        End Try
        Return Ris
    End Function

#End Region

#Region " Funzioni ciclo produzione in generale "

    ''' <summary>
    ''' Never returns Nothing: if the connection or the query fails, it returns a newly built, empty
    ''' FaseCicloProduzione. Callers must therefore recognise a missing phase by the object's
    ''' contents.
    ''' </summary>
    Public Function RecuperaFaseCicloProdotto(ByVal Chiave As String) As FaseCicloProduzione
        Dim Ris As New FaseCicloProduzione
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Ris = RecuperaFaseCicloProdotto(DBData, Nothing, Chiave)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = New FaseCicloProduzione
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Same empty-phase fallback as above, using the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaFaseCicloProdotto(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As FaseCicloProduzione
        Dim Ris As New FaseCicloProduzione
        Try
            Ris = RecuperaFaseCicloProdotto(DBdata, Nothing, Chiave)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = New FaseCicloProduzione
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Looks up a single phase by CHIAVE, under the same company and STATO filters as the cycle
    ''' queries. The parameter order is DITTA, then CHIAVE.
    ''' </summary>
    Public Function RecuperaFaseCicloProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As FaseCicloProduzione
        Dim Ris As New FaseCicloProduzione
        Try
            Dim SQLClause As String = "SELECT * FROM dt_prz_cicli WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVE=?"
            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLClause, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLClause, DBdata, DBdataTran)
            End If
            SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("@CHIAVE", Chiave & "")
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim SQLDataTable As New DataTable
            SQLDataAdapter.Fill(SQLDataTable)
            Dim RigheDati As IEnumerator = SQLDataTable.Rows.GetEnumerator
            ' Starting from an empty phase means that no matching row yields an empty object. If
            ' several rows match, each one overwrites the previous one and the last row returned
            ' is kept.
            Ris = New FaseCicloProduzione
            While RigheDati.MoveNext()
                Ris = RiempiStrutturaCicloProduzione(RigheDati)
            End While
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Ris = New FaseCicloProduzione
        End Try
        Return Ris
    End Function

    ''' <summary>
    ''' Standalone entry point: opens a connection, starts a transaction and commits only when the
    ''' inner call returns a positive value. Any non-positive result is turned into an exception.
    ''' The catch then rolls back both the insert and the lot-time update, and -1 is returned.
    ''' </summary>
    Public Function AggiungiFaseAlCiclo(ByVal Codice As String, ByVal FaseProduzione As String, ByVal CentroDiLavoro As String, _
                                            ByVal OreAttrezzaggio As Decimal, ByVal MinutiAttrezzaggio As Decimal, ByVal SecondiAttrezzaggio As Decimal, _
                                            ByVal OreManodopera As Decimal, ByVal MinutiManodopera As Decimal, ByVal SecondiManodopera As Decimal, ByVal NumeroAddetti As Decimal, _
                                            ByVal OreMacchina As Decimal, ByVal MinutiMacchina As Decimal, ByVal SecondiMacchina As Decimal, ByVal NumeroMacchine As Decimal, _
                                            ByVal QuantitaBase As Decimal, _
                                            ByVal OreSovrapposizione As Decimal, ByVal MinutiSovrapposizione As Decimal, ByVal SecondiSovrapposizione As Decimal, _
                                            ByVal CodiceAttrezzo As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, _
                                            ByVal OperazioneEsterna As Boolean, _
                                            ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, ByVal SoggettaRilevazione As Boolean, _
                                            ByVal AggiornaTempoApprovvigionamento As Boolean, ByVal AutoProgramma As Boolean, _
                                            ByVal TipoCodice As TipoCodice, ByVal Master As Boolean) As Integer
        Dim Ris As Integer
        Dim DBData As New OdbcConnection
        Dim DBDTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDTran = DBData.BeginTransaction
            Ris = AggiungiFaseAlCiclo(DBData, DBDTran, Codice, FaseProduzione, CentroDiLavoro, OreAttrezzaggio, MinutiAttrezzaggio, SecondiAttrezzaggio, OreManodopera, MinutiManodopera, SecondiManodopera, NumeroAddetti, _
                                      OreMacchina, MinutiMacchina, SecondiMacchina, NumeroMacchine, QuantitaBase, _
                                      OreSovrapposizione, MinutiSovrapposizione, SecondiSovrapposizione, _
                                      CodiceAttrezzo, DataInizio, DataFine, Sequenza, OperazioneEsterna, _
                                      MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, AggiornaTempoApprovvigionamento, AutoProgramma, TipoCodice, Master)
            If Ris <= 0 Then Throw New Exception("impossibile aggiungere fase")
            DBDTran.Commit()
            ' Closed here on success, so the Finally check finds the connection already closed. On
            ' failure, the Finally closes it after the rollback.
            DBData.Close()
            Return Ris
        Catch Err As Exception
            ' DBDTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If Not DBDTran Is Nothing Then DBDTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Converts each hour, minute and second triple into one decimal hour count and passes the
    ''' results to the overload that takes ready-made durations. The caller owns the connection and
    ''' transaction: nothing here rolls back on -1, so the caller must do it.
    ''' </summary>
    Public Function AggiungiFaseAlCiclo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal Codice As String, ByVal FaseProduzione As String, ByVal CentroDiLavoro As String, _
                                            ByVal OreAttrezzaggio As Decimal, ByVal MinutiAttrezzaggio As Decimal, ByVal SecondiAttrezzaggio As Decimal, _
                                            ByVal OreManodopera As Decimal, ByVal MinutiManodopera As Decimal, ByVal SecondiManodopera As Decimal, ByVal NumeroAddetti As Decimal, _
                                            ByVal OreMacchina As Decimal, ByVal MinutiMacchina As Decimal, ByVal SecondiMacchina As Decimal, ByVal NumeroMacchine As Decimal, _
                                            ByVal QuantitaBase As Decimal, _
                                            ByVal OreSovrapposizione As Decimal, ByVal MinutiSovrapposizione As Decimal, ByVal SecondiSovrapposizione As Decimal, _
                                            ByVal CodiceAttrezzo As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, _
                                            ByVal OperazioneEsterna As Boolean, _
                                            ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, ByVal SoggettaRilevazione As Boolean, _
                                            ByVal AggiornaTempoApprovvigionamento As Boolean, ByVal AutoProgramma As Boolean, _
                                            ByVal TipoCodice As TipoCodice, ByVal Master As Boolean) As Integer
        Try
            ' The components are summed without range checks, so oversized parts carry over. For
            ' example, 1 hour, 30 minutes and 36 seconds give 1 + 0.5 + 0.01 = 1.51 hours, and 0
            ' hours with 90 minutes gives 1.5 hours.
            Dim TempoAttrezzaggio As TimeSpan = TimeSpan.FromHours(CDbl(OreAttrezzaggio)) + TimeSpan.FromMinutes(CDbl(MinutiAttrezzaggio)) + TimeSpan.FromSeconds(CDbl(SecondiAttrezzaggio))
            Dim TempoManodopera As TimeSpan = TimeSpan.FromHours(CDbl(OreManodopera)) + TimeSpan.FromMinutes(CDbl(MinutiManodopera)) + TimeSpan.FromSeconds(CDbl(SecondiManodopera))
            Dim TempoMacchina As TimeSpan = TimeSpan.FromHours(CDbl(OreMacchina)) + TimeSpan.FromMinutes(CDbl(MinutiMacchina)) + TimeSpan.FromSeconds(CDbl(SecondiMacchina))
            Dim TempoSovrapposizione As TimeSpan = TimeSpan.FromHours(CDbl(OreSovrapposizione)) + TimeSpan.FromMinutes(CDbl(MinutiSovrapposizione)) + TimeSpan.FromSeconds(CDbl(SecondiSovrapposizione))
            ' TotalHours is a Double; CDec converts it to the Decimal hour count that the next
            ' overload expects.
            Dim TempoAttrezzaggioDecimal As Decimal = CDec(TempoAttrezzaggio.TotalHours)
            Dim TempoManodoperaDecimal As Decimal = CDec(TempoManodopera.TotalHours)
            Dim TempoMacchinaDecimal As Decimal = CDec(TempoMacchina.TotalHours)
            Dim TempoSovrapposizioneDecimal As Decimal = CDec(TempoSovrapposizione.TotalHours)
            Dim Ris As Integer
            Ris = AggiungiFaseAlCiclo(DBdata, DBdataTran, Codice, FaseProduzione, CentroDiLavoro, _
                                      TempoAttrezzaggioDecimal, TempoManodoperaDecimal, NumeroAddetti, _
                                      TempoMacchinaDecimal, NumeroMacchine, QuantitaBase, TempoSovrapposizioneDecimal, _
                                      CodiceAttrezzo, DataInizio, DataFine, Sequenza, OperazioneEsterna, _
                                      MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, AggiornaTempoApprovvigionamento, AutoProgramma, TipoCodice, Master)
            If Ris <= 0 Then Throw New Exception("impossibile aggiungere fase")
            Return Ris
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the phase against either a product or a family, depending on TipoCodice, then can
    ''' refresh the standard lot production time for the same code. Returns the insert's positive
    ''' result, or -1 after logging.
    ''' </summary>
    Public Function AggiungiFaseAlCiclo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                        ByVal Codice As String, ByVal FaseProduzione As String, _
                                        ByVal CentroDiLavoro As String, ByVal TempoAttrezzaggioDecimal As Decimal, _
                                        ByVal TempoManodoperaDecimal As Decimal, ByVal NumeroAddetti As Decimal, _
                                        ByVal TempoMacchinaDecimal As Decimal, ByVal NumeroMacchine As Decimal, _
                                        ByVal QuantitaBase As Decimal, ByVal TempoSovrapposizioneDecimal As Decimal, _
                                        ByVal CodiceAttrezzo As String, ByVal DataInizio As Integer, _
                                        ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal OperazioneEsterna As Boolean, _
                                        ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, _
                                        ByVal SoggettaRilevazione As Boolean, _
                                        ByVal AggiornaTempoApprovvigionamento As Boolean, ByVal AutoProgramma As Boolean, _
                                        ByVal TipoCodice As TipoCodice, ByVal Master As Boolean) As Integer
        Try
            Dim Ris As Integer = 0
            ' For Prodotto, Codice goes into the product code and the family argument is blank.
            ' For Famiglia, the product code is blank and Codice goes into the family argument.
            ' Any other TipoCodice leaves Ris at 0, which the check below turns into -1.
            ' InserisciFaseCiclo_Dati takes OperazioneEsterna before CodiceAttrezzo, unlike this
            ' method's parameter order.
            Select Case TipoCodice
                Case TipoCodice.Prodotto
                    Ris = InserisciFaseCiclo_Dati(DBdata, DBdataTran, Codice, FaseProduzione, CentroDiLavoro, TempoAttrezzaggioDecimal, TempoManodoperaDecimal, NumeroAddetti, TempoMacchinaDecimal, NumeroMacchine, QuantitaBase, TempoSovrapposizioneDecimal, OperazioneEsterna, CodiceAttrezzo, DataInizio, DataFine, Sequenza, MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, AutoProgramma, "", Master)
                Case TipoCodice.Famiglia
                    Ris = InserisciFaseCiclo_Dati(DBdata, DBdataTran, "", FaseProduzione, CentroDiLavoro, TempoAttrezzaggioDecimal, TempoManodoperaDecimal, NumeroAddetti, TempoMacchinaDecimal, NumeroMacchine, QuantitaBase, TempoSovrapposizioneDecimal, OperazioneEsterna, CodiceAttrezzo, DataInizio, DataFine, Sequenza, MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, AutoProgramma, Codice, Master)
            End Select
            If Ris <= 0 Then Throw New Exception("er_InserisciFaseCiclo_Dati")
            ' Runs after the insert on the same connection and transaction. If it fails, the
            ' method returns -1 while the inserted row is still pending, and the transaction's
            ' owner decides whether to roll back. The code goes into the product or family slot
            ' that matches TipoCodice, as for the insert.
            If AggiornaTempoApprovvigionamento Then
                Select Case TipoCodice
                    Case TipoCodice.Prodotto
                        If Not AggiornaTempoProduzioneLottoStandardApprovvigionamento(DBdata, DBdataTran, Codice, "") Then Throw New Exception("er_AggiornaTempoProduzioneLottoStandardApprovvigionamento")
                    Case TipoCodice.Famiglia
                        If Not AggiornaTempoProduzioneLottoStandardApprovvigionamento(DBdata, DBdataTran, "", Codice) Then Throw New Exception("er_AggiornaTempoProduzioneLottoStandardApprovvigionamento")
                End Select
            End If
            Return Ris
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
