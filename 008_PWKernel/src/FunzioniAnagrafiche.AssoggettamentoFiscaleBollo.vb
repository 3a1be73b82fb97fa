' Reads and updates rows of two company-scoped tables over ODBC: the VAT register table
' an_registriiva and the tax-subjection table an_assogiva. Several lookups come as three
' overloads. The first opens its own connection from Login.DBAziendaString and always closes it in
' Finally. The second takes an open connection and passes Nothing as the transaction. The third
' does the query, enlisting the command in the transaction only when one is given. Every query
' loads a DataTable and walks it with a reader made from that table, and an_assogiva rows become
' AssoggettamentoFiscale values through RiempiStrutturaAssoggettamentoFiscale. Errors are logged
' with Utility.LogRecord and returned as Nothing, False or an empty string, never thrown, so
' callers must check results.
Imports PWKernel.FunzioniGenerali
Imports PWKernel.DBAccesso
Imports PWKernel.Utility
Imports PWKernel.TipoTracciato

Partial Public Class FunzioniAnagrafiche

#Region "Funzioni-Anagrafiche-Registro-IVA"
    ''' <summary>
    ''' Metodo che ritorna una HashTable contenente le informazioni dei registri iva presenti nell'archivio (Tabella an_registriiva)
    ''' relativi ad una connessione specifica nella transazione specificata
    ''' </summary>
    ''' <param name="DBdata">Connessione ODBC ad un database</param>
    ''' <param name="DBTran">Istanza della transazione aperta sulla connessione</param>
    Public Function RecuperaRegistriIvaEsterometro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, EseguiEsterometro As Boolean) As Hashtable
        ' Builds a Hashtable of the registers visible to Login.Azienda, keyed by trimmed CODICE.
        ' Rows with a null or empty DITTA count as shared, and rows with a non-empty STATO are
        ' excluded. Only rows whose ESTEROMETRO column matches the flag are kept.
        Try
            Dim lista As New Hashtable
            Dim strsql As String = "SELECT * FROM an_registriiva WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The Boolean is passed through Utility.Convert_IntToBoolean and the result is
            ' concatenated directly after the equals sign, so the column is compared with whatever
            ' that helper yields for True or False.
            strsql = strsql & " AND ESTEROMETRO=" & Utility.Convert_IntToBoolean(EseguiEsterometro)
            Dim cmd As Odbc.OdbcCommand
            ' A command run on a connection that has a pending local transaction must be given
            ' that transaction or ADO.NET refuses to execute it. Passing Nothing is only valid
            ' when no transaction is open.
            If DBTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBdata, DBTran)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBdata)
            End If
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            ' Fill reads every matching row into memory, and CreateDataReader then gives a forward
            ' reader over the DataTable. No live database reader is left open on the connection,
            ' and the per-row helpers that expect an IDataReader can be reused.
            da.Fill(dt)
            Dim rec As IDataReader = dt.CreateDataReader
            Do While rec.Read
                ' Concatenating with "" turns a null CODICE into an empty key before Trim. Two
                ' rows whose trimmed codes collide make Hashtable.Add throw, and the catch below
                ' then discards the whole result.
                lista.Add((rec("CODICE") & "").trim, RiempiStrutturaRegistroIVA(rec))
            Loop
            Return lista
        Catch ex As Exception
            ' Any failure, including a duplicate key, yields Nothing rather than a partial table,
            ' so callers must test for Nothing before using the result.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna le informazioni sugli ultimi dati registrati per un registro IVA
    ''' </summary>
    ''' <param name="CodRegistro">codice del registro</param>
    ''' <param name="DataUltimaStampa">data ultima stampa</param>
    ''' <param name="UltimaPagStampata">ultima pagina stampata</param>
    ''' <param name="UltimaRigaStampata">ultima riga stampata</param>
    ''' <param name="ProgIvaVen">progressivo iva o cespiti vendita</param>
    ''' <param name="ProgIvaAcq">progressivo iva o cespiti acquisto</param>
    Public Function ModificaInfoRegIva(CodRegistro As String, DataUltimaStampa As Integer, UltimaPagStampata As Integer, UltimaRigaStampata As Integer, ProgIvaVen As Integer, ProgIvaAcq As Integer) As Boolean
        ' Standalone overload that owns its connection and transaction. It opens, begins a
        ' transaction, delegates the UPDATE to the connection-based overload, then commits.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction
            ' The inner overload reports failure by returning False rather than throwing. Raising
            ' an exception here is what routes that case into the catch and its rollback, instead
            ' of committing.
            If ModificaInfoRegIva(DBdata, DBTran, CodRegistro, DataUltimaStampa, UltimaPagStampata, UltimaRigaStampata, ProgIvaVen, ProgIvaAcq) = False Then Throw New Exception("er_ModificaInfoRegIva_" & CodRegistro)
            DBTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' DBTran is still Nothing if Open or BeginTransaction failed, so rollback is attempted
            ' only when a transaction was actually started.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            ' Guarantees the connection is closed on every path, including after a rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna le informazioni sugli ultimi dati registrati per un registro IVA
    ''' </summary>
    ''' <param name="CodRegistro">codice del registro</param>
    ''' <param name="DataUltimaStampa">data ultima stampa</param>
    ''' <param name="UltimaPagStampata">ultima pagina stampata</param>
    ''' <param name="UltimaRigaStampata">ultima riga stampata</param>
    ''' <param name="ProgIvaVen">progressivo iva o cespiti vendita</param>
    ''' <param name="ProgIvaAcq">progressivo iva o cespiti acquisto</param>
    Public Function ModificaInfoRegIva(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodRegistro As String, DataUltimaStampa As Integer, UltimaPagStampata As Integer, UltimaRigaStampata As Integer, ProgIvaVen As Integer, ProgIvaAcq As Integer) As Boolean
        ' Writes the audit columns PWUTENTE, PWDATA and PWPROGRAMMA together with the five numeric
        ' values in one UPDATE. The numbers are concatenated as they are, so the caller decides
        ' their encoding.
        Try
            Dim strsql As String = "UPDATE an_registriiva"
            strsql = strsql & " SET PWUTENTE='" & Login.Utente & "',"
            strsql = strsql & " PWDATA=CURRENT_TIMESTAMP,"
            strsql = strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strsql = strsql & " DATAULTIMASTAMPA=" & DataUltimaStampa & ","
            strsql = strsql & " ULTIMAPAGSTAMPATA=" & UltimaPagStampata & ","
            strsql = strsql & " ULTIMARIGASTAMPATA=" & UltimaRigaStampata & ","
            strsql = strsql & " PROGIVAVENDITE=" & ProgIvaVen & ","
            strsql = strsql & " PROGIVAACQUISTI=" & ProgIvaAcq
            ' The code is trimmed and passed through Utility.ValidateString before being quoted.
            ' The row is selected by CODICE alone, with no DITTA or STATO condition.
            strsql = strsql & " WHERE CODICE='" & Utility.ValidateString((CodRegistro & "").Trim, TelnoVan.TelnoVan.MatchType.Ugual) & "'"
            ' The transaction is passed straight through. With Nothing, the update runs outside
            ' any transaction on the caller's connection.
            Dim DBCmd As New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
            ' An unknown code is treated as an error. For example, if CodRegistro "XX" matches no
            ' row, ExecuteNonQuery returns 0, the exception is thrown, caught and logged, and the
            ' method returns False.
            If DBCmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaInfoRegIva_" & CodRegistro)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
#End Region

    'IODEV53 28/09/2006
#Region "Funzioni-Anagrafiche-Assoggettamento-IVA"

    ''' <summary>
    ''' Metodo di utility che carica una struttura AssoggettamentoFiscale con i dati presi dall'archivio
    ''' </summary>
    ''' <param name="DBRead">Insieme di informazioni ottenuto dal database, deve essere aperto e posizionato sul record contenente le informazioni in lettura</param>
    Private Function RiempiStrutturaAssoggettamentoFiscale(ByVal DBRead As IDataReader) As AssoggettamentoFiscale
        ' Copies columns by name into a new structure. Every listed column must exist in the row,
        ' or the indexer throws. A value that cannot be converted to the matching field's type
        ' also throws. In either case the error is logged and Nothing is returned instead of a
        ' half-filled structure.
        Try
            Dim strut As New AssoggettamentoFiscale
            With strut
                .Codice = DBRead("CODICE")
                .Descrizione = DBRead("DESCRIZIONE")
                .Aliquota = DBRead("ALIQUOTA")
                .Esenzione = DBRead("ESENZIONE")
                .DescrizioneAggiuntiva = DBRead("DESCRIZIONEAGGIUNTIVA")
                .ContoStandardAcquisti = DBRead("CONTOSTANDARDACQUISTI")
                .ContoStandardVendite = DBRead("CONTOSTANDARDVENDITE")
                .SplitPayment = DBRead("SPLITPAYMENT")
                .CodXOmaggio = DBRead("CODXOMAGGIO")
                .AliasCoge = DBRead("ALIASCOGE")
                .CodNatura = DBRead("NATURA")
                .PercIndetr = DBRead("PERCINDETR")
                .EscludiDaLiq = DBRead("ESCLUDIDALIQ")
                .Esportazioni = DBRead("ESPORTAZIONI")
                .Importazioni = DBRead("IMPORTAZIONI")
                .ReverseCharge = DBRead("REVERSECHARGE")
                .OperazIntra = DBRead("OPERAZINTRA")
                .NoIva = DBRead("NOIVA")
                .CodXStornoOmaggio = DBRead("CODXSTOMAGGIO")
                .Lipe = DBRead("LIPE")
                .VersAutoUe = DBRead("VERSAUTOUE")
                .ApplicaBolloVirtuale = DBRead("APPLICABOLLOVIRT")
                .CausaleFattIntegr = DBRead("CAUSALEFATTINTEGR")
                .AssoggIvaIntegr = DBRead("ASSOGGIVAINTEGR")
                .VoceSpesaIntegr = DBRead("VOCESPESAINTEGR")
                .DescrVoceIntegr = DBRead("DESCRVOCEINTEGR")
                .EsigibilitàIVA = DBRead("ESIGIBILITAIVA")
                .QuadriIva = DBRead("QUADRIIVA")
            End With
            Return strut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers that read fields from the result, such as the Codice check in the percentage
            ' lookup, turn this Nothing into their own caught exception.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Imposta la connessione sul database e richiama il metodo RecuperaAssoggettamentoFiscale()
    ''' </summary>
    ''' <param name="Codice">CodiceAssoggettamentoFiscale</param>
    Public Function RecuperaAssoggettamentoFiscale(ByVal Codice As String) As AssoggettamentoFiscale
        ' Opens a private connection only for this lookup and runs it without a transaction.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Str1 As AssoggettamentoFiscale = RecuperaAssoggettamentoFiscale(DBdata, Nothing, Codice)
            DBdata.Close()
            Return Str1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Imposta sul database e richiama il metodo RecuperaAssoggettamentoFiscale()
    ''' </summary>
    ''' <param name="DBdata">Istanza di OdbcConnection relativa alla connessione</param>
    ''' <param name="Codice">CodiceAssoggettamentoFiscale</param>
    Public Function RecuperaAssoggettamentoFiscale(ByRef DBdata As Odbc.OdbcConnection, Codice As String) As AssoggettamentoFiscale
        ' Convenience overload for callers holding an open connection but no transaction.
        Try
            Return RecuperaAssoggettamentoFiscale(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one code among the rows of the current company plus the shared rows, with no STATO
    ''' filter. If nothing matches, it returns a new structure with default fields rather than
    ''' Nothing. If several rows match, such as a shared row and a company row with the same code,
    ''' each one overwrites the last and the row read last wins.
    ''' </summary>
    Public Function RecuperaAssoggettamentoFiscale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, Codice As String) As AssoggettamentoFiscale
        Try
            Dim strut As New AssoggettamentoFiscale
            Dim strsql As String = "SELECT * FROM an_assogiva WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) "
            ' A null Codice becomes "" through the concatenation, and the value is passed through
            ' Utility.ValidateString before quoting.
            strsql = strsql & " AND CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Ugual) & "'"
            Dim cmd As Odbc.OdbcCommand
            If DBTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBdata, DBTran)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBdata)
            End If
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim rec As IDataReader = dt.CreateDataReader
            Do While rec.Read
                strut = RiempiStrutturaAssoggettamentoFiscale(rec)
            Loop
            rec.Close()
            Return strut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imposta la connessione sul database e richiama il metodo RecuperaAssoggettamentoFiscaleDaPercentuale()
    ''' </summary>
    ''' <param name="ValoreAliquota">Valore numerico dell'aliquota</param>
    ''' <param name="CodiceNatura">Codice Natura</param>
    ''' <param name="RifAmm">Rif. Normativo</param>
    Public Function RecuperaAssoggettamentoFiscaleDaPercentuale(ByVal ValoreAliquota As Decimal, ByVal CodiceNatura As String, ByVal RifAmm As String) As AssoggettamentoFiscale
        ' Opens a private connection and forwards to the connection-only overload, which in turn
        ' passes a Nothing transaction.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Str1 As AssoggettamentoFiscale = RecuperaAssoggettamentoFiscaleDaPercentuale(DBdata, ValoreAliquota, CodiceNatura, RifAmm)
            DBdata.Close()
            Return Str1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Imposta sul database e richiama il metodo RecuperaAssoggettamentoFiscaleDaPercentuale()
    ''' </summary>
    ''' <param name="DBData">Istanza di OdbcConnection relativa alla connessione</param>
    ''' <param name="ValoreAliquota">Valore numerico dell'aliquota</param>
    ''' <param name="CodiceNatura">Codice Natura</param>
    ''' <param name="RifAmm">Rif. Normativo</param>
    Public Function RecuperaAssoggettamentoFiscaleDaPercentuale(ByRef DBData As Odbc.OdbcConnection, ByVal ValoreAliquota As Decimal, ByVal CodiceNatura As String, ByVal RifAmm As String) As AssoggettamentoFiscale
        ' Convenience overload that forwards with no transaction.
        Try
            Return RecuperaAssoggettamentoFiscaleDaPercentuale(DBData, Nothing, ValoreAliquota, CodiceNatura, RifAmm)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imposta sul database e ricerca sull'archivio Assoggettamento Fiscale (an_assogiva) il codice assoggettamento fiscale in
    ''' base ai parametri passati
    ''' </summary>
    ''' <param name="DBData">Istanza di OdbcConnection relativa alla connessione</param>
    ''' <param name="ValoreAliquota">Valore numerico dell'aliquota</param>
    ''' <param name="CodiceNatura">Codice Natura</param>
    ''' <param name="RifAmm">Rif. Normativo</param>
    Public Function RecuperaAssoggettamentoFiscaleDaPercentuale(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ValoreAliquota As Decimal, ByVal CodiceNatura As String, ByVal RifAmm As String) As AssoggettamentoFiscale
        ' Finds an active tax-subjection code by rate, optionally narrowed by nature and by a text
        ' compared with DESCRIZIONE. Shared rows and rows of Login.Azienda are both eligible.
        Try
            Dim Strut As AssoggettamentoFiscale = New AssoggettamentoFiscale
            Dim strsql As String

            strsql = "SELECT * FROM an_assogiva WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) AND (STATO IS NULL OR STATO = '')"
            ' The rate is rounded to six decimals and any comma is replaced by a dot, because
            ' Decimal.ToString follows the current culture. For example, 22.1234567 rounds to
            ' 22.123457, which an Italian culture prints as "22,123457", and the SQL receives
            ' 22.123457.
            strsql = strsql & " AND ALIQUOTA = " & Math.Round(ValoreAliquota, 6).ToString.Replace(",", ".")
            ' A blank nature adds no condition, so any nature with the requested rate can match.
            If (CodiceNatura & "").Trim <> "" Then strsql = strsql & " AND NATURA = '" & Utility.ValidateString(CodiceNatura, TelnoVan.TelnoVan.MatchType.Ugual) & "'"
            ' RifAmm is trimmed and matched exactly against DESCRIZIONE. A blank value likewise
            ' adds no condition.
            If (RifAmm & "").Trim <> "" Then strsql = strsql & " AND DESCRIZIONE = '" & Utility.ValidateString((RifAmm & "").Trim, TelnoVan.TelnoVan.MatchType.Ugual) & "'"

            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBData, DBDataTran)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBData)
            End If

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim rec As IDataReader = dt.CreateDataReader

            ' Rows arrive in whatever order the database returns, since there is no ORDER BY.
            Do While rec.Read
                'Carico esclusivamente il primo record con codice valorizzato
                Strut = RiempiStrutturaAssoggettamentoFiscale(rec)
                ' The loop stops at the first row with a non-blank code. If every row has a blank
                ' code, Strut keeps the last row read. If there are no rows, it keeps the initial
                ' empty structure. If the helper returned Nothing, reading Codice throws and the
                ' method returns Nothing.
                If (Strut.Codice & "").Trim <> "" Then Exit Do
            Loop
            'Chiudo il recordset
            rec.Close()

            Return Strut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imposta la connessione sul database e ritorna una SortedList degli assoggettamenti fiscali (Tabella an_assogiva) indicizzata per codice
    ''' </summary>
    Public Function RecuperaHashAssoggettamentoFiscale() As Collections.SortedList
        ' Opens a private connection, builds the list without a transaction and closes the
        ' connection in every case.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Str1 As Collections.SortedList = RecuperaHashAssoggettamentoFiscale(DBdata, Nothing)
            DBdata.Close()
            Return Str1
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
    ''' Ritorna una SortedList degli assoggettamenti fiscali (Tabella an_assogiva) indicizzata per codice
    ''' </summary>
    ''' <param name="DBdata">Istanza di OdbcConnection relativa alla connessione</param>
    Public Function RecuperaHashAssoggettamentoFiscale(ByRef DBdata As Odbc.OdbcConnection) As Collections.SortedList
        ' Convenience overload for an already open connection.
        Try
            Return RecuperaHashAssoggettamentoFiscale(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una SortedList degli assoggettamenti fiscali (Tabella an_assogiva) indicizzata per codice
    ''' </summary>
    ''' <param name="DBdata">Istanza di OdbcConnection relativa alla connessione</param>
    ''' <param name="DBTran">Istanza della transazione aperta sulla connessione</param>
    Public Function RecuperaHashAssoggettamentoFiscale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction) As Collections.SortedList
        ' Loads every row of the current company and every shared row, inactive ones included,
        ' into a SortedList ordered by code.
        Try
            Dim Strut As New Collections.SortedList
            Dim strsql As String = "SELECT * FROM an_assogiva WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim cmd As Odbc.OdbcCommand
            If DBTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBdata, DBTran)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBdata)
            End If
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim rec As IDataReader = dt.CreateDataReader
            Do While rec.Read()
                ' Rows with a null or blank CODICE are skipped so they never become keys.
                If (rec("CODICE") & "").TRIM <> "" Then
                    ' The key is the raw column value, untrimmed, even though the blank test trims
                    ' it. A code present both as a shared row and as a company row makes
                    ' SortedList.Add throw, and the whole result becomes Nothing.
                    Strut.Add(rec("CODICE"), RiempiStrutturaAssoggettamentoFiscale(rec))
                End If
            Loop
            rec.Close()
            Return Strut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Gestione Bollo Virtuale"
    ''' <summary>
    ''' Own-connection overload, with the same open, delegate and close pattern as the other
    ''' lookups.
    ''' </summary>
    Public Function RecuperaListaImposteBolloVirtuale() As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Str1 As ArrayList = RecuperaListaImposteBolloVirtuale(DBdata, Nothing)
            DBdata.Close()
            Return Str1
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
    ''' Forwards with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaListaImposteBolloVirtuale(ByRef DBdata As Odbc.OdbcConnection) As ArrayList
        Try
            Return RecuperaListaImposteBolloVirtuale(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the trimmed codes of rows flagged APPLICABOLLOVIRT=1 for the current company or
    ''' shared, skipping blank codes. Unlike the SortedList variant, an ArrayList accepts duplicate
    ''' codes, and no matches gives an empty list rather than Nothing.
    ''' </summary>
    Public Function RecuperaListaImposteBolloVirtuale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim Strut As New ArrayList
            Dim strsql As String = "SELECT * FROM an_assogiva WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & " AND APPLICABOLLOVIRT=1"
            Dim cmd As Odbc.OdbcCommand
            If DBTran IsNot Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBdata, DBTran)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBdata)
            End If
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim rec As IDataReader = dt.CreateDataReader
            Do While rec.Read()
                If (rec("CODICE") & "").TRIM <> "" Then
                    Strut.Add((rec("CODICE") & "").TRIM)
                End If
            Loop
            rec.Close()
            Return Strut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna le imposte separate dalla virgola (ad esempio L),(E),(P)
    ''' </summary>
    Public Function RecuperaImposteBolloVirtuale() As String
        ' On failure this returns "" rather than Nothing, so callers cannot tell an error from a
        ' company with no flagged codes.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Str1 As String = RecuperaImposteBolloVirtuale(DBdata, Nothing)
            DBdata.Close()
            Return Str1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction.
    ''' </summary>
    Public Function RecuperaImposteBolloVirtuale(ByRef DBdata As Odbc.OdbcConnection) As String
        Try
            Return RecuperaImposteBolloVirtuale(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Joins the codes from the list method with commas in the order the rows were read. For
    ''' example, the codes "A" and "B" become "A,B", and a single code is returned with no comma.
    ''' </summary>
    Public Function RecuperaImposteBolloVirtuale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction) As String
        Try
            Dim imposte As ArrayList = RecuperaListaImposteBolloVirtuale(DBdata, DBTran)
            Dim strRet As String = ""
            ' The list method returns Nothing on error. Both that case and an empty list leave
            ' strRet as "".
            If imposte IsNot Nothing AndAlso imposte.Count > 0 Then
                strRet = String.Join(",", imposte.ToArray)
            End If
            Return strRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

#End Region

End Class
