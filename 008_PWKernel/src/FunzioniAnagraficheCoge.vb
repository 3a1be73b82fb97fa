' Reads, creates and changes financing headers in dt_finan_head and their instalment rows over
' ODBC. Each public operation is layered. An overload opens its own connection from
' Login.DBAziendaString, and for writes a transaction, then calls an overload that takes an open
' connection; that one may pass a Nothing transaction to the fullest overload, which builds the
' SQL. Failures are logged through Utility.LogRecord with Login.Utente and turned into Nothing, -1
' or False instead of being rethrown, so callers must check return values. Creating a financing
' inserts the header, adds one row per instalment with a computed due date, moves any rounding
' remainder onto the last row and updates the document counter, all in one transaction.
Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Math
Imports TelnoVan.TelnoVan
Imports System.Globalization

Partial Public Class FunzioniAnagraficheCoge
    ''' <summary>
    ''' Set once by the constructor; gives every method its connection string, company code, session
    ''' ID, user and company currency.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Matches a letter followed by at least one letter, digit or underscore, ignoring case, so the
    ''' minimum length is two: "A1" matches, while "A" and "1A" do not.
    ''' </summary>
    Public Shared RegexCodiceIndice As Regex = New Regex("^[A-Z][A-Z0-9_]+$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Utility is built from the same Login, so its logging and string validation work with the
    ''' same session data.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "PartitarioFinanziamento"

    ''' <summary>
    ''' Copies the columns of the row the enumerator is positioned on, so the caller must already
    ''' have had MoveNext return True. A missing column or a failed conversion, such as a DBNull
    ''' going into a numeric field, is logged and the result is reset to Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataFinanziamento(RigheDati As System.Collections.IEnumerator) As TestataFinanziamento
        Dim Struttura As TestataFinanziamento

        Try
            With Struttura
                .Chiave = RigheDati.Current("CHIAVE")
                .Numero = RigheDati.Current("NUMERO")
                .Conto = RigheDati.Current("CONTO")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .DataContratto = RigheDati.Current("DATACONTRATTO")
                .Banca = RigheDati.Current("BANCA")
                .NumRate = RigheDati.Current("NUMRATE")
                ' The stored integer is cast straight to the enum without a range check, so an
                ' unknown number becomes an undefined TipoTasso value.
                .TipoTasso = CType(RigheDati.Current("TIPOTASSO"), TipoTasso)
                .Valuta = RigheDati.Current("VALUTA")
                .Cambio = RigheDati.Current("CAMBIO")
                .ImportoTot = RigheDati.Current("IMPORTOTOT")
                .ImportoTotVa = RigheDati.Current("IMPORTOTOTVA")
                .TotInteressi = RigheDati.Current("TOTINTERESSI")
                .PercInteressi = RigheDati.Current("PERCINTER")
                .DataSaldato = RigheDati.Current("DATASALDATO")
                .Saldato = RigheDati.Current("SALDATO")
                .PagFineMese = RigheDati.Current("PAGFINEMESE")
                .GGPag = RigheDati.Current("GGPAG")
                .DataInizioPag = RigheDati.Current("DATAINIZIOPAG")
                ' Stored as an integer; CalcolaScadenzaRata later multiplies it as a count of
                ' months.
                .Cadenza = CType(RigheDati.Current("CADENZA"), TelnoVan.TelnoVan.Periodo)
                .UserCreazione = RigheDati.Current("USERCREAZIONE")
                .DataCreazione = RigheDati.Current("DATACREAZIONE")
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Struttura = Nothing
        End Try
        Return Struttura
    End Function

    ''' <summary>
    ''' Owns its connection. The Finally closes it when the inner call throws before the explicit
    ''' Close is reached.
    ''' </summary>
    Public Function RecuperaTestataFinanziamento(ByVal Chiave As Integer) As TestataFinanziamento
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Struttura As TestataFinanziamento = RecuperaTestataFinanziamento(DBData, Chiave)
            DBData.Close()
            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the lookup outside any transaction by passing Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaTestataFinanziamento(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As TestataFinanziamento
        Try
            Return RecuperaTestataFinanziamento(DBData, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the header with this key whose company is blank, null or the login company, and
    ''' whose STATO is empty or null. When nothing matches, the loop never runs and Nothing is
    ''' returned; when several rows match, the last one read wins.
    ''' </summary>
    Public Function RecuperaTestataFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataFinanziamento
        Try
            Dim Select_SQL As String = "SELECT * FROM dt_finan_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " + Chiave.ToString()

            Dim Cmd_Select As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd_Select = New OdbcCommand(Select_SQL, DBData)
            Else
                Cmd_Select = New OdbcCommand(Select_SQL, DBData, DBDataTran)
            End If
            ' ODBC binds the ? placeholders by position, not by name. Appending "" turns a null
            ' company into an empty string.
            Cmd_Select.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(Cmd_Select)
            Dim ds As DataTable = New DataTable
            da.Fill(ds)

            Dim RigheDati = ds.Rows.GetEnumerator()
            Dim Struttura As TestataFinanziamento = Nothing
            While RigheDati.MoveNext()
                Struttura = RiempiStrutturaTestataFinanziamento(RigheDati)
            End While

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as by key, but matched on document number plus contract date as an integer
    ''' yyyyMMdd, using a connection owned by this method.
    ''' </summary>
    Public Function RecuperaTestataFinanziamentoDaNumeroData(ByVal Numero As String, ByVal DataContratto As Integer) As TestataFinanziamento
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Struttura As TestataFinanziamento = RecuperaTestataFinanziamentoDaNumeroData(DBData, Numero, DataContratto)
            DBData.Close()
            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaTestataFinanziamentoDaNumeroData(ByRef DBData As OdbcConnection, ByVal Numero As String, ByVal DataContratto As Integer) As TestataFinanziamento
        Try
            Return RecuperaTestataFinanziamentoDaNumeroData(DBData, Nothing, Numero, DataContratto)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Numero is trimmed and passed through Utility.ValidateString before being quoted into the
    ''' SQL. The company filter and the STATO filter are the same as in the lookup by key.
    ''' </summary>
    Public Function RecuperaTestataFinanziamentoDaNumeroData(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Numero As String, ByVal DataContratto As Integer) As TestataFinanziamento
        Try
            Dim Select_SQL As String = "SELECT * FROM dt_finan_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Select_SQL += " AND NUMERO = '" + Utility.ValidateString((Numero & "").Trim(), TelnoVan.TelnoVan.MatchType.Stringa) + "'"
            Select_SQL += " AND DATACONTRATTO = " + DataContratto.ToString()

            Dim Cmd_Select As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd_Select = New OdbcCommand(Select_SQL, DBData)
            Else
                Cmd_Select = New OdbcCommand(Select_SQL, DBData, DBDataTran)
            End If
            Cmd_Select.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(Cmd_Select)
            Dim ds As DataTable = New DataTable
            da.Fill(ds)

            Dim RigheDati = ds.Rows.GetEnumerator()
            Dim Struttura As TestataFinanziamento = Nothing
            While RigheDati.MoveNext()
                Struttura = RiempiStrutturaTestataFinanziamento(RigheDati)
            End While

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A key of zero or less from the inner call is turned into an exception here, because the
    ''' inner overload never rolls back. The Catch then rolls back the header, the rows and the
    ''' counter change together and returns -1.
    ''' </summary>
    Public Function CreaNuovoFinanziamento(ByVal Numero As String, ByVal Conto As String, ByVal Descrizione As String, ByVal Banca As String, ByVal DataContratto As Integer, ByVal NumRate As Integer, ByVal TipoTasso As TipoTasso, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ImportoTot As Decimal, ByVal PercInter As Decimal, ByVal GGPag As Integer, ByVal PagFineMese As Boolean, ByVal DataInizioPag As Integer, ByVal CadenzaPagamento As TelnoVan.TelnoVan.Periodo) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim Chiave As Integer = CreaNuovoFinanziamento(DBData, DBDataTran, Numero, Conto, Descrizione, Banca, DataContratto, NumRate, TipoTasso, Valuta, Cambio, ImportoTot, PercInter, GGPag, PagFineMese, DataInizioPag, CadenzaPagamento)
            ' Throwing here sends control to the Catch, so the Rollback runs instead of a Commit
            ' of a partial financing.
            If Chiave <= 0 Then Throw New Exception("er_CreaNuovoFinanziamento_" & Numero)

            DBDataTran.Commit()
            DBData.Close()

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Does all the work on a transaction owned by the caller, which must commit or roll back.
    ''' ImportoTotVa equals ImportoTot unless the currency differs from the company currency; then
    ''' it is ImportoTot / Cambio rounded to 6 decimals, so 1000 at Cambio 1.1 gives 909.090909.
    ''' TotInteressi is ImportoTot * PercInter / 100, so 1000 at 5 gives 50. Returns the new header
    ''' key or -1.
    ''' </summary>
    Public Function CreaNuovoFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Numero As String, ByVal Conto As String, ByVal Descrizione As String, ByVal Banca As String, ByVal DataContratto As Integer, ByVal NumRate As Integer, ByVal TipoTasso As TipoTasso, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ImportoTot As Decimal, ByVal PercInter As Decimal, ByVal GGPag As Integer, ByVal PagFineMese As Boolean, ByVal DataInizioPag As Integer, ByVal CadenzaPagamento As TelnoVan.TelnoVan.Periodo) As Integer
        Try

            ' These checks run before any write, so bad input leaves nothing to undo.
            If GGPag = 0 AndAlso PagFineMese = False Then Throw New Exception("er_CalcoloScadenze")
            Dim ImportoTotVa As Decimal = ImportoTot

            Dim Appo As Decimal
            If Decimal.Compare(Cambio, 0) = 0 Then Throw New Exception("er_Cambio")
            If (Valuta & "").Trim().ToUpper() <> (Login.ValutaAzienda & "").Trim().ToUpper() Then
                Appo = ImportoTot / Cambio
                ImportoTotVa = Math.Round(Appo, 6, MidpointRounding.AwayFromZero)
            End If

            Appo = (ImportoTot * PercInter) / 100
            Dim TotInteressi As Decimal = Math.Round(Appo, 6, MidpointRounding.AwayFromZero)

            Dim Chiave As Integer = InserisciDatiTestataFinanziamento(DBData,
                                                                      DBDataTran, Numero, Conto, Descrizione, Banca, DataContratto,
                                                                      NumRate, TipoTasso, Valuta, Cambio, ImportoTot, ImportoTotVa,
                                                                      PercInter, TotInteressi, GGPag, PagFineMese, DataInizioPag, CadenzaPagamento)
            If Chiave <= 0 Then Throw New Exception("er_InserisciDatiTestataFinanziamento_" & Numero)

            ' Avanzo starts at the full amount and loses each rounded instalment, so after the
            ' loop it holds the rounding remainder.
            Dim Avanzo As Decimal = ImportoTot
            ' Every row gets the same amount rounded to 6 decimals: 100 over 3 instalments gives
            ' 33.333333 each, leaving an Avanzo of 0.000001. A NumRate of zero raises
            ' DivideByZeroException here, and the Catch turns it into -1.
            Appo = ImportoTot / NumRate
            Dim ImportoRata As Decimal = Math.Round(Appo, 6, MidpointRounding.AwayFromZero)
            ' The integer is converted to text and must be exactly 8 digits in yyyyMMdd form, or
            ' ParseExact throws.
            Dim DataCalcolata As DateTime = DateTime.ParseExact(DataContratto, "yyyyMMdd", New DateTimeFormatInfo())
            Dim ChiaveRiga = 0

            Dim InteressiRata As Decimal = 0
            ' NumRata is zero-based, which CalcolaScadenzaRata relies on so that the first
            ' instalment keeps the start date.
            For NumRata As Integer = 0 To NumRate - 1
                Dim DataScad As String = CalcolaScadenzaRata(NumRata, DataCalcolata, GGPag, PagFineMese, DataInizioPag, CadenzaPagamento)
                ' CalcolaScadenzaRata signals its own failure with an empty string rather than an
                ' exception.
                If (DataScad & "").Trim() = "" Then Throw New Exception("er_CalcolaScadenzaRata_" & CStr(NumRata))

                Appo = (ImportoRata * PercInter) / 100
                InteressiRata = Math.Round(Appo, 6, MidpointRounding.AwayFromZero)

                ' ChiaveRiga keeps only the key of the latest row, so after the loop it points at
                ' the last instalment.
                ChiaveRiga = InserisciRigaFinanziamento(DBData, DBDataTran, Chiave, Numero,
                                                        DataContratto, Conto, DataScad, Valuta, Cambio,
                                                        ImportoRata, PercInter, InteressiRata)
                If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaFinanziamento_" & CStr(NumRata))

                Avanzo = Avanzo - ImportoRata
            Next

            ' Moves the remainder onto the last row and recomputes that row's interest: in the 100
            ' over 3 example it becomes 33.333334. The ChiaveRiga check skips this when the loop
            ' never ran, as with a negative NumRate.
            If Decimal.Compare(Avanzo, 0) <> 0 AndAlso ChiaveRiga <> 0 Then
                Dim StrutturaRata As RigaFinanziamento = RecuperaRigaFinanziamento(DBData, DBDataTran, ChiaveRiga)
                ' A lookup that finds nothing is detected by a key of zero or less.
                If StrutturaRata.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFinanziamento_" & CStr(ChiaveRiga))

                ImportoRata = StrutturaRata.ImportoTot + Avanzo
                Appo = (ImportoRata * PercInter) / 100
                InteressiRata = Math.Round(Appo, 6, MidpointRounding.AwayFromZero)

                ' Rewrites the row with its stored date, account, currency, rate and exchange, so
                ' only the amount and interest change.
                Dim OK As Boolean = ModificaRigaFinanziamento(DBData, DBDataTran,
                                                              StrutturaRata.Chiave, StrutturaRata.DataScad,
                                                              StrutturaRata.Conto, StrutturaRata.Valuta,
                                                              StrutturaRata.Cambio, ImportoRata, StrutturaRata.PercInteressi,
                                                              InteressiRata)
                If OK = False Then Throw New Exception("er_ModificaRigaFinanziamento_" & CStr(StrutturaRata.Chiave))
            End If

            'Recupero la configurazione del Contatore
            Dim CreaProgrNumDoc As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            ' Takes the first value of the configuration returned for the "FINANZ" cause. An empty
            ' list aborts creation before the counter is touched.
            Dim PWNumDoc As ArrayList = CreaProgrNumDoc.recuperaConfNumDocDaCausale(DBData, DBDataTran, "FINANZ", FunzioniAnagrafiche.TipoCausale.Nessuno, "", "").Values(0)
            Dim Numtrovato As Boolean
            If Not PWNumDoc.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FINANZ")
            ' A False result raises an exception, so a caller that owns the transaction, such as
            ' the outer overload, rolls back the header and rows as well.
            Numtrovato = SettaContatoreFinanziamento(DBData, DBDataTran, Numero, -1, PWNumDoc)

            If Not Numtrovato Then Throw New Exception("er_SettaContatoreFinanziamento")

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the due date as yyyyMMdd, or "" on any error. Example with start 20240131, a cadence
    ''' of 1 and GGPag 31: instalment 0 is 20240131, instalment 1 is 20240229 because February has
    ''' 29 days, and instalment 2 is 20240331.
    ''' </summary>
    Private Function CalcolaScadenzaRata(ByVal NumRata As Integer, ByVal DataContratto As DateTime, ByVal GGPag As Integer, ByVal PagFineMese As Boolean, ByVal DataInizioPag As Integer, ByVal CadenzaPagamento As TelnoVan.TelnoVan.Periodo) As String
        Try
            Dim GGPagAppo As Integer = GGPag
            Dim DataScad As DateTime = DataContratto


            'Se impostata recupero la Data Inizio per iniziare il pagamento.
            If Utility.IsDate(DataInizioPag) Then
                ' The integer is converted to text for the parse, so it must hold 8 digits.
                DataScad = DateTime.ParseExact(DataInizioPag, "yyyyMMdd", New DateTimeFormatInfo())
            End If

            ' The offset is always added to the base date, not to the previous due date. This
            ' keeps a February clamp from carrying forward: instalment 2 is January 31 plus two
            ' months, which is March 31, not February 29 plus one.
            DataScad = DataScad.AddMonths(NumRata * CadenzaPagamento)

            ' The first instalment keeps the start date exactly as it is. Later ones get the day
            ' forced to GGPag, or to the last day of the month. A GGPag larger than the month
            ' length, such as 31 in April, is limited to the last day of that month.
            If NumRata > 0 Then
                If PagFineMese OrElse GGPagAppo > DateTime.DaysInMonth(DataScad.Year, DataScad.Month) Then GGPagAppo = DateTime.DaysInMonth(DataScad.Year, DataScad.Month)
                DataScad = New DateTime(DataScad.Year, DataScad.Month, GGPagAppo)
            End If

            Return DataScad.ToString("yyyyMMdd")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inserts one header row and returns its key, read back afterwards, or -1. Text values are
    ''' trimmed, validated and quoted; numbers are written as literals. Session, user, program,
    ''' company and creating user go through ? parameters.
    ''' </summary>
    Private Function InserisciDatiTestataFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
            ByVal Numero As String, ByVal Conto As String, ByVal Descrizione As String, ByVal Banca As String,
            ByVal DataContratto As Integer, ByVal NumRate As Integer, ByVal TipoTasso As TipoTasso, ByVal Valuta As String,
            ByVal Cambio As Decimal, ByVal ImportoTot As Decimal, ByVal ImportoTotVa As Decimal, ByVal PercInter As Decimal,
            ByVal TotInteressi As Decimal, ByVal GGPag As Integer, ByVal PagFineMese As Boolean, ByVal DataInizioPag As Integer,
            ByVal Cadenza As TelnoVan.TelnoVan.Periodo) As Integer
        Try
            Dim Insert_SQL As String = "INSERT INTO dt_finan_head(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, NUMERO, CONTO, DESCRIZIONE, BANCA, DATACONTRATTO, NUMRATE, VALUTA, CAMBIO, IMPORTOTOT, IMPORTOTOTVA, PERCINTER, TOTINTERESSI, TIPOTASSO,SALDATO, DATASALDATO, GGPAG, PAGFINEMESE, DATAINIZIOPAG, CADENZA, USERCREAZIONE, DATACREAZIONE) VALUES"
            ' INUSE is 0, PRGINUSE is empty and STATO is empty, so the new header passes the STATO
            ' filter used by the lookups.
            Insert_SQL += "(0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' The subquery computes the next key as the current maximum plus one, or 1 when the
            ' table is empty.
            Insert_SQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_finan_head AS NEWK ),"

            Insert_SQL += "'" + Utility.ValidateString((Numero & "").Trim(), TelnoVan.TelnoVan.MatchType.Stringa) + "',"
            Insert_SQL += "'" + Utility.ValidateString((Conto & "").Trim(), TelnoVan.TelnoVan.MatchType.Stringa) + "',"
            Insert_SQL += "'" + Utility.ValidateString((Descrizione & "").Trim(), TelnoVan.TelnoVan.MatchType.Stringa) + "',"
            Insert_SQL += "'" + Utility.ValidateString((Banca & "").Trim(), TelnoVan.TelnoVan.MatchType.Stringa) + "',"
            Insert_SQL += DataContratto.ToString() & ","
            Insert_SQL += NumRate.ToString() & ","
            Insert_SQL += "'" + Utility.ValidateString((Valuta & "").Trim(), TelnoVan.TelnoVan.MatchType.Stringa) + "',"

            ' Values are rounded to 6 decimals. The comma is replaced with a dot so that a culture
            ' that writes decimals with a comma still produces a valid SQL numeric literal.
            Insert_SQL += Math.Round(Cambio, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") + ","
            Insert_SQL += Math.Round(ImportoTot, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") + ","
            Insert_SQL += Math.Round(ImportoTotVa, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") + ","
            Insert_SQL += Math.Round(PercInter, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") + ","
            Insert_SQL += Math.Round(TotInteressi, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") + ","

            Insert_SQL += CInt(TipoTasso).ToString() & ","
            ' SALDATO and DATASALDATO both start at 0.
            Insert_SQL += "0,0,"
            Insert_SQL += GGPag.ToString() & ","
            Insert_SQL += Utility.Convert_BooleanToInt(PagFineMese).ToString() & ","
            Insert_SQL += DataInizioPag.ToString() & ","
            Insert_SQL += CInt(Cadenza).ToString() & ","
            Insert_SQL += "?,"
            ' DATACREAZIONE is today's local date as yyyyMMdd, written as a numeric literal.
            Insert_SQL += DateTime.Now.ToString("yyyyMMdd")
            Insert_SQL += ");"

            Dim Cmd_Insert As OdbcCommand = New OdbcCommand(Insert_SQL, DBData, DBDataTran)
            ' These five parameters must be added in the same order as the ? marks in the SQL:
            ' USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA, USERCREAZIONE.
            Cmd_Insert.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Cmd_Insert.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd_Insert.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd_Insert.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd_Insert.Parameters.AddWithValue("@USERCREAZIONE", Login.Utente & "")
            If Cmd_Insert.ExecuteNonQuery() <= 0 Then Throw New Exception("er_INSERT dt_finan_head " + Numero)
            ' Reads the key back as the highest CHIAVE among rows carrying this session ID in
            ' USERINUSE.
            Insert_SQL = "SELECT MAX(CHIAVE) FROM dt_finan_head WHERE USERINUSE = ?"
            Dim Chiave As Integer = 0
            Cmd_Insert = New OdbcCommand(Insert_SQL, DBData, DBDataTran)
            Cmd_Insert.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ' ExecuteScalar returns an Object that is converted implicitly to Integer. A DBNull
            ' result throws, and the Catch turns it into -1.
            Chiave = Cmd_Insert.ExecuteScalar()
            If Chiave <= 0 Then Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_finan_head")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Unlike CreaNuovoFinanziamento, this does not check the inner result before Commit. A False
    ''' result is committed and returned, and only an exception leads to Rollback and False.
    ''' </summary>
    Public Function ModificaFinanziamento(ByVal Chiave As Integer, ByVal Conto As String, ByVal Descrizione As String, ByVal Banca As String, ByVal DataContratto As Integer, ByVal NumRate As Integer, ByVal TipoTasso As TipoTasso, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ImportoTot As Decimal, ByVal PercInter As Decimal, ByVal GGPag As Integer, ByVal PagFineMese As Boolean, ByVal DataInizioPag As Integer, ByVal Cadenza As TelnoVan.TelnoVan.Periodo) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim Ok As Boolean = ModificaFinanziamento(DBData, DBDataTran, Chiave, Conto, Descrizione, Banca, DataContratto, NumRate, TipoTasso, Valuta, Cambio, ImportoTot, PercInter, GGPag, PagFineMese, DataInizioPag, Cadenza)

            DBDataTran.Commit()
            DBData.Close()

            Return Ok

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
