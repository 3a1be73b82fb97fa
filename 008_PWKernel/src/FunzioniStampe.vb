' Resolves printer addresses from an_stampanti for a paper format and document type, reads pending
' print jobs from dt_arch_xstampa, and hands them to a Ghostscript program whose path comes from
' the registry. TrovaStampante, StampaDocumenti and the retrieval methods have overloads that open
' their own ODBC connection from Login.DBAziendaString or take an open one; these delegate to an
' overload that also accepts an optional transaction. Every query in these methods filters on the
' company code in Login.Azienda. Each query binds its positional ? parameters through
' ImpostaParametri. The lookup, print and retrieval methods catch errors, log them through Utility
' and return Nothing or False instead of rethrowing, so callers must test the result.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniStampe

#Region "Variabili"

    ''' <summary>
    ''' Built from the same login in the constructor; every catch block in the class logs through
    ''' it, and the retrieval methods also pass Login.Utente.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Supplies the connection string, the company code used by the queries, the user's printer key
    ''' (Stampante), the database type for row limits and the user code for logging.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

#End Region

#Region "Costruttore & Destructor"

    ''' <summary>
    ''' Both fields come from this login and no method reassigns them, so an instance is bound to
    ''' one user and company for its whole life.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
    End Sub


#End Region

#Region "Funzioni"


    ''' <summary>
    ''' Maps each entry of ElencoParametri, whose values must be ParametriRicerca, to a printer
    ''' address under the same key, or to Nothing when no printer matches. If any step throws, it
    ''' logs the error and returns Nothing. All entries share one connection and a single command
    ''' whose text and parameters are rewritten for each query.
    ''' </summary>
    Public Function TrovaStampanti(ByVal ElencoParametri As SortedList) As SortedList
        Dim Valori As SortedList

        Dim DBdata As New Odbc.OdbcConnection
        Try
            Valori = New SortedList

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim QS As String
            ' Unlike TrovaStampante, this base query also accepts printers whose DITTA is empty or
            ' NULL; ExecuteScalar returns only the INDIRIZZO of the first matching row.
            QS = "SELECT INDIRIZZO" & _
                 " FROM an_stampanti" & _
                 " WHERE STATO='' AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
            Dim DBCommand As New Odbc.OdbcCommand()
            DBCommand.Connection = DBdata

            ''  elimina le chiavi doppie prima di queste query
            Dim ValoriUtilizzati As New Hashtable
            Dim Chiave As ParametriRicerca
            For Each item In ElencoParametri
                Chiave = CType(item.value, ParametriRicerca)
                ' Results are cached under format and type joined by a dash, e.g. A4 and FT give
                ' A4-FT, so repeated combinations issue no further query and reuse the cached
                ' address, even when it is Nothing.
                If ValoriUtilizzati.ContainsKey(Chiave.FormatoCarta & "-" & Chiave.TipoDocumento) Then
                    Valori.Add(item.key, ValoriUtilizzati.Item(Chiave.FormatoCarta & "-" & Chiave.TipoDocumento))
                Else
                    Dim QSW As String = ""
                    Dim ParametriSql As New ArrayList
                    ' Parameter order must follow the placeholders: DITTA first, then format, then
                    ' document type.
                    ParametriSql.Add(Me.Login.Azienda & "")
                    ' With a non-blank, positive printer key on the login, the first query is
                    ' pinned to that CHIAVE, concatenated into the SQL; otherwise it considers
                    ' every printer of the company.
                    If (Me.Login.Stampante Is Nothing OrElse Me.Login.Stampante.Trim = "") OrElse Me.Login.Stampante <= 0 Then
                    Else
                        QSW = QSW & " AND CHIAVE=" & Me.Login.Stampante
                    End If
                    ' LIKE with wildcards on both sides is a substring test: format A4 matches any
                    ' FORMATI value containing A4 anywhere.
                    QSW = QSW & " AND FORMATI LIKE ? AND TIPIDOCUMENTO LIKE ?"
                    ParametriSql.Add("%" & Chiave.FormatoCarta & "%")
                    ParametriSql.Add("%" & Chiave.TipoDocumento & "%")
                    DBCommand.CommandText = QS & QSW
                    Me.ImpostaParametri(DBCommand, ParametriSql)
                    Dim MyAns = DBCommand.ExecuteScalar
                    If MyAns IsNot Nothing AndAlso Not MyAns Is DBNull.Value Then
                        Valori.Add(item.key, MyAns)
                        ValoriUtilizzati.Add(Chiave.FormatoCarta & "-" & Chiave.TipoDocumento, (MyAns))
                    Else
                        ' Fallback after a miss: keeps the company filter and requires the format
                        ' in AZIENDALE, ignoring both the document type and the user's printer
                        ' key.
                        QSW = " AND AZIENDALE LIKE ?"
                        ParametriSql = New ArrayList
                        ParametriSql.Add(Me.Login.Azienda & "")
                        ParametriSql.Add("%" & Chiave.FormatoCarta & "%")
                        DBCommand.CommandText = QS & QSW
                        Me.ImpostaParametri(DBCommand, ParametriSql)
                        MyAns = DBCommand.ExecuteScalar
                        ' ExecuteScalar yields Nothing when no row matches, which passes this test
                        ' and is stored as Nothing; a DBNull address takes the else branch and is
                        ' stored as Nothing as well, so every miss ends as Nothing.
                        If Not MyAns Is DBNull.Value Then
                            Valori.Add(item.key, MyAns)
                            ValoriUtilizzati.Add(Chiave.FormatoCarta & "-" & Chiave.TipoDocumento, MyAns)
                        Else
                            Valori.Add(item.key, Nothing)
                            ValoriUtilizzati.Add(Chiave.FormatoCarta & "-" & Chiave.TipoDocumento, Nothing)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Me.Utility.LogRecord(ex)
            Return Nothing
        Finally
            ' Runs on both success and failure, closing the connection before either return.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
        Return Valori

    End Function

    ''' <summary>
    ''' Runs the transaction-aware lookup with no transaction; the connection must already be open.
    ''' </summary>
    Public Function TrovaStampante(ByRef DBData As Odbc.OdbcConnection, ByVal FormatoCarta As String, ByVal TipoDocumento As String) As Stampante
        Try

            Dim Answer As Stampante
            Answer = New Stampante

            Answer = TrovaStampante(DBData, Nothing, FormatoCarta, TipoDocumento)

            Return Answer

        Catch ex As Exception
            Me.Utility.LogRecord(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries up to four queries on an_stampanti, each only while Indirizzo is still empty or
    ''' Nothing: user printer key or AZIENDALE plus format and type, then format, type and
    ''' AZIENDALE, then format and type, then format and AZIENDALE. DITTA must equal the company
    ''' exactly here. If all miss, it returns a new empty Stampante; Nothing means an error was
    ''' logged.
    ''' </summary>
    Public Function TrovaStampante(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal FormatoCarta As String, ByVal TipoDocumento As String) As Stampante
        Try

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            Dim Answer As Stampante
            Answer = New Stampante

            Dim Sql As String
            Dim ParametriSql As New ArrayList
            'cerca prima se c'è una stampante indicata per il formato e il tipo
            'documento in base ai filtri dell'utente e all'azienda selezionata
            Sql = "SELECT * FROM an_stampanti" & _
                  " WHERE STATO='' AND DITTA=?"
            ParametriSql.Add(Me.Login.Azienda & "")
            ' Without a usable printer key, this step tests the format against AZIENDALE; with
            ' one, it pins CHIAVE instead and skips that test.
            If (Me.Login.Stampante Is Nothing OrElse Me.Login.Stampante.Trim = "") OrElse Me.Login.Stampante <= 0 Then
                Sql = Sql & " AND AZIENDALE LIKE ?"
                ParametriSql.Add("%" & FormatoCarta & "%")
            Else
                Sql = Sql & " AND CHIAVE=" & Me.Login.Stampante
            End If
            Sql = Sql & " AND FORMATI LIKE ?"
            ParametriSql.Add("%" & FormatoCarta & "%")
            Sql = Sql & " AND TIPIDOCUMENTO LIKE ?"
            ParametriSql.Add("%" & TipoDocumento & "%")

            ' When a transaction is supplied, the command is attached to it so the query runs
            ' inside the caller's unit of work.
            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(Sql, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Me.ImpostaParametri(DBCommand, ParametriSql)
            Dim DBDataReader As Odbc.OdbcDataReader = DBCommand.ExecuteReader
            ' Each matching row overwrites Answer, so the last row read is returned; with no ORDER
            ' BY, which row that is depends on the database.
            While DBDataReader.Read
                Answer = Me.RiempiStrutturaStampante(DBDataReader)
            End While
            DBDataReader.Close()

            ' Second step: the same filters the first step uses without a printer key, so it can
            ' only find something new when the key narrowed the first query.
            If If(Answer.Indirizzo, "") = "" Then
                Sql = "SELECT * FROM an_stampanti" & _
                      " WHERE STATO='' AND DITTA=?"
                ParametriSql = New ArrayList
                ParametriSql.Add(Me.Login.Azienda & "")
                Sql = Sql & " AND FORMATI LIKE ?"
                ParametriSql.Add("%" & FormatoCarta & "%")
                Sql = Sql & " AND TIPIDOCUMENTO LIKE ?"
                ParametriSql.Add("%" & TipoDocumento & "%")
                Sql = Sql & " AND AZIENDALE LIKE ?"
                ParametriSql.Add("%" & FormatoCarta & "%")

                If DBDataTran Is Nothing Then
                    DBCommand = New Odbc.OdbcCommand(Sql, DBData)
                Else
                    DBCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                End If
                Me.ImpostaParametri(DBCommand, ParametriSql)
                DBDataReader = DBCommand.ExecuteReader
                While DBDataReader.Read
                    Answer = Me.RiempiStrutturaStampante(DBDataReader)
                End While
                DBDataReader.Close()
            End If

            ' Third step drops both AZIENDALE and the printer key, accepting any company printer
            ' that lists the format and the document type.
            If If(Answer.Indirizzo, "") = "" Then
                'cerca se c'è una stampante indicata per il formato e il tipo
                'documento in base ai filtri dell'utente e all'azienda selezionata
                Sql = "SELECT * FROM an_stampanti" & _
                      " WHERE STATO='' AND DITTA=?"
                ParametriSql = New ArrayList
                ParametriSql.Add(Me.Login.Azienda & "")
                Sql = Sql & " AND FORMATI LIKE ?"
                ParametriSql.Add("%" & FormatoCarta & "%")
                Sql = Sql & " AND TIPIDOCUMENTO LIKE ?"
                ParametriSql.Add("%" & TipoDocumento & "%")

                If DBDataTran Is Nothing Then
                    DBCommand = New Odbc.OdbcCommand(Sql, DBData)
                Else
                    DBCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                End If
                Me.ImpostaParametri(DBCommand, ParametriSql)
                DBDataReader = DBCommand.ExecuteReader
                While DBDataReader.Read
                    Answer = Me.RiempiStrutturaStampante(DBDataReader)
                End While
                DBDataReader.Close()
            End If

            ' Last step drops the document type instead, requiring the format in both FORMATI and
            ' AZIENDALE.
            If If(Answer.Indirizzo, "") = "" Then
                'cerca se c'è una stampante indicata per il formato e il tipo
                'documento in base ai filtri dell'utente e all'azienda selezionata
                Sql = "SELECT * FROM an_stampanti" & _
                      " WHERE STATO='' AND DITTA=?"
                ParametriSql = New ArrayList
                ParametriSql.Add(Me.Login.Azienda & "")
                Sql = Sql & " AND FORMATI LIKE ?"
                ParametriSql.Add("%" & FormatoCarta & "%")
                Sql = Sql & " AND AZIENDALE LIKE ?"
                ParametriSql.Add("%" & FormatoCarta & "%")

                If DBDataTran Is Nothing Then
                    DBCommand = New Odbc.OdbcCommand(Sql, DBData)
                Else
                    DBCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                End If
                Me.ImpostaParametri(DBCommand, ParametriSql)
                DBDataReader = DBCommand.ExecuteReader
                While DBDataReader.Read
                    Answer = Me.RiempiStrutturaStampante(DBDataReader)
                End While
                DBDataReader.Close()
            End If

            'restituisce il risultato
            Return Answer

        Catch ex As Exception
            Me.Utility.LogRecord(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs the printing inside a new connection and transaction: commits only if every document
    ''' was handled, otherwise rolls back, so queue deletions made by the inner overload do not
    ''' persist, and returns False.
    ''' </summary>
    Public Function StampaDocumenti(ByVal DocumentiDaStampare As ArrayList) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload signals failure by returning False; throwing sends that case down
            ' the same rollback path as an exception.
            If Not StampaDocumenti(DBdata, DBdataTran, DocumentiDaStampare) Then Throw New Exception("er_StampaDocumenti")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex)
            Try
                ' The rollback is guarded and its own failure swallowed, so the method still
                ' returns False after logging the original error.
                If DBdataTran IsNot Nothing AndAlso DBdata.State <> ConnectionState.Closed Then DBdataTran.Rollback()
            Catch
            End Try
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' For each queued document that has both a path and a printer, starts the Ghostscript program
    ''' and then deletes its queue record inside the given transaction; documents missing either are
    ''' skipped and stay queued. The first failed deletion aborts the loop and returns False, and
    ''' print processes already started are not undone by a later rollback.
    ''' </summary>
    Public Function StampaDocumenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal DocumentiDaStampare As ArrayList) As Boolean
        Try
            'stampante di sistema ghostscript
            Dim FileGhostScript As String = ""
            Dim RK As Microsoft.Win32.RegistryKey
            ' Opened read-only; when the key is absent RK is Nothing and the path stays empty.
            RK = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ExampleVendor\PWService", False)
            If RK IsNot Nothing Then
                ' A missing value gives Nothing, which VB compares equal to an empty string, so it
                ' also ends in the exception below and a False result.
                FileGhostScript = RK.GetValue("GHOSTSCRIPTPATH")
                RK.Close()
            End If


            If FileGhostScript <> "" Then
                For Each Doc As DocumentoDaStampare In DocumentiDaStampare
                    If If(Doc.PercorsoDocumento, "") <> "" AndAlso If(Doc.Stampante, "") <> "" Then
                        Using p As New System.Diagnostics.Process

                        ' Builds /t followed by the quoted path and the quoted printer separated
                        ' by a space, e.g. path C:\q\a.pdf and printer P1 give /t "C:\q\a.pdf"
                        ' "P1".
                        p.StartInfo.Arguments = "/t " & Chr(34) & Doc.PercorsoDocumento & Chr(34) & Chr(32) & Chr(34) + Doc.Stampante + Chr(34)
                        p.StartInfo.FileName = FileGhostScript
                        ' Start does not wait for the program; leaving the Using block only
                        ' releases the Process object, so the queue record is deleted while
                        ' printing may still be running.
                        p.StartInfo.UseShellExecute = True
                        p.StartInfo.LoadUserProfile = True
                        p.Start()
                        End Using

                        'cancella il record dalla tabella dei documenti stampati
                        If Not Me.EliminaDocumentoDaStampare(DBdata, DBdataTran, Doc.Chiave) Then Throw New Exception("er_EliminaDocumentoDaStampare")
                    End If
                Next

            Else
                Throw New Exception("impossibile trovare ghostscript")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Funzione riempimento struttura DocumentoDaStampare
    ''' </summary>
    ''' <param name="RigheDati">riga del DataReader contenente i dati da inserire nella struttura</param>
    ''' <returns>restituisce un DocumentoDaStampare se il valore viene trovato</returns>
    ''' <remarks>struttura DocumentoDaStampare</remarks>
    Private Function RiempiStrutturaDocumentoDaStampare(ByVal RigheDati As IEnumerator) As DocumentoDaStampare
        Try
            ' The enumerator must already be positioned on a row by MoveNext; Current is a DataRow
            ' read through late-bound column indexing.
            Dim Riga As IEnumerator = RigheDati

            Dim Documento As New DocumentoDaStampare

            ' Each column listed must exist in the result; an absent column or a value that cannot
            ' be assigned to its field throws, and the row then maps to Nothing after logging.
            Documento.Chiave = Riga.Current("CHIAVE")
            Documento.PercorsoDocumento = Riga.Current("PERCORSODOCUMENTO")
            Documento.Stampante = Riga.Current("STAMPANTE")
            Documento.CodiceDoc = Riga.Current("CODICEDOC")
            Documento.Tipologia = Riga.Current("TIPOLOGIA")
            Documento.Quantita = Riga.Current("QUANTITA")
            Documento.QuantitaEtichToPrint = Riga.Current("QUANTITAETICH")
            Documento.ChiaveOrigine = Riga.Current("CHIAVEORIGINE")
            Documento.KConfEtich = Riga.Current("KCONFETICH")
            Documento.KEtich = Riga.Current("KETICH")
            Documento.CodaStampa = Riga.Current("CODASTAMPA")
            Documento.IncrementaEtich = Riga.Current("INCREMENTAETICH")
            Documento.ParametriStampa = Riga.Current("PARAMETRISTAMPA")

            Return Documento
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for a single lookup and closes it on every path.
    ''' </summary>
    Public Function RecuperaDocumentoDaStampare(ByVal Chiave As Integer) As DocumentoDaStampare
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim Answer As DocumentoDaStampare = RecuperaDocumentoDaStampare(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Answer

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For an already open connection used without a transaction.
    ''' </summary>
    Public Function RecuperaDocumentoDaStampare(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As DocumentoDaStampare
        Try
            Return RecuperaDocumentoDaStampare(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restituisce uno specifico documento da stampare
    ''' </summary>
    Public Function RecuperaDocumentoDaStampare(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As DocumentoDaStampare
        ' Chiave is an Integer, so concatenating it adds only a number to the SQL; the company
        ' code is the only positional parameter.
        Try
            Dim Answer As DocumentoDaStampare
            Answer = New DocumentoDaStampare

            Dim sql As String = "SELECT * FROM dt_arch_xstampa" & _
            " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" & _
              " AND CHIAVE=" & Chiave
            Dim ParametriSql As New ArrayList
            ParametriSql.Add(Me.Login.Azienda & "")
            Dim DBCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBdata)
            If Not DBdataTran Is Nothing Then DBCommand = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            Me.ImpostaParametri(DBCommand, ParametriSql)

            Dim adapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTRecDoc = New DataTable
            adapter.Fill(DTRecDoc)

            Dim RigheDati As IEnumerator = DTRecDoc.Rows.GetEnumerator
            ' With no matching row the loop never runs and a new empty DocumentoDaStampare is
            ' returned, not Nothing; with several rows the last one wins.
            While RigheDati.MoveNext
                Answer = RiempiStrutturaDocumentoDaStampare(RigheDati)
            End While

            Return Answer
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates to the transaction-aware overload and closes the
    ''' connection on every path.
    ''' </summary>
    Public Function RecuperaDocumentiDaStampare(ByVal codUtente As String, ByVal NumeroMaxDoc As Integer, ByVal FiltroTipologia As String, ByVal FiltroCoda As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim Answer As ArrayList = RecuperaDocumentiDaStampare(DBdata, Nothing, codUtente, NumeroMaxDoc, FiltroTipologia, FiltroCoda)
            DBdata.Close()
            Return Answer

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For an already open connection used without a transaction.
    ''' </summary>
    Public Function RecuperaDocumentiDaStampare(ByRef DBdata As Odbc.OdbcConnection, ByVal codUtente As String, ByVal NumeroMaxDoc As Integer, ByVal FiltroTipologia As String, ByVal FiltroCoda As String) As ArrayList
        Try
            Return RecuperaDocumentiDaStampare(DBdata, Nothing, codUtente, NumeroMaxDoc, FiltroTipologia, FiltroCoda)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restituisce una lista di documenti da stampare
    ''' controllando eventuali filtri tipologia o coda
    ''' </summary>
    Public Function RecuperaDocumentiDaStampare(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal codUtente As String, ByVal NumeroMaxDoc As Integer, ByVal FiltroTipologia As String, ByVal FiltroCoda As String) As ArrayList
        ' Lists pending records (STATO empty or NULL) belonging to the company or to no company,
        ' optionally narrowed by type, queue and user, ordered by CHIAVE. A positive NumeroMaxDoc
        ' caps the count; each row is mapped through RiempiStrutturaDocumentoDaStampare.
        Try
            Dim Answer As New ArrayList

            Dim Sql As String = ""
            Dim ParametriSql As New ArrayList
            'determina la query in base al numero massimo di righe da rest.
            If NumeroMaxDoc > 0 Then
                ' The cap is written per database: SQL Server gets TOP n after SELECT, MySQL gets
                ' LIMIT n after the ORDER BY below, so 50 yields SELECT TOP 50 * or a trailing
                ' LIMIT 50.
                Select Case Me.Login.DBType
                    Case DBType.MySQL
                        Sql = Sql & " SELECT * "
                    Case DBType.SQLServer
                        Sql = Sql & " SELECT TOP " & NumeroMaxDoc & " * "
                End Select
                Sql = Sql & " FROM dt_arch_xstampa "
                Sql = Sql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                ' Values go into ParametriSql in the same order as their placeholders appear:
                ' company, types, queues, user.
                ParametriSql.Add(Me.Login.Azienda & "")
                'filtri su tipologia
                If FiltroTipologia <> "" Then
                    ' ValoriFiltro strips surrounding single quotes, so 'FT','DDT' becomes FT and
                    ' DDT and the clause TIPOLOGIA IN (?,?), one placeholder per value.
                    Dim Tipologie() As String = Me.ValoriFiltro(FiltroTipologia)
                    Sql = Sql & " AND TIPOLOGIA IN (" & String.Join(",", Enumerable.Repeat("?", Tipologie.Length)) & ")"
                    ParametriSql.AddRange(Tipologie)
                End If
                'filtro su coda di stampa
                If If(FiltroCoda, "").Trim <> "" Then
                    ' Queue names are split on commas but neither trimmed one by one nor unquoted,
                    ' so A, B yields A and B with a leading space.
                    Dim Code() As String = If(FiltroCoda, "").Trim.Split(","c)
                    Sql = Sql & " AND CODASTAMPA IN (" & String.Join(",", Enumerable.Repeat("?", Code.Length)) & ")"
                    ParametriSql.AddRange(Code)
                End If
                'filtri su utente
                If codUtente <> "" Then
                    Sql = Sql & " AND PWUTENTE=?"
                    ParametriSql.Add(codUtente)
                End If
                Sql = Sql & " ORDER BY CHIAVE"
                Select Case Me.Login.DBType
                    Case DBType.MySQL
                        Sql = Sql & " LIMIT " & NumeroMaxDoc
                    Case DBType.SQLServer
                End Select
            Else
                ' NumeroMaxDoc of zero or less: the same filters with no cap.
                Sql = "SELECT * FROM dt_arch_xstampa WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                ParametriSql.Add(Me.Login.Azienda & "")
                'filtri su tipologia
                If FiltroTipologia <> "" Then
                    Dim Tipologie() As String = Me.ValoriFiltro(FiltroTipologia)
                    Sql = Sql & " AND TIPOLOGIA IN (" & String.Join(",", Enumerable.Repeat("?", Tipologie.Length)) & ")"
                    ParametriSql.AddRange(Tipologie)
                End If
                'filtro su coda di stampa
                If If(FiltroCoda, "").Trim <> "" Then
                    Dim Code() As String = If(FiltroCoda, "").Trim.Split(","c)
                    Sql = Sql & " AND CODASTAMPA IN (" & String.Join(",", Enumerable.Repeat("?", Code.Length)) & ")"
                    ParametriSql.AddRange(Code)
                End If
                'filtri su utente
                If codUtente <> "" Then
                    Sql = Sql & " AND PWUTENTE=?"
                    ParametriSql.Add(codUtente)
                End If
                Sql = Sql & " ORDER BY CHIAVE"
            End If

            Dim DBCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(Sql, DBdata)
            If Not DBdataTran Is Nothing Then DBCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Me.ImpostaParametri(DBCommand, ParametriSql)

            Dim adapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTRecDoc = New DataTable
            adapter.Fill(DTRecDoc)

            Dim RigheDati As IEnumerator = DTRecDoc.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' A row that fails to map adds Nothing to the list rather than being dropped.
                Answer.Add(RiempiStrutturaDocumentoDaStampare(RigheDati))
            End While

            Return Answer
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates to the transaction-aware overload and closes the
    ''' connection on every path.
    ''' </summary>
    Public Function RecuperaDocumentiDaStampareDaKEtich(ByVal KEtich As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim Answer As ArrayList = RecuperaDocumentiDaStampareDaKEtich(DBdata, Nothing, KEtich)
            DBdata.Close()
            Return Answer

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For an already open connection used without a transaction.
    ''' </summary>
    Public Function RecuperaDocumentiDaStampareDaKEtich(ByRef DBdata As Odbc.OdbcConnection, ByVal KEtich As Integer) As ArrayList
        Try
            Return RecuperaDocumentiDaStampareDaKEtich(DBdata, Nothing, KEtich)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restituisce una lista di documenti da stampare
    ''' in represa eseguo funzione in transazione
    ''' </summary>
    Public Function RecuperaDocumentiDaStampareDaKEtich(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KEtich As Integer) As ArrayList
        ' Returns every pending record of the company or of no company whose KETICH equals the
        ' given key, concatenated into the SQL as an Integer; there is no ORDER BY, so the list
        ' follows the database's order.
        Try
            Dim Answer As New ArrayList

            Dim Sql As String = ""
            Dim ParametriSql As New ArrayList
            Sql = "SELECT * FROM dt_arch_xstampa WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ParametriSql.Add(Me.Login.Azienda & "")
            'chiave etichetta di partenza
            Sql = Sql & " AND KETICH=" & KEtich
            'ritrova le etichette in base alla chiave KEtich
            Dim DBCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(Sql, DBdata)
            If Not DBdataTran Is Nothing Then DBCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Me.ImpostaParametri(DBCommand, ParametriSql)

            Dim adapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTRecDoc = New DataTable
            adapter.Fill(DTRecDoc)

            Dim RigheDati As IEnumerator = DTRecDoc.Rows.GetEnumerator
            While RigheDati.MoveNext
                Answer.Add(RiempiStrutturaDocumentoDaStampare(RigheDati))
            End While

            Return Answer
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imposta i parametri posizionali del comando nell'ordine indicato
    ''' </summary>
    Private Sub ImpostaParametri(ByVal DBCommand As Odbc.OdbcCommand, ByVal ParametriSql As ArrayList)
        ' Clearing matters because TrovaStampanti reuses one command for several queries;
        ' otherwise the previous query's parameters would pile up ahead of the new ones.
        DBCommand.Parameters.Clear()
        For Each Valore As Object In ParametriSql
            ' ODBC binds ? placeholders by position, so the generated names p0, p1 and so on only
            ' need to differ; the list order must match the placeholder order in the SQL.
            DBCommand.Parameters.AddWithValue("p" & DBCommand.Parameters.Count, Valore)
        Next
    End Sub

    ''' <summary>
    ''' Restituisce i valori di un elenco separato da virgole, senza apici di delimitazione
    ''' </summary>
    Private Function ValoriFiltro(ByVal Filtro As String) As String()
        ' Each entry is trimmed; one wrapped in single quotes loses them and has doubled quotes
        ' collapsed, e.g. 'A''B' becomes A'B. The length check keeps a lone quote as is, and empty
        ' entries stay empty strings.
        Dim Valori() As String = Filtro.Split(","c)
        For i As Integer = 0 To Valori.Length - 1
            Dim Valore As String = Valori(i).Trim
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Valore = Valore.Substring(1, Valore.Length - 2).Replace("''", "'")
            End If
            Valori(i) = Valore
        Next
        Return Valori
    End Function

#End Region

End Class
