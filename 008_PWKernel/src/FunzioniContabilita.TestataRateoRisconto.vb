' Reads and inserts rateo/risconto header rows in the dt_ratris_head table. Each lookup has three
' overloads: one opens its own connection from Login.DBAziendaString, one uses a caller's open
' connection, and one also takes an optional transaction, builds the SQL, fills a DataTable and
' maps each row through RiempiStrutturaTestataRateoRisconto. Inserts also step down through three
' overloads, from one that owns both connections and the transaction to one that checks the
' license and configuration, draws a document number, inserts the row and reads its key back.
' Errors are logged rather than thrown, and come back as Nothing or -1.
Imports System.Data.Odbc
Imports System.Math
Imports System.IO
Partial Public Class FunzioniContabilita

#Region "GESTIONE TESTATA RATEO RISCONTO"

    ''' <summary>
    ''' Maps the row the enumerator is on, so the caller must already have called MoveNext; Current
    ''' is read late-bound by column name, and a missing column or a value that can't convert to its
    ''' property type lands in the Catch, which logs it and returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaTestataRateoRisconto(ByVal RigheDati As IEnumerator) As TestataRateoRisconto
        Try
            ' Several column names differ from the property names (DATAFINECOMP to DataFinComp,
            ' NUMFATT to NumeroFattura, AVANZCONTABILIZ to AvanzConta, PWINUSER to PwInsUsr,
            ' ANALITICA to UsaAnalitica), and DITTA, STATO and the in-use columns are not carried
            ' into the structure.
            Dim RisultantTestataRateoRisconto As New TestataRateoRisconto With {
                .Chiave = RigheDati.Current("CHIAVE"),
            .Numero = RigheDati.Current("NUMERO"),
            .Tipo = RigheDati.Current("TIPO"),
            .DataIniComp = RigheDati.Current("DATAINICOMP"),
            .DataFinComp = RigheDati.Current("DATAFINECOMP"),
            .Conto = RigheDati.Current("CONTO"),
            .Valuta = RigheDati.Current("VALUTA"),
            .Cambio = RigheDati.Current("CAMBIO"),
            .Importo = RigheDati.Current("IMPORTO"),
            .ImportoVa = RigheDati.Current("IMPORTOVA"),
            .KFattura = RigheDati.Current("KFATTURA"),
            .KRegContFatt = RigheDati.Current("KREGCONTFATT"),
            .Ciclo = RigheDati.Current("CICLO"),
            .NumeroFattura = RigheDati.Current("NUMFATT"),
            .AvanzConta = RigheDati.Current("AVANZCONTABILIZ"),
            .Descrizione = RigheDati.Current("DESCRIZIONE"),
            .PwInsUsr = RigheDati.Current("PWINUSER"),
            .PwInsDate = RigheDati.Current("PWINDATE"),
            .VersioneCalcolo = RigheDati.Current("VERSIONECALCOLO"),
            .UsaAnalitica = RigheDati.Current("ANALITICA"),
            .KRegExtraContRipAnal = RigheDati.Current("KREGEXTRACONTRIPANAL"),
            .ModRilevazRatRis = RigheDati.Current("MODRILEVAZRATRIS")
            }
            Return RisultantTestataRateoRisconto
        Catch ex As Exception
            ' The error is logged under the current user, and the Nothing returned is
            ' indistinguishable from "no row", so callers can't tell a failed mapping apart from
            ' an absent record.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that owns its connection: it opens a connection to the company
    ''' database, delegates with no transaction, and always closes the connection, whether the
    ''' lookup succeeds or fails.
    ''' </summary>
    Public Function RecuperaTestataRateoRisconto(ByVal Chiave As Integer) As TestataRateoRisconto
        Dim DB_PwDati As New OdbcConnection
        Try
            DB_PwDati.ConnectionString = Login.DBAziendaString
            DB_PwDati.Open()
            ' Passing Nothing as the transaction makes the innermost overload build a plain
            ' command on this private connection.
            RecuperaTestataRateoRisconto = RecuperaTestataRateoRisconto(DB_PwDati, Nothing, Chiave)
            DB_PwDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRisconto = Nothing
        Finally
            ' Covers the paths where Open or the query threw before the explicit Close was
            ' reached.
            If DB_PwDati.State <> ConnectionState.Closed Then
                DB_PwDati.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without opening or closing it, so the caller must pass one that
    ''' is already open and stays responsible for closing it.
    ''' </summary>
    Public Function RecuperaTestataRateoRisconto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataRateoRisconto
        Try
            RecuperaTestataRateoRisconto = RecuperaTestataRateoRisconto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRisconto = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks a header up by CHIAVE alone; unlike the other lookups in this file it applies no STATO
    ''' or DITTA filter, so it also returns rows of other companies or with a non-empty status.
    ''' </summary>
    Public Function RecuperaTestataRateoRisconto(ByRef DBdata As OdbcConnection,
                                     ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataRateoRisconto

        Try
            Dim TestataRateoRisconto As TestataRateoRisconto = Nothing
            ' The integer key is concatenated directly, so Chiave = 15 gives "SELECT * FROM
            ' dt_ratris_head WHERE  CHIAVE=15".
            Dim strSQLRateoRisconto As String = "SELECT * FROM dt_ratris_head WHERE " _
            & " CHIAVE=" & Chiave
            Dim cmd As Odbc.OdbcCommand
            cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata)
            ' When a transaction is supplied, the command is rebuilt with it so the read runs
            ' inside the caller's transaction and can see rows that transaction has inserted but
            ' not committed.
            If DBdataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata, DBdataTran)
            End If
            Dim dw As Odbc.OdbcDataAdapter
            dw = New Odbc.OdbcDataAdapter(cmd)
            Dim DT_DatiRateoRisconto As New DataTable
            dw.Fill(DT_DatiRateoRisconto)
            Dim rowsRateoRisconto As IEnumerator = DT_DatiRateoRisconto.Rows.GetEnumerator
            ' Each row overwrites the previous result, so with several matches the last row
            ' returned by the query wins, and with no rows the result stays Nothing.
            While rowsRateoRisconto.MoveNext
                TestataRateoRisconto = RiempiStrutturaTestataRateoRisconto(rowsRateoRisconto)
            End While

            RecuperaTestataRateoRisconto = TestataRateoRisconto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRisconto = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Same three-overload pattern as the CHIAVE lookup, but it finds a header by the invoice key
    ''' stored in KFATTURA.
    ''' </summary>
    Public Function RecuperaTestataRateoRiscontoDaKFatt(ByVal KFatt As Integer) As TestataRateoRisconto
        Dim DB_PwDati As New OdbcConnection
        Try
            DB_PwDati.ConnectionString = Login.DBAziendaString
            DB_PwDati.Open()
            ' Delegates with a Nothing transaction, so the query runs on this freshly opened
            ' connection outside any transaction.
            RecuperaTestataRateoRiscontoDaKFatt = RecuperaTestataRateoRiscontoDaKFatt(DB_PwDati, Nothing, KFatt)
            DB_PwDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRiscontoDaKFatt = Nothing
        Finally
            If DB_PwDati.State <> ConnectionState.Closed Then
                DB_PwDati.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves closing it to the
    ''' caller.
    ''' </summary>
    Public Function RecuperaTestataRateoRiscontoDaKFatt(ByRef DBdata As OdbcConnection, ByVal KFatt As Integer) As TestataRateoRisconto
        Try
            RecuperaTestataRateoRiscontoDaKFatt = RecuperaTestataRateoRiscontoDaKFatt(DBdata, Nothing, KFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRiscontoDaKFatt = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a single header for the invoice; if more than one active row shares the same
    ''' KFATTURA, only the last one read is returned.
    ''' </summary>
    Public Function RecuperaTestataRateoRiscontoDaKFatt(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction, ByVal KFatt As Integer) As TestataRateoRisconto

        Try
            Dim TestataRateoRisconto As TestataRateoRisconto = Nothing
            ' Restricts the search to active rows of the current company: STATO must be NULL or
            ' empty, and DITTA must be NULL, empty or equal to Login.Azienda. For example, a row
            ' with STATO 'X' is skipped even if its KFATTURA matches.
            Dim strSQLRateoRisconto As String = "SELECT * FROM dt_ratris_head WHERE " _
            & "(STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SQL) & "')  "
            strSQLRateoRisconto = strSQLRateoRisconto & " AND KFATTURA = " & KFatt
            Dim cmd As Odbc.OdbcCommand
            cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata)
            If DBdataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata, DBdataTran)
            End If
            Dim dw As Odbc.OdbcDataAdapter
            dw = New Odbc.OdbcDataAdapter(cmd)
            Dim DT_DatiRateoRisconto As New DataTable
            dw.Fill(DT_DatiRateoRisconto)
            Dim rowsRateoRisconto As IEnumerator = DT_DatiRateoRisconto.Rows.GetEnumerator
            While rowsRateoRisconto.MoveNext
                TestataRateoRisconto = RiempiStrutturaTestataRateoRisconto(rowsRateoRisconto)
            End While
            RecuperaTestataRateoRiscontoDaKFatt = TestataRateoRisconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRiscontoDaKFatt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every active header linked to a journal registration key. The result is an empty
    ''' ArrayList when nothing matches, and Nothing only when an error occurred.
    ''' </summary>
    Public Function RecuperaTestateRateoRiscontoDaKRegContFatt(ByVal KRegCont As Integer) As ArrayList
        Dim DB_PwDati As New OdbcConnection
        Try
            DB_PwDati.ConnectionString = Login.DBAziendaString
            DB_PwDati.Open()
            ' Opens a private connection and delegates with no transaction; the Finally block
            ' below closes it on every path.
            RecuperaTestateRateoRiscontoDaKRegContFatt = RecuperaTestateRateoRiscontoDaKRegContFatt(DB_PwDati, Nothing, KRegCont)
            DB_PwDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestateRateoRiscontoDaKRegContFatt = Nothing
        Finally
            If DB_PwDati.State <> ConnectionState.Closed Then
                DB_PwDati.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Works on the caller's already open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaTestateRateoRiscontoDaKRegContFatt(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer) As ArrayList
        Try
            RecuperaTestateRateoRiscontoDaKRegContFatt = RecuperaTestateRateoRiscontoDaKRegContFatt(DBdata, Nothing, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestateRateoRiscontoDaKRegContFatt = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same STATO and DITTA filter as the invoice lookup, but matches on KREGCONTFATT and
    ''' keeps all matching rows instead of the last one.
    ''' </summary>
    Public Function RecuperaTestateRateoRiscontoDaKRegContFatt(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As ArrayList
        Try
            Dim RateoRiscontoArray As New ArrayList
            Dim strSQLRateoRisconto As String = "SELECT * FROM dt_ratris_head WHERE " _
            & "(STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SQL) & "')  "
            strSQLRateoRisconto = strSQLRateoRisconto & " AND KREGCONTFATT = " & KRegCont
            Dim cmd As Odbc.OdbcCommand
            cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata)
            If DBdataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata, DBdataTran)
            End If
            Dim dw As Odbc.OdbcDataAdapter
            dw = New Odbc.OdbcDataAdapter(cmd)
            Dim DT_DatiRateoRisconto As New DataTable
            dw.Fill(DT_DatiRateoRisconto)
            Dim rowsRateoRisconto As IEnumerator = DT_DatiRateoRisconto.Rows.GetEnumerator
            While rowsRateoRisconto.MoveNext
                ' If mapping a row fails, RiempiStrutturaTestataRateoRisconto returns Nothing and
                ' that Nothing is still added, so the list can contain Nothing entries.
                RateoRiscontoArray.Add(RiempiStrutturaTestataRateoRisconto(rowsRateoRisconto))
            End While
            RecuperaTestateRateoRiscontoDaKRegContFatt = RateoRiscontoArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestateRateoRiscontoDaKRegContFatt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a header by the key held in KREGEXTRACONTRIPANAL, following the same own-connection,
    ''' caller-connection and transaction overload pattern.
    ''' </summary>
    Public Function RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica(ByVal KRegContRipartiz As Integer) As TestataRateoRisconto
        Dim DB_PwDati As New OdbcConnection
        Try
            DB_PwDati.ConnectionString = Login.DBAziendaString
            DB_PwDati.Open()
            RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica = RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica(DB_PwDati, Nothing, KRegContRipartiz)
            DB_PwDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica = Nothing
        Finally
            If DB_PwDati.State <> ConnectionState.Closed Then
                DB_PwDati.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the lookup runs on the caller's connection outside any
    ''' transaction.
    ''' </summary>
    Public Function RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica(ByRef DBdata As OdbcConnection, ByVal KRegContRipartiz As Integer) As TestataRateoRisconto
        Try
            RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica = RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica(DBdata, Nothing, KRegContRipartiz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica = Nothing
        End Try
    End Function
    Public Function RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction, ByVal KRegContRipartiz As Integer) As TestataRateoRisconto

        Try
            Dim TestataRateoRisconto As TestataRateoRisconto = Nothing
            ' The WHERE condition comes from Utility.SQL_DittaStato, and the AND appended on the
            ' next line requires that the returned text already be a complete condition.
            Dim strSQLRateoRisconto As String = "SELECT * FROM dt_ratris_head WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            strSQLRateoRisconto = strSQLRateoRisconto & " AND KREGEXTRACONTRIPANAL = " & KRegContRipartiz
            Dim cmd As Odbc.OdbcCommand
            cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata)
            If DBdataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strSQLRateoRisconto, DBdata, DBdataTran)
            End If
            Dim dw As Odbc.OdbcDataAdapter
            dw = New Odbc.OdbcDataAdapter(cmd)
            Dim DT_DatiRateoRisconto As New DataTable
            dw.Fill(DT_DatiRateoRisconto)
            Dim rowsRateoRisconto As IEnumerator = DT_DatiRateoRisconto.Rows.GetEnumerator
            ' As in the other single-result lookups, the last matching row wins and no match
            ' leaves the result Nothing.
            While rowsRateoRisconto.MoveNext
                TestataRateoRisconto = RiempiStrutturaTestataRateoRisconto(rowsRateoRisconto)
            End While
            RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica = TestataRateoRisconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Top-level insert that owns all resources: a read connection for configuration lookups
    ''' outside the transaction, and a write connection whose transaction covers both the counter
    ''' update and the INSERT, so the two are committed or rolled back together.
    ''' </summary>
    Public Function InserisciTestataRateoRisconto(ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal DataIniComp As Integer, ByVal DataFinComp As Integer, ByVal Conto As String,
                                 ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal KFatt As Integer, ByVal KregContFatt As Integer,
                                 ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal NumeroFattura As String,
                                 ByVal Desc As String, ByVal UsaAnalitica As Boolean) As Integer
        Dim DB_PwDati As New OdbcConnection
        Dim DB_PwDati_Write As New OdbcConnection
        Dim t As OdbcTransaction = Nothing
        Try
            DB_PwDati.ConnectionString = Login.DBAziendaString
            DB_PwDati.Open()
            DB_PwDati_Write.ConnectionString = Login.DBAziendaString
            DB_PwDati_Write.Open()
            ' Only the write connection is transactional; anything read through DB_PwDati does not
            ' see the uncommitted counter change or the new row.
            t = DB_PwDati_Write.BeginTransaction

            Dim KRateoRisconto As Integer = InserisciTestataRateoRisconto(DB_PwDati, DB_PwDati_Write, t, Tipo, DataIniComp, DataFinComp, Conto,
                                 Valuta, Cambio, Importo, ImportoVA, KFatt, KregContFatt, Ciclo, NumeroFattura, Desc, UsaAnalitica)

            ' The inner overload reports failure as -1 (or 0 when no key is read back), so any
            ' non-positive key is turned into an exception here to reach the rollback.
            If KRateoRisconto <= 0 Then
                Throw New Exception("er_InserisciTestataRateoRisconto")
            End If

            ' Commit happens before the connections close; closing with the transaction still
            ' pending would discard the insert.
            t.Commit()
            DB_PwDati_Write.Close()
            DB_PwDati.Close()

            InserisciTestataRateoRisconto = KRateoRisconto
        Catch ex As Exception
            ' Logged under the fixed tag "PWNET" rather than the user, then everything done on the
            ' write connection is rolled back and -1 is returned.
            Utility.LogRecord(ex, "PWNET")
            If t IsNot Nothing Then
                t.Rollback()
            End If
            InserisciTestataRateoRisconto = -1
        Finally
            ' Both connections are closed here on every path, including when Open failed or the
            ' commit threw.
            If DB_PwDati_Write.State <> ConnectionState.Closed Then
                DB_PwDati_Write.Close()
            End If
            If DB_PwDati.State <> ConnectionState.Closed Then
                DB_PwDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Middle overload for callers that already hold a write connection and transaction: it opens
    ''' only its own read connection and never commits or rolls back, so on -1 the caller must undo
    ''' its own transaction.
    ''' </summary>
    Public Function InserisciTestataRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                    ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal DataIniComp As Integer, ByVal DataFinComp As Integer, ByVal Conto As String,
                                      ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal KFatt As Integer, ByVal KregContFatt As Integer,
                                      ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal NumeroFattura As String,
                                      ByVal Desc As String, ByVal UsaAnalitica As Boolean) As Integer
        Dim DB_PwDati As New OdbcConnection
        Try
            DB_PwDati.ConnectionString = Login.DBAziendaString
            DB_PwDati.Open()
            Dim KRateoRisconto As Integer = InserisciTestataRateoRisconto(DB_PwDati, DBdata, DBdataTran, Tipo, DataIniComp, DataFinComp, Conto,
                                 Valuta, Cambio, Importo, ImportoVA, KFatt, KregContFatt, Ciclo, NumeroFattura, Desc, UsaAnalitica)

            ' A non-positive key is thrown only to reach the shared Catch, which returns -1; the
            ' read connection is closed in Finally either way.
            If KRateoRisconto <= 0 Then
                Throw New Exception("er_InserisciTestataRateoRisconto")
            End If
            DB_PwDati.Close()
            InserisciTestataRateoRisconto = KRateoRisconto
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            InserisciTestataRateoRisconto = -1
        Finally
            If DB_PwDati.State <> ConnectionState.Closed Then
                DB_PwDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce la testata di un rateo/risconto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Tipo">Tipo rateo/risconto</param>
    ''' <param name="DataIniComp">Data inizio competenza esercizio</param>
    ''' <param name="DataFinComp">Data fine competenza esercizio</param>
    ''' <param name="Conto">Conto su cui è abbuinato il rateo/risconto</param>
    ''' <param name="Valuta">Valuta del rateo/risconto</param>
    ''' <param name="Cambio">Cambio</param>
    ''' <param name="Importo">Importo rateo/risconto in valuta partita</param>
    ''' <param name="ImportoVA">Importo rateo/risconto valuta azienda</param>
    ''' <param name="KFatt">Chiave fattura in contabilità fattura</param>
    ''' <param name="KregContFatt">Chiave movimenti giornale</param>
    ''' <param name="Ciclo">Ciclo nel giornale</param>
    ''' <param name="Desc">Descrizione rateo/risconto</param>
    ''' <param name="UsaAnalitica">Indica se il rateo/risconto ha associata la contabilità analitica</param>
    ''' <returns>Chiave dell'inserimento newrecano nei rateo/risconto se positiva, -1 se negativa</returns>
    ''' <remarks>La codifica della testata del rateo/risconto è automatica. Stessa cosa per la sua chiave</remarks>
    Public Function InserisciTestataRateoRisconto(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                    ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal DataIniComp As Integer, ByVal DataFinComp As Integer, ByVal Conto As String,
                                      ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal KFatt As Integer, ByVal KregContFatt As Integer,
                                      ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal NumeroFattura As String,
                                      ByVal Desc As String, ByVal UsaAnalitica As Boolean) As Integer
        Try
            ' Nothing is read or written without a valid license; the exception becomes a -1
            ' return below.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim AppoStrSQL As String = ""
            Dim cmdPwDati As Odbc.OdbcCommand = Nothing
            ' CODCONTARATRIS must be configured and non-blank. Its trimmed value is the document
            ' code whose counter configuration numbers the header, so a blank value stops the
            ' insert before the counter is touched.
            Dim codConto As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBdataRead, "CODCONTARATRIS")
            If If(codConto, "").Trim() = "" Then
                'si controlla che esista un codice trova documento nella contabilità
                Throw New Exception("er_RecuperaValoreDefConfConta_CODCONTARATRIS")
            End If
            ' The detection mode comes from configuration through an implicit conversion to
            ' ModRilevazRatRis; Nessuno is rejected, and any other value is stored in
            ' MODRILEVAZRATRIS.
            Dim ModRilevazRatRisPiano As ModRilevazRatRis = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBdataRead, "MODRILEVRATRIS")
            If ModRilevazRatRisPiano = ModRilevazRatRis.Nessuno Then
                Throw New Exception("er_RecuperaValoreDefConfConta_MODRILEVRATRIS")
            End If

            'verifica trova documento
            Dim ArrayRecuperaConfCodici As ArrayList = FunzioniPegasoWeb.recuperaConfCodici(DBdataRead, "DOC", If(codConto, "").Trim, Nothing)
            ' Both a Nothing result and an empty list mean there is no counter configuration for
            ' the code, and the code is appended to the error text.
            If ArrayRecuperaConfCodici Is Nothing OrElse (ArrayRecuperaConfCodici IsNot Nothing AndAlso ArrayRecuperaConfCodici.Count = 0) Then
                Throw New Exception("er_recuperaconfconta_" & If(codConto, "").Trim)
            End If

            ' The number is drawn on the write connection inside the transaction, so a later
            ' failure rolls the counter back with the insert. The year argument is the first four
            ' digits of DataIniComp, which for a yyyyMMdd value is its year; a value shorter than
            ' four digits makes Substring throw, and the method returns -1.
            Dim NumeroRateoRisconto As String = FunzioniPegasoWeb.calcolaNumDoc_Contatore(DBdata, DBdataTran, ArrayRecuperaConfCodici,
                                                                                          DataIniComp.ToString.Substring(0, 4), True)

            ' The VALUES list built below follows this column order exactly, so adding or moving a
            ' column means changing both lists together.
            AppoStrSQL = "INSERT INTO  dt_ratris_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,NUMERO,TIPO,DATAINICOMP,DATAFINECOMP,CONTO,VALUTA,CAMBIO,
                        IMPORTO,IMPORTOVA,KFATTURA,KREGCONTFATT,CICLO,NUMFATT,AVANZCONTABILIZ,DESCRIZIONE,VERSIONECALCOLO,ANALITICA,KREGEXTRACONTRIPANAL,MODRILEVAZRATRIS,
                        PWINUSER,PWINDATE)"
            ' The in-use fields are set to 0 and the session id, and that session id in USERINUSE
            ' is what the read-back query later uses to find the row. CHIAVE is computed inside
            ' the statement as COALESCE(MAX(CHIAVE)+1,1): an empty table gives 1, and a current
            ' maximum of 41 gives 42.
            AppoStrSQL = AppoStrSQL & " VALUES(0,'" & Utility.ValidateString(Login.SessionID, TelnoVan.TelnoVan.MatchType.SQL) & "','',"
            ' PWDATA takes the database's CURRENT_TIMESTAMP, while PWINDATE at the end takes the
            ' application server's date.
            AppoStrSQL = AppoStrSQL & "CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.SQL) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' STATO is written as an empty string, so the new row passes the "STATO IS NULL OR
            ' STATO=''" filter used by the lookups above.
            AppoStrSQL = AppoStrSQL & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SQL) & "','',"
            'CHIAVE
            AppoStrSQL = AppoStrSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ratris_head AS NEWK),"
            'NUMERO
            AppoStrSQL = AppoStrSQL & "'" & Utility.ValidateString(NumeroRateoRisconto, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            'TIPO
            AppoStrSQL = AppoStrSQL & Tipo & ","
            'DATAINICOMP
            AppoStrSQL = AppoStrSQL & DataIniComp & ","
            'DATAFINECOMP
            AppoStrSQL = AppoStrSQL & DataFinComp & ","
            'CONTO
            AppoStrSQL = AppoStrSQL & "'" & Utility.ValidateString(Conto, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            'VALUTA
            AppoStrSQL = AppoStrSQL & "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            'CAMBIO
            AppoStrSQL = AppoStrSQL & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            'IMPORTO
            AppoStrSQL = AppoStrSQL & Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            'IMPORTOVA
            AppoStrSQL = AppoStrSQL & Math.Round(ImportoVA, 2).ToString.Replace(",", ".") & ","
            'KFATTURA
            AppoStrSQL = AppoStrSQL & KFatt & ","
            'KREGCONTFATT
            AppoStrSQL = AppoStrSQL & KregContFatt & ","
            'CICLO
            AppoStrSQL = AppoStrSQL & Ciclo & ","
            'NUMFATT
            AppoStrSQL = AppoStrSQL & "'" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            'AVANZCONTABILIZ
            AppoStrSQL = AppoStrSQL & 0 & ","
            'DESCRIZIONE
            AppoStrSQL = AppoStrSQL & "'" & Utility.ValidateString(Desc, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            'VERSIONECALCOLO
            AppoStrSQL = AppoStrSQL & 1 & ","
            'ANALITICA
            AppoStrSQL = AppoStrSQL & Utility.Convert_BooleanToInt(UsaAnalitica) & ","
            'KREGEXTRACONTRIPANAL
            AppoStrSQL = AppoStrSQL & "0,"
            'MODRILEVAZRATRIS
            AppoStrSQL = AppoStrSQL & ModRilevazRatRisPiano & ",'"
            'PWINUSER, PWINDATE
            AppoStrSQL = AppoStrSQL & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' By this point the enums Tipo, Ciclo and the detection mode have been concatenated as
            ' their numeric values. Cambio is rounded to 6 decimals and the amounts to 2, with
            ' commas swapped for dots so that a culture-formatted 1234,5 is sent as 1234.5.
            ' AVANZCONTABILIZ starts at 0, VERSIONECALCOLO at 1, and KREGEXTRACONTRIPANAL at 0,
            ' while PWINDATE is an unquoted yyyyMMdd number.
            AppoStrSQL = AppoStrSQL & Date.Now.ToString("yyyyMMdd") & ")"
            cmdPwDati = New OdbcCommand(AppoStrSQL, DBdata, DBdataTran)
            ' Anything other than exactly one affected row is treated as a failure.
            If cmdPwDati.ExecuteNonQuery <> 1 Then 'errore
                Throw New Exception("er_InserisciRecordGiornale")
            End If
            Dim chiave As Integer = 0
            ' The key is read back within the same transaction as the highest CHIAVE carrying this
            ' session's id in USERINUSE, so it sees the uncommitted row just inserted.
            AppoStrSQL = "SELECT MAX(CHIAVE) FROM dt_ratris_head WHERE USERINUSE='" & Utility.ValidateString(Login.SessionID, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            cmdPwDati = New OdbcCommand(AppoStrSQL, DBdata, DBdataTran)
            ' A NULL result comes back as DBNull, and concatenating it with "" yields "", which
            ' leaves chiave at 0; callers treat that as failure because they reject any key that
            ' is not positive.
            Dim chiaveString As String = cmdPwDati.ExecuteScalar & ""
            If chiaveString <> "" Then
                chiave = Integer.Parse(chiaveString)
            End If
            ' A positive key means success, while 0 (no row found) and -1 (exception) both signal
            ' failure to the outer overloads.
            InserisciTestataRateoRisconto = chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            InserisciTestataRateoRisconto = -1
        End Try

    End Function

#End Region

End Class
