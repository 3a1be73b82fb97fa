' Reads and writes production lines for the current company over ODBC. Most operations come as up
' to three overloads. The simplest opens its own connection from Login.DBAziendaString, or opens
' its own transaction for the insert and the update. It then calls an overload that takes a
' connection, and that one calls the full overload with an optional transaction. Only the full
' overload builds the SQL. Every level catches its own exceptions, logs them with
' Utility.LogRecord and returns Nothing or False instead of throwing, so callers must check the
' return value to detect failure.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniAnagrafiche

#Region "Linee di produzione"
    'Recupera l'elenco di tutte le linee di produzione
    Public Function RecuperaListaLineeProduzione(ByRef DBdata As OdbcConnection) As SortedList
        ' Passes Nothing as the transaction. The full overload already logs and returns Nothing on
        ' its own errors, so this Catch only sees failures raised outside that call.
        Try
            Return RecuperaListaLineeProduzione(DBdata, Nothing)
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    'Recupera l'elenco di tutte le linee di produzione
    Public Function RecuperaListaLineeProduzione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As SortedList
        Try
            Dim StrSql As String

            Dim lista As New SortedList

            ' Has no DITTA or STATO filter, so lines of every company and every state are
            ' returned, unlike the department and supplier lookups below.
            StrSql = "SELECT * FROM an_prz_linee"

            Dim CmdSql As OdbcCommand = Nothing
            ' The command joins the transaction only when one is given. If the connection has an
            ' open local transaction that is not passed here, ADO.NET rejects the command.
            If Not DBTran Is Nothing Then
                CmdSql = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                CmdSql = New OdbcCommand(StrSql, DBdata)
            End If

            ' Fill buffers the whole result into a DataTable. The loop below then reads from an
            ' in-memory reader and not from the live ODBC cursor.
            Dim adapter As New OdbcDataAdapter(CmdSql)
            Dim dsLinea As New DataTable
            adapter.Fill(dsLinea)

            Dim myReader As IDataReader = dsLinea.CreateDataReader
            Do While myReader.Read
                ' The list is keyed and sorted by CODICE. A duplicate code makes SortedList.Add
                ' throw, and the Catch then returns Nothing for the whole call instead of a
                ' partial list.
                lista.Add(myReader("CODICE"), RiempiStrutturaLineaProduzione(myReader))
            Loop
            'Chiudo il data reader
            myReader.Close()

            ' No rows gives an empty SortedList, while any failure gives Nothing, so callers can
            ' tell "no lines" from "error".
            Return lista
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens it here and closes it both on success and in Finally, so
    ''' callers pass only the search text.
    ''' </summary>
    Public Function RecuperaListaLineeProduzioneDaDescrizione(ByVal Descrizione As String) As ArrayList
        'Apro una connessione con il database
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The full overload never throws and returns Nothing on error, so lista may be Nothing
            ' here and is returned unchanged.
            Dim lista As ArrayList = RecuperaListaLineeProduzioneDaDescrizione(DBData, Nothing, Descrizione)

            'Chiudo la connessione al database
            DBData.Close()

            Return lista
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            ' Closes the connection only when Open or the query failed before the explicit Close
            ' above. On success it is already closed and this is skipped.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same search on a connection the caller owns, outside any transaction.
    ''' </summary>
    Public Function RecuperaListaLineeProduzioneDaDescrizione(ByRef DBdata As OdbcConnection, ByVal Descrizione As String) As ArrayList
        Try
            Return RecuperaListaLineeProduzioneDaDescrizione(DBdata, Nothing, Descrizione)
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaLineeProduzioneDaDescrizione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Descrizione As String) As ArrayList
        Try
            Dim StrSql As String

            Dim lista As New ArrayList

            ' LIKE gets the text exactly as given, with no wildcards added. "FORNO%" matches
            ' descriptions starting with FORNO, while plain "FORNO" behaves as an equality test,
            ' with case rules set by the database. No DITTA or STATO filter is applied.
            StrSql = "SELECT * FROM an_prz_linee WHERE DESCRIZIONE LIKE ?"

            Dim CmdSql As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                CmdSql = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                CmdSql = New OdbcCommand(StrSql, DBdata)
            End If
            ' ODBC binds ? placeholders by position, so the parameter name is only a label.
            ' Appending "" turns a Nothing description into an empty string.
            CmdSql.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")

            Dim adapter As New OdbcDataAdapter(CmdSql)
            Dim dsLinea As New DataTable
            adapter.Fill(dsLinea)

            Dim myReader As IDataReader = dsLinea.CreateDataReader
            Do While myReader.Read
                ' Unlike the full list, results go into an ArrayList in the order the database
                ' returns them, with no key, so duplicate codes are kept.
                lista.Add(RiempiStrutturaLineaProduzione(myReader))
            Loop
            'Chiudo il data reader
            myReader.Close()

            Return lista
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection for the department lookup and returns Nothing if opening or querying
    ''' fails.
    ''' </summary>
    Public Function RecuperaLineeProdDaReparto(ByVal CodiceReparto As String) As ArrayList
        'Apro una connessione con il database
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim lista As ArrayList = RecuperaLineeProdDaReparto(DBData, Nothing, CodiceReparto)

            'Chiudo la connessione al database
            DBData.Close()

            Return lista
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the department lookup on a caller-owned connection with no transaction.
    ''' </summary>
    Public Function RecuperaLineeProdDaReparto(ByRef DBdata As OdbcConnection, ByVal CodiceReparto As String) As ArrayList
        Try
            Return RecuperaLineeProdDaReparto(DBdata, Nothing, CodiceReparto)
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    Public Function RecuperaLineeProdDaReparto(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceReparto As String) As ArrayList
        Try
            Dim StrSql As String

            Dim lista As New ArrayList

            ' A line qualifies when its DITTA is empty or NULL, meaning shared by all companies,
            ' or equals the current company, and when its STATO is empty or NULL.
            StrSql = "SELECT CODICE FROM an_prz_linee WHERE " & _
                     " ( DITTA IS NULL OR DITTA='' OR DITTA=? ) AND " & _
                     " (STATO='' OR STATO IS NULL)"

            ' REPARTO is appended after the DITTA test, so its parameter must be added second.
            StrSql += " AND REPARTO=?"

            Dim CmdSql As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                CmdSql = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                CmdSql = New OdbcCommand(StrSql, DBdata)
            End If
            ' The parameters are added in placeholder order: the current company first, then the
            ' department code.
            CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CmdSql.Parameters.AddWithValue("@REPARTO", CodiceReparto & "")

            Dim adapter As New OdbcDataAdapter(CmdSql)
            Dim dsLinea As New DataTable
            ' The result is fully loaded before the loop, so each RecuperaLineaProduzione call can
            ' run its own query on the same connection and transaction.
            adapter.Fill(dsLinea)

            For Each rigaLinea As DataRow In dsLinea.Rows
                ' Each code is trimmed, then loaded by a separate RecuperaLineaProduzione call, so
                ' N matching lines cost N+1 queries. Whatever that call returns, including
                ' Nothing, is added to the list as it is.
                lista.Add(RecuperaLineaProduzione(DBdata, DBTran, (rigaLinea("CODICE") & "").trim))
            Next

            Return lista
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    'Restituisce l'elenco delle linee di uno specifico impianto
    Public Function RecuperaLineeProdDaImpianto(ByVal CodImpianto As String) As ArrayList
        'Apro una connessione con il database
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim lista As ArrayList = RecuperaLineeProdDaImpianto(DBData, Nothing, CodImpianto)

            'Chiudo la connessione al database
            DBData.Close()

            Return lista
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    'Restituisce l'elenco delle linee di uno specifico impianto
    Public Function RecuperaLineeProdDaImpianto(ByRef DBdata As OdbcConnection, ByVal CodImpianto As String) As ArrayList
        Try
            Return RecuperaLineeProdDaImpianto(DBdata, Nothing, CodImpianto)
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    'Restituisce l'elenco delle linee di uno specifico impianto
    Public Function RecuperaLineeProdDaImpianto(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodImpianto As String) As ArrayList
        Try
            Dim lista As New ArrayList

            'Recupero l'elenco delle linee
            Dim StrSql As String = ""
            ' Reads the plant's LINEAPRODUZIONE column, which holds the plant's line codes as one
            ' comma-separated text, with the same company and active-state filters as the
            ' department query.
            StrSql = "SELECT LINEAPRODUZIONE FROM an_prz_impianti WHERE " & _
                     " ( DITTA IS NULL OR DITTA='' OR DITTA=? ) AND " & _
                     " (STATO='' OR STATO IS NULL)"

            ' CODICE here is the plant code in an_prz_impianti, not a line code.
            StrSql += " AND CODICE=?"

            Dim CmdSql As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                CmdSql = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                CmdSql = New OdbcCommand(StrSql, DBdata)
            End If
            CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CmdSql.Parameters.AddWithValue("@CODICE", CodImpianto & "")

            ' ExecuteScalar returns the first column of the first row, or Nothing when no plant
            ' matches. Concatenating with "" turns that into an empty string, so a missing plant
            ' yields an empty list.
            Dim CodLinea As String = "" & CmdSql.ExecuteScalar
            If CodLinea.Trim <> "" Then
                ' Splits on commas with no trimming. "L01,L02" looks up L01 and L02, but "L01,
                ' L02" looks up " L02" with its leading space, and a trailing comma produces an
                ' empty code that is still looked up.
                Dim codici() As String = CodLinea.ToString.Split(",")
                For Each codice As String In codici
                    lista.Add(RecuperaLineaProduzione(DBdata, DBTran, codice))
                Next
            End If

            ' An unknown plant or an empty LINEAPRODUZIONE gives an empty list, and an error gives
            ' Nothing.
            Return lista
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection for the supplier lookup. The result is "" when no purchase line matches
    ''' and Nothing on failure.
    ''' </summary>
    Public Function RecuperaCodiceLineaAcquistoFornitore(ByVal Fornitore As String) As String
        'Apro una connessione con il database
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim codice As String = RecuperaCodiceLineaAcquistoFornitore(DBData, Nothing, Fornitore)

            'Chiudo la connessione al database
            DBData.Close()

            Return codice
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the supplier lookup on a caller-owned connection with no transaction.
    ''' </summary>
    Public Function RecuperaCodiceLineaAcquistoFornitore(ByRef DBdata As OdbcConnection, ByVal Fornitore As String) As String
        Try
            Return RecuperaCodiceLineaAcquistoFornitore(DBdata, Nothing, Fornitore)
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    Public Function RecuperaCodiceLineaAcquistoFornitore(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Fornitore As String) As String
        Try
            Dim StrSql As String = "SELECT CODICE FROM an_prz_linee WHERE " & _
                     "(DITTA IS NULL OR DITTA='' OR DITTA=? ) AND " & _
                     "(STATO='' OR STATO IS NULL)"
            ' 'A' is the code that InserisciLineaProduzione_Dati writes for TipoLinea.Acquisto. A
            ' line matches when it is generic (FORNITORE empty) or tied to this supplier. Lines
            ' whose FORNITORE is NULL match neither test.
            StrSql += " AND TIPOLINEA='A' AND (FORNITORE = '' OR FORNITORE = ?)"
            ' Descending order puts a supplier-specific line before the generic one, and
            ' ExecuteScalar keeps only the first row. For example, with L1 (FORNITORE '') and L2
            ' (FORNITORE 'F01'), supplier F01 gets L2, while F02 falls back to L1.
            StrSql += " ORDER BY FORNITORE DESC"

            Dim CmdSql As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                CmdSql = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                CmdSql = New OdbcCommand(StrSql, DBdata)
            End If
            CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' The supplier code is trimmed, so " F01 " matches rows stored as "F01".
            CmdSql.Parameters.AddWithValue("@FORNITORE", (Fornitore & "").Trim)

            ' When no row matches, ExecuteScalar gives Nothing and this returns "", which differs
            ' from the Nothing returned on an error.
            Return (CmdSql.ExecuteScalar & "").Trim
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    'Inserisce una linea di produzione sul database
    Public Function InserisciLineaProduzione(ByVal Codice As String, ByVal Descrizione As String, _
                                             ByVal GiorniFissiProduzione As Integer, ByVal LottoStandard As Decimal, ByVal TempoProdLottoStandard As Decimal, ByVal GiorniAnticipo As Integer, _
                                             ByVal GeneraProposteOrdinePariFabbisogno As Boolean, ByVal GeneraProposteOrdineQuantitaFissa As Boolean, ByVal GeneraProposteOrdineConMinimoQuantita As _
                                             Boolean, ByVal LottoMinimo As Decimal, ByVal GeneraProposteOrdineCoperturePeriodo As Boolean, ByVal PeriodoDiCopertura As Integer, _
                                             ByVal TipoLinea As FunzioniAnagrafiche.TipoLinea, ByVal Fornitore As String, ByVal UtilizzaSoloMultipliLottoMinimo As Boolean, _
                                             ByVal TempiConsegna As Decimal, ByVal LineaAutomatica As Boolean, ByVal Reparto As String, ByVal ConfermaAutomaticaOrdini As Boolean,
                                             ByVal ProdottoFinito As Boolean, ByVal AutoProgramma As Boolean, ByVal MonteOreSett As Decimal, ByVal PezziConf As Integer, _
                                             ByVal PezziPallet As Integer, ByVal OperazioneLinea As TipoOperazione, ByVal MagaPrelOperazione As String, ByVal FaseOperazione As String, _
                                             ByVal NonAggiornareCommessa As Boolean, ByVal PrelieviAutomaticiProduzione As Boolean, ByVal MantieniLotto As Boolean, _
                                             ByVal EliminaOrdineDaVendita As Boolean) As Boolean
        'Apro una connessione con il database
        Dim DBdata As New OdbcConnection()
        ' Declared before Try so the Catch can roll back. It stays Nothing if Open or
        ' BeginTransaction fails, and the rollback is then skipped.
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The insert runs inside its own transaction, so a failed insert leaves no partial row
            ' behind.
            DBTran = DBData.BeginTransaction()

            ' The inner overload catches its own errors and returns False. This explicit Throw is
            ' what sends a failure into the Catch, where the rollback happens.
            If Not InserisciLineaProduzione(DBData, DBTran, Codice, Descrizione, GiorniFissiProduzione, LottoStandard, TempoProdLottoStandard, GiorniAnticipo, GeneraProposteOrdinePariFabbisogno, GeneraProposteOrdineQuantitaFissa, GeneraProposteOrdineConMinimoQuantita, _
                                            LottoMinimo, GeneraProposteOrdineCoperturePeriodo, PeriodoDiCopertura, TipoLinea, Fornitore, UtilizzaSoloMultipliLottoMinimo, _
                                            TempiConsegna, LineaAutomatica, Reparto, ConfermaAutomaticaOrdini, ProdottoFinito, AutoProgramma, MonteOreSett, PezziConf, _
                                            PezziPallet, OperazioneLinea, MagaPrelOperazione, FaseOperazione, _
                                            NonAggiornareCommessa, PrelieviAutomaticiProduzione, MantieniLotto, EliminaOrdineDaVendita) Then Throw New Exception("er_InserisciLineaProduzione")

            ' Commits only after the insert reported exactly one affected row.
            DBTran.Commit()
            'Chiudo la connessione al database
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Undoes the insert on any failure, including one reported only through a False
            ' return.
            If Not DBTran Is Nothing Then DBTran.Rollback()

            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    'Inserisce una linea di produzione sul database
    Public Function InserisciLineaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, _
                                             ByVal GiorniFissiProduzione As Integer, ByVal LottoStandard As Decimal, ByVal TempoProdLottoStandard As Decimal, ByVal GiorniAnticipo As Integer, _
                                             ByVal GeneraProposteOrdinePariFabbisogno As Boolean, ByVal GeneraProposteOrdineQuantitaFissa As Boolean, ByVal GeneraProposteOrdineConMinimoQuantita As _
                                             Boolean, ByVal LottoMinimo As Decimal, ByVal GeneraProposteOrdineCoperturePeriodo As Boolean, ByVal PeriodoDiCopertura As Integer, _
                                             ByVal TipoLinea As FunzioniAnagrafiche.TipoLinea, ByVal Fornitore As String, ByVal UtilizzaSoloMultipliLottoMinimo As Boolean, _
                                             ByVal TempiConsegna As Decimal, ByVal LineaAutomatica As Boolean, ByVal Reparto As String, ByVal ConfermaAutomaticaOrdini As Boolean,
                                             ByVal ProdottoFinito As Boolean, ByVal AutoProgramma As Boolean, ByVal MonteOreSett As Decimal, ByVal PezziConf As Integer, _
                                             ByVal PezziPallet As Integer, ByVal OperazioneLinea As TipoOperazione, ByVal MagaPrelOperazione As String, ByVal FaseOperazione As String, _
                                             ByVal NonAggiornareCommessa As Boolean, ByVal PrelieviAutomaticiProduzione As Boolean, ByVal MantieniLotto As Boolean, _
                                             ByVal EliminaOrdineDaVendita As Boolean) As Boolean
        ' Adds only another catch-and-log layer. One failed insert is logged by _Dati, then again
        ' here through the rethrown message, and again by the self-contained overload, so it can
        ' leave up to three log records. The caller must pass the transaction that is active on
        ' DBdata.
        Try
            If Not InserisciLineaProduzione_Dati(DBdata, DBdataTran, Codice, Descrizione, GiorniFissiProduzione, LottoStandard, TempoProdLottoStandard, GiorniAnticipo, GeneraProposteOrdinePariFabbisogno, GeneraProposteOrdineQuantitaFissa, GeneraProposteOrdineConMinimoQuantita, _
                                            LottoMinimo, GeneraProposteOrdineCoperturePeriodo, PeriodoDiCopertura, TipoLinea, Fornitore, UtilizzaSoloMultipliLottoMinimo, _
                                            TempiConsegna, LineaAutomatica, Reparto, ConfermaAutomaticaOrdini, ProdottoFinito, AutoProgramma, MonteOreSett, PezziConf, _
                                            PezziPallet, OperazioneLinea, MagaPrelOperazione, FaseOperazione, _
                                            NonAggiornareCommessa, PrelieviAutomaticiProduzione, MantieniLotto, EliminaOrdineDaVendita) Then Throw New Exception("er_InserisciLineaProduzione_Dati")

            Return True
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT for a new line record and reports success only when exactly one row was
    ''' written.
    ''' </summary>
    Private Function InserisciLineaProduzione_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, _
                                                   ByVal GiorniFissiProduzione As Integer, ByVal LottoStandard As Decimal, ByVal TempoProdLottoStandard As Decimal, ByVal GiorniAnticipo As Integer, _
                                                   ByVal GeneraProposteOrdinePariFabbisogno As Boolean, ByVal GeneraProposteOrdineQuantitaFissa As Boolean, ByVal GeneraProposteOrdineConMinimoQuantita As _
                                                   Boolean, ByVal LottoMinimo As Decimal, ByVal GeneraProposteOrdineCoperturePeriodo As Boolean, ByVal PeriodoDiCopertura As Integer, _
                                                   ByVal TipoLinea As FunzioniAnagrafiche.TipoLinea, ByVal Fornitore As String, ByVal UtilizzaSoloMultipliLottoMinimo As Boolean, _
                                                   ByVal TempiConsegna As Decimal, ByVal LineaAutomatica As Boolean, ByVal Reparto As String, ByVal ConfermaAutomaticaOrdini As Boolean,
                                                   ByVal ProdottoFinito As Boolean, ByVal AutoProgramma As Boolean, ByVal MonteOreSett As Decimal, ByVal PezziConf As Integer, _
                                                   ByVal PezziPallet As Integer, ByVal OperazioneLinea As TipoOperazione, ByVal MagaPrelOperazione As String, ByVal FaseOperazione As String, _
                                                   ByVal NonAggiornareCommessa As Boolean, ByVal PrelieviAutomaticiProduzione As Boolean, ByVal MantieniLotto As Boolean, _
                                                   ByVal EliminaOrdineDaVendita As Boolean) As Boolean
        Try
            'Effettuo la scrittura dell'anagrafica
            Dim StrInsert As String = "INSERT INTO an_prz_linee (" + _
                                       "INUSE," + _
                                       "USERINUSE," + _
                                       "PRGINUSE," + _
                                       "PWDATA," + _
                                       "PWUTENTE," + _
                                       "PWPROGRAMMA," + _
                                       "DITTA," + _
                                       "STATO," + _
                                       "CODICE," + _
                                       "DESCRIZIONE," + _
                                       "GIORNIFISSIPRODUZIONE," + _
                                       "LOTTOSTANDARD," + _
                                       "TEMPOPRODLOTTOSTANDARD," + _
                                       "GIORNIANTICIPO," + _
                                       "GENERAPROPORDPARIFABISOGNO," + _
                                       "GENERAPROPORDQUANTITAFISSA," + _
                                       "GENERAPROPORDCONMINIMOQUANTITA," + _
                                       "LOTTOMINIMO," + _
                                       "GENERAPROPORDCOPERTURAPERIODO," + _
                                       "PERIODODICOPERTURA," + _
                                       "TIPOLINEA," + _
                                       "FORNITORE," + _
                                       "UTILIZZASOLOMULTIPLILOTTO," + _
                                       "TEMPICONSEGNA," + _
                                       "LINEAAUTOMATICA," + _
                                       "REPARTO," + _
                                       "CONFERMAAUTOMATICAORDINI," + _
                                       "PRODFINITO," + _
                                       "AUTOPROGRAMMA," + _
                                       "MONTEORESETT," + _
                                       "PEZZICONF," + _
                                       "PEZZIPALLET," + _
                                       "OPERAZIONELINEA," + _
                                       "MAGAOPERAZIONE," + _
                                       "FASEOPERAZIONE," + _
                                       "NONAGGIORNARECOMMESSA," + _
                                       "PRELIEVIAUTOMATICIPRODUZIONE," + _
                                       "MANTIENILOTTO," + _
                                       "ELIMINAORDINEDAVENDITA" + _
                                       ")"
            ' Fixed values are written for INUSE (0), USERINUSE and PRGINUSE (empty) and PWDATA
            ' (the database's current timestamp). The first two placeholders are PWUTENTE and
            ' PWPROGRAMMA.
            StrInsert += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            StrInsert += "?,"
            ' STATO is written as '', so the new line passes the "STATO empty or NULL" filter used
            ' by the lookups above.
            StrInsert += "'',"
            ' These 31 placeholders cover CODICE through ELIMINAORDINEDAVENDITA. Together with the
            ' three above they make 34, matching the 34 parameters added below. A new column needs
            ' its name, placeholder and parameter all at the same position.
            StrInsert += "?,?,?,?,?,?,?,?,?,?,"
            StrInsert += "?,?,?,?,?,?,?,?,?,?,"
            StrInsert += "?,?,?,?,?,?,?,?,?,?,"
            StrInsert += "?"
            StrInsert += ")"

            ' Maps the enum to the one-letter code stored in TIPOLINEA. Any other enum value
            ' leaves CodTipoLinea as Nothing, and that is what gets passed.
            Dim CodTipoLinea As String = Nothing
            Select Case TipoLinea
                Case FunzioniAnagrafiche.TipoLinea.Acquisto
                    CodTipoLinea = "A"
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneEsterna
                    CodTipoLinea = "T"
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneInterna
                    CodTipoLinea = "P"
            End Select

            ' The command is always built with DBdataTran, so the row is written inside the
            ' caller's transaction and is committed or rolled back with it.
            Dim CmdInsert As New OdbcCommand(StrInsert, DBdata, DBdataTran)
            ' Parameters must be added in exactly the column order of StrInsert, because ODBC
            ' matches them to ? by position and ignores their names.
            CmdInsert.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CmdInsert.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' DITTA is the current company, so the new line is visible to the "DITTA=?" filters of
            ' that company.
            CmdInsert.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CmdInsert.Parameters.AddWithValue("@CODICE", Codice & "")
            CmdInsert.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            CmdInsert.Parameters.AddWithValue("@GIORNIFISSIPRODUZIONE", GiorniFissiProduzione)
            ' Math.Round on a Decimal without a mode uses banker's rounding (to even). Quantities
            ' keep 6 decimals, and the two time values below keep 8.
            CmdInsert.Parameters.AddWithValue("@LOTTOSTANDARD", Math.Round(LottoStandard, 6))
            CmdInsert.Parameters.AddWithValue("@TEMPOPRODLOTTOSTANDARD", Math.Round(TempoProdLottoStandard, 8))
            CmdInsert.Parameters.AddWithValue("@GIORNIANTICIPO", GiorniAnticipo)
            ' Boolean.ToString gives "True" or "False", lowered here to "true" or "false". The
            ' flags in this group are stored as that text, while PRODFINITO and the flags after it
            ' go through Utility.Convert_BooleanToInt instead.
            CmdInsert.Parameters.AddWithValue("@GENERAPROPORDPARIFABISOGNO", GeneraProposteOrdinePariFabbisogno.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("@GENERAPROPORDQUANTITAFISSA", GeneraProposteOrdineQuantitaFissa.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("@GENERAPROPORDCONMINIMOQUANTITA", GeneraProposteOrdineConMinimoQuantita.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("@LOTTOMINIMO", Math.Round(LottoMinimo, 6))
            CmdInsert.Parameters.AddWithValue("@GENERAPROPORDCOPERTURAPERIODO", GeneraProposteOrdineCoperturePeriodo.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("@PERIODODICOPERTURA", PeriodoDiCopertura)
            CmdInsert.Parameters.AddWithValue("@TIPOLINEA", CodTipoLinea)
            CmdInsert.Parameters.AddWithValue("@FORNITORE", Fornitore & "")
            CmdInsert.Parameters.AddWithValue("@UTILIZZASOLOMULTIPLILOTTO", UtilizzaSoloMultipliLottoMinimo.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("@TEMPICONSEGNA", Math.Round(TempiConsegna, 8))
            CmdInsert.Parameters.AddWithValue("@LINEAAUTOMATICA", LineaAutomatica.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("@REPARTO", Reparto & "")
            CmdInsert.Parameters.AddWithValue("@CONFERMAAUTOMATICAORDINI", ConfermaAutomaticaOrdini.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("@PRODFINITO", Utility.Convert_BooleanToInt(ProdottoFinito))
            CmdInsert.Parameters.AddWithValue("@AUTOPROGRAMMA", Utility.Convert_BooleanToInt(AutoProgramma))
            ' This is the only value rounded AwayFromZero. For example, 1.0000005 becomes 1.000001
            ' here, but would become 1.000000 under the banker's rounding used for LottoStandard.
            CmdInsert.Parameters.AddWithValue("@MONTEORESETT", Math.Round(MonteOreSett, 6, MidpointRounding.AwayFromZero))
            CmdInsert.Parameters.AddWithValue("@PEZZICONF", PezziConf)
            CmdInsert.Parameters.AddWithValue("@PEZZIPALLET", PezziPallet)
            ' The enum is stored as its underlying integer, so renumbering TipoOperazione would
            ' change the meaning of rows already saved.
            CmdInsert.Parameters.AddWithValue("@OPERAZIONELINEA", CInt(OperazioneLinea))
            CmdInsert.Parameters.AddWithValue("@MAGAOPERAZIONE", MagaPrelOperazione & "")
            CmdInsert.Parameters.AddWithValue("@FASEOPERAZIONE", FaseOperazione & "")
            CmdInsert.Parameters.AddWithValue("@NONAGGIORNARECOMMESSA", Utility.Convert_BooleanToInt(NonAggiornareCommessa))
            CmdInsert.Parameters.AddWithValue("@PRELIEVIAUTOMATICIPRODUZIONE", Utility.Convert_BooleanToInt(PrelieviAutomaticiProduzione))
            CmdInsert.Parameters.AddWithValue("@MANTIENILOTTO", Utility.Convert_BooleanToInt(MantieniLotto))
            CmdInsert.Parameters.AddWithValue("@ELIMINAORDINEDAVENDITA", Utility.Convert_BooleanToInt(EliminaOrdineDaVendita))

            ' Any count other than exactly one is treated as failure. Database errors such as a
            ' duplicate code also land in the Catch, and both cases are logged and return False.
            If CmdInsert.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciLineaProduzione_Dati")

            Return True
        Catch ex As Exception
            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Modifica una linea di produzione
    Public Function ModificaLineaProduzione(ByVal Codice As String, ByVal Descrizione As String, _
                                            ByVal GiorniFissiProduzione As Integer, ByVal LottoStandard As Decimal, ByVal TempoProdLottoStandard As Decimal, ByVal GiorniAnticipo As Integer, _
                                            ByVal GeneraProposteOrdinePariFabbisogno As Boolean, ByVal GeneraProposteOrdineQuantitaFissa As Boolean, ByVal GeneraProposteOrdineConMinimoQuantita As _
                                            Boolean, ByVal LottoMinimo As Decimal, ByVal GeneraProposteOrdineCoperturePeriodo As Boolean, ByVal PeriodoDiCopertura As Integer, _
                                            ByVal TipoLinea As FunzioniAnagrafiche.TipoLinea, ByVal Fornitore As String, ByVal UtilizzaSoloMultipliLottoMinimo As Boolean, _
                                            ByVal TempiConsegna As Decimal, ByVal LineaAutomatica As Boolean, ByVal Reparto As String, ByVal ConfermaAutomaticaOrdini As Boolean,
                                            ByVal ProdottoFinito As Boolean, ByVal AutoProgramma As Boolean, ByVal MonteOreSett As Decimal, ByVal PezziConf As Integer, _
                                            ByVal PezziPallet As Integer, ByVal OperazioneLinea As TipoOperazione, ByVal MagaPrelOperazione As String, ByVal FaseOperazione As String, _
                                            ByVal NonAggiornareCommessa As Boolean, ByVal PrelieviAutomaticiProduzione As Boolean, ByVal MantieniLotto As Boolean, _
                                            ByVal EliminaOrdineDaVendita As Boolean) As Boolean
        'Apro una connessione con il database
        Dim DBdata As New OdbcConnection()
        ' Declared outside Try so the Catch can roll back. It stays Nothing when the connection
        ' cannot be opened.
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The update gets its own transaction, so a failed update is rolled back rather than
            ' partly applied.
            DBTran = DBData.BeginTransaction()

            'Modifico la linea
            If Not ModificaLineaProduzione(DBData, DBTran, Codice, Descrizione, GiorniFissiProduzione, LottoStandard, TempoProdLottoStandard, GiorniAnticipo, GeneraProposteOrdinePariFabbisogno, GeneraProposteOrdineQuantitaFissa, GeneraProposteOrdineConMinimoQuantita, _
                                           LottoMinimo, GeneraProposteOrdineCoperturePeriodo, PeriodoDiCopertura, TipoLinea, Fornitore, UtilizzaSoloMultipliLottoMinimo, _
                                           TempiConsegna, LineaAutomatica, Reparto, ConfermaAutomaticaOrdini, ProdottoFinito, AutoProgramma, MonteOreSett, PezziConf, _
                                           PezziPallet, OperazioneLinea, MagaPrelOperazione, FaseOperazione, _
                                           NonAggiornareCommessa, PrelieviAutomaticiProduzione, MantieniLotto, EliminaOrdineDaVendita) Then Throw New Exception("er_ModificaLineaProduzione")

            ' Commits only when the transactional ModificaLineaProduzione overload returned True.
            ' A False return is turned into an exception above so that it reaches the rollback.
            DBTran.Commit()
            'Chiudo la connessione al database
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Rolls back every change made through DBTran before the failure is logged and False
            ' is returned.
            If Not DBTran Is Nothing Then DBTran.Rollback()

            'Scrittura errore per HomeApplication
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
#End Region

End Class
