' Reads, inserts and deletes the pick rows of dt_maga_list_prel that belong to a movement list
' row. Every operation except the ungrouped read has an overload that opens its own connection and
' delegates to one that works on the caller's connection and transaction; for writes that overload
' also opens a transaction. Reads return either all rows or one of two groupings, and any sort the
' caller supplies must pass VerificaOrderBy first. Inserting or deleting a pick can also refresh
' the list row's completed quantity or the list's update date. A deletion removes the location
' movements born from the pick before the pick itself. Public methods log errors and return
' Nothing, -1 or False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Text.RegularExpressions


Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Accepts a sort clause only if it is a comma-separated list of column names. Each name starts
    ''' with a letter or underscore, is made of letters, digits, underscores and dots, and may be
    ''' followed by ASC or DESC. Anything else throws ArgumentException, including Nothing or a
    ''' blank string. The string is returned unchanged, so "CHIAVE DESC, DATA" passes as is while
    ''' "CHIAVE;" or "DATA-1" is rejected. Callers call this inside their own Try, so a bad sort
    ''' makes them log and return Nothing.
    ''' </summary>
    Private Shared Function VerificaOrderBy(ByVal OrderBy As String) As String
        ' One column term is the name, then an optional direction that must be separated from the
        ' name by whitespace, then optional spaces before the next comma or the end. A direction
        ' with no space before it, as in "CHIAVEDESC", is simply read as part of the column name.
        Const sColonna As String = "[A-Za-z_][A-Za-z0-9_\.]*(\s+(ASC|DESC))?\s*"
        ' The ^ and $ anchors force the whole string to match, not just a prefix. IgnoreCase lets
        ' asc and desc be written in lower case. At least one column is required, so an empty
        ' string fails.
        If OrderBy Is Nothing OrElse Not Regex.IsMatch(OrderBy, "^\s*" & sColonna & "(,\s*" & sColonna & ")*$", RegexOptions.IgnoreCase) Then
            ' The message carries the rejected text so it shows up in the log written by the
            ' caller's Catch.
            Throw New ArgumentException("er_OrderBy " & OrderBy)
        End If
        ' The validated text is returned so callers can append the result directly to their query.
        Return OrderBy
    End Function

#Region "Data una riga lista reintegra le qnt"

    ''' <summary>
    ''' Recupera da tabella PrelieviListaEvasione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns>ArrayList di elementi PrelievoListaMovimentazione, Nothing in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrelieviListaMovimentazione(ByRef DBdata As OdbcConnection, _
                                                        ByRef DBdataTran As OdbcTransaction, _
                                                        ByVal ChiaveRigaLista As Integer, _
                                                        Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        ' Loads every pick row of the list row, one item per table row with no grouping, for the
        ' current company or with no company set. The result is an empty list when there are no
        ' picks and Nothing only on error, so callers must test for Nothing before iterating.
        Try

            'istanzio l'ArrayList
            Dim myArray As New ArrayList
            '
            Dim sSQL As String = "SELECT * FROM dt_maga_list_prel " & _
                                                      "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "') AND CHIAVERIGALISTA=" & ChiaveRigaLista & ""

            ' The sort is always appended here, so an empty OrderBy fails validation and the
            ' method returns Nothing; the grouped variant below skips a blank sort instead.
            sSQL = sSQL & " ORDER BY " & VerificaOrderBy(OrderBy)
            '
            Dim myEnumRighe As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)
            '
            If myEnumRighe Is Nothing Then
                ' A missing enumerator becomes an error carrying the query text, which reaches the
                ' log through the Catch below.
                Throw New Exception("er_GetIEnumerator " & sSQL)
            End If
            '
            While myEnumRighe.MoveNext()
                'inserisco nell'array il riferimento all'oggetto
                myArray.Add(Me.RiempiStrutturaPrelievoListaMovimentazione(myEnumRighe))
            End While
            '
            Return myArray
            '
        Catch ex As Exception
            ' Failures of the query, the sort check or the filling of a row all end here.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera da tabella PrelieviListaEvasione
    ''' </summary>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns>ArrayList di elementi PrelievoListaMovimentazione, Nothing in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrelieviListaMovimentazioneRaggruppate(ByVal ChiaveRigaLista As Integer, _
                                                        Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        '
        Dim DBAzienda As New OdbcConnection
        '
        Try
            'apro la connessione
            With DBAzienda
                ' Uses the company database of the current login.
                .ConnectionString = Login.DBAziendaString
                ' The grouped read then runs on this connection with no transaction, passed as
                ' Nothing to the four-argument overload.
                .Open()
                '
                Dim oRet As ArrayList = RecuperaPrelieviListaMovimentazioneRaggruppate(DBAzienda, Nothing, ChiaveRigaLista, OrderBy)
                '
                DBAzienda.Close()
                '
                Return oRet
                '
            End With
            '
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection only when an
            ' exception skipped the Close in the Try.
            If Not DBAzienda.State = 0 Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera da tabella PrelieviListaEvasione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns>ArrayList di elementi PrelievoListaMovimentazione, Nothing in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrelieviListaMovimentazioneRaggruppate(ByRef DBdata As OdbcConnection, _
                                                        ByVal ChiaveRigaLista As Integer, _
                                                        Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        ' Passes Nothing as the transaction, so the read is not enlisted. The called overload
        ' already logs its own failures and returns Nothing, which is passed back as is.
        Try
            '
            Return RecuperaPrelieviListaMovimentazioneRaggruppate(DBdata, Nothing, ChiaveRigaLista, OrderBy)
            '
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera da tabella PrelieviListaEvasione, raggruppando su lotto, magazzino e ubicazione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns>ArrayList di elementi PrelievoListaMovimentazione, Nothing in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrelieviListaMovimentazioneRaggruppate(ByRef DBdata As OdbcConnection, _
                                                        ByRef DBdataTran As OdbcTransaction, _
                                                        ByVal ChiaveRigaLista As Integer, _
                                                        Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        ' Groups pick rows that share lot, lot header, both warehouses, both locations, claim,
        ' pallet and package numbers, and pallet and box codes, summing quantity and weight.
        ' CHIAVE becomes the highest key in each group: two rows with keys 10 and 12 and
        ' quantities 3 and 2 give one item with key 12 and quantity 5. That key names a single
        ' row, not the whole group.
        Try

            ' COALESCE turns an all-null group into 0 or an empty string, so the filled structure
            ' gets no DBNull for date, quantity, line origin, label serial, weight unit or weight.
            Dim sSQL As String = "SELECT MAX(CHIAVE) AS CHIAVE,CHIAVERIGALISTA,COALESCE(MAX(DATA),0) AS DATA,COALESCE(SUM(QUANTITA),0) AS QUANTITA,CHIAVELOTTO,CHIAVETESTATALOTTO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,UBICAZIONEORIGINE,UBICAZIONEDESTINAZIONE,COALESCE(MAX(ORIGINERIGA),0) AS ORIGINERIGA,COALESCE(MAX(SERIALEETICHETTA),0) AS SERIALEETICHETTA,"
            sSQL = sSQL & "COALESCE(MAX(UMPESO),'') AS UMPESO,COALESCE(SUM(PESO),0) AS PESO, NUMPALLET, NUMCOLLO, MAX(CODICESERIALEPRODOTTO) AS CODICESERIALEPRODOTTO,CHIAVERECLAMO,CODICEPALLET,CODICEBOX"
            sSQL = sSQL & " FROM dt_maga_list_prel WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "') AND CHIAVERIGALISTA=" & ChiaveRigaLista & " "
            ' NUMPALLET, NUMCOLLO and CHIAVERECLAMO are grouping columns here, so two picks on
            ' different pallets stay separate items even when they share lot and locations.
            sSQL = sSQL & " GROUP BY CHIAVERIGALISTA,CHIAVELOTTO,CHIAVETESTATALOTTO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,UBICAZIONEORIGINE,UBICAZIONEDESTINAZIONE,CHIAVERECLAMO,NUMPALLET,NUMCOLLO,CODICEPALLET,CODICEBOX"
            '
            If (Trim(OrderBy) <> "") Then
                ' A sort that is not blank must still pass VerificaOrderBy, otherwise the method
                ' returns Nothing.
                sSQL = sSQL & " ORDER BY " & VerificaOrderBy(OrderBy)
            End If
            '
            Dim myEnumRighe As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)
            '
            If myEnumRighe Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & sSQL)
            End If
            '
            Dim oRet As New ArrayList
            '
            While myEnumRighe.MoveNext()
                'inserisco nell'array il riferimento all'oggetto
                oRet.Add(RiempiStrutturaPrelievoListaMovimentazione(myEnumRighe))
                '
            End While
            '
            Return oRet
            '
        Catch ex As Exception
            ' Returns Nothing for any failure. An empty list means only that the row has no picks.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera da tabella PrelieviListaEvasione
    ''' </summary>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns>ArrayList di elementi PrelievoListaMovimentazione, Nothing in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrelieviListaMovimentazioneLogistica(ByVal ChiaveRigaLista As Integer, _
                                                        Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        '
        Dim DBAzienda As New OdbcConnection
        '
        Try
            'apro la connessione
            With DBAzienda
                ' Opens the company database and runs the logistic grouping with no transaction.
                .ConnectionString = Login.DBAziendaString
                .Open()
                '
                Dim DBDataTran As OdbcTransaction = Nothing
                '
                Return RecuperaPrelieviListaMovimentazioneLogistica(DBAzienda, DBDataTran, ChiaveRigaLista, OrderBy)
                '
            End With
            '
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The connection is closed only here. By then the inner call has already read every
            ' row into the returned ArrayList.
            If Not DBAzienda.State = 0 Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera da tabella PrelieviListaEvasione raggruppato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns>ArrayList di elementi PrelievoListaMovimentazione, Nothing in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrelieviListaMovimentazioneLogistica(ByRef DBdata As OdbcConnection, _
                                                        ByVal ChiaveRigaLista As Integer, _
                                                        Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        ' Wraps the transactional overload, passing a Nothing transaction.
        Try
            '
            Dim DBDataTran As OdbcTransaction = Nothing
            '
            Return RecuperaPrelieviListaMovimentazioneLogistica(DBdata, DBDataTran, ChiaveRigaLista, OrderBy)
            '
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera da tabella PrelieviListaEvasione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="OrderBy"></param>
    ''' <returns>ArrayList di elementi PrelievoListaMovimentazione, Nothing in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrelieviListaMovimentazioneLogistica(ByRef DBdata As OdbcConnection, _
                                                        ByRef DBdataTran As OdbcTransaction, _
                                                        ByVal ChiaveRigaLista As Integer, _
                                                        Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        ' Groups pick rows only by lot, lot header, origin warehouse and origin location, so picks
        ' from the same place merge even when they go to different destinations. Every other
        ' column takes its highest value. For picks of 4 and 6 sent to destinations B1 and B2, the
        ' item shows B2 as the destination and 10 as the quantity.
        Try

            'istanzio l'ArrayList
            Dim myArray As New ArrayList

            ' Unlike the other grouping, DATA, QUANTITA, ORIGINERIGA and SERIALEETICHETTA are not
            ' wrapped in COALESCE here, so a group whose values are all null returns null for
            ' them.
            Dim sSQL As String = "SELECT MAX(CHIAVE) AS CHIAVE,MAX(CHIAVERIGALISTA) AS CHIAVERIGALISTA,MAX(DATA) AS DATA,SUM(QUANTITA) AS QUANTITA,CHIAVELOTTO,CHIAVETESTATALOTTO,MAGAZZINOORIGINE,MAX(MAGAZZINODESTINAZIONE) AS MAGAZZINODESTINAZIONE,UBICAZIONEORIGINE,MAX(UBICAZIONEDESTINAZIONE) AS UBICAZIONEDESTINAZIONE,MAX(ORIGINERIGA) AS ORIGINERIGA,MAX(SERIALEETICHETTA) AS SERIALEETICHETTA "
            ' Pallet number, package number and claim key are aggregated rather than grouped on.
            ' Pallet and package numbers fall back to 0 when every row in the group is null.
            sSQL = sSQL & ",COALESCE(MAX(UMPESO),'') AS UMPESO,COALESCE(SUM(PESO),0) AS PESO, COALESCE(MAX(NUMPALLET),0) AS NUMPALLET, COALESCE(MAX(NUMCOLLO),0) AS NUMCOLLO, MAX(CODICESERIALEPRODOTTO) AS CODICESERIALEPRODOTTO,MAX(CHIAVERECLAMO) AS CHIAVERECLAMO "
            sSQL = sSQL & ",COALESCE(MAX(CODICEPALLET),'') AS CODICEPALLET,COALESCE(MAX(CODICEBOX), '') AS CODICEBOX "
            sSQL = sSQL & "FROM dt_maga_list_prel WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "') AND CHIAVERIGALISTA=" & ChiaveRigaLista & " "
            ' CHIAVERIGALISTA is fixed by the WHERE clause, which is why it can be taken as MAX
            ' without being a grouping column.
            sSQL = sSQL & "GROUP BY CHIAVELOTTO,CHIAVETESTATALOTTO,MAGAZZINOORIGINE,UBICAZIONEORIGINE"
            '
            sSQL = sSQL & " ORDER BY " & VerificaOrderBy(OrderBy)
            '
            Dim myEnumRighe As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)
            '
            If myEnumRighe Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & sSQL)
            End If
            '
            While myEnumRighe.MoveNext()
                'inserisco nell'array il riferimento all'oggetto
                myArray.Add(Me.RiempiStrutturaPrelievoListaMovimentazione(myEnumRighe))
            End While
            '
            Return myArray
            '
        Catch ex As Exception
            ' Returns Nothing on error and an empty list when the row has no picks.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce record in tabella
    ''' </summary>
    ''' <param name="ChiaveLista"></param>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="Data"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="AggiornaDataUltimoAggiornamentoLista"></param>
    ''' <param name="ChiaveTestataLotto"></param>
    ''' <param name="ChiaveLotto"></param>
    ''' <param name="MagazzinoOrigine"></param>
    ''' <param name="MagazzinoDestinazione"></param>
    ''' <param name="UbicazioneOrigine"></param>
    ''' <param name="UbicazioneDestinazione"></param>
    ''' <param name="AggiornaQuantitaCompletataRiga"></param>
    ''' <param name="OrigineRiga"></param>
    ''' <param name="SerialeEtichetta"></param>
    ''' <returns> Numero record inseriti,  -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciPrelievoListaMovimentazione(ByVal ChiaveLista As Integer, _
                                           ByVal ChiaveRigaLista As Integer, _
                                           ByVal Data As Integer, _
                                           ByVal Quantita As Decimal, _
                                           ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, _
                                           ByVal ChiaveTestataLotto As Integer, _
                                           ByVal ChiaveLotto As Integer, _
                                           ByVal MagazzinoOrigine As String, _
                                           ByVal MagazzinoDestinazione As String, _
                                           ByVal UbicazioneOrigine As String, _
                                           ByVal UbicazioneDestinazione As String, _
                                           ByVal AggiornaQuantitaCompletataRiga As Boolean, _
                                           ByVal OrigineRiga As OrigineRiga, _
                                           ByVal SerialeEtichetta As String, _
                                           ByVal UMPeso As String, _
                                           ByVal Peso As Decimal, _
                                           ByVal NumeroPallet As Integer, _
                                           ByVal NumeroCollo As Integer, _
                                           ByVal CodiceSerialeProdotto As String, _
                                           ByVal ModificaManualeLettore As Boolean, _
                                           ByVal ChiaveReclamo As Integer, _
                                           ByVal CodicePallet As String, _
                                           ByVal CodiceBox As String) As Integer
        '
        Dim DBAzienda As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds.
        Dim myTransactionAziende As OdbcTransaction = Nothing

        Try
            'apro la connessione
            With DBAzienda
                .ConnectionString = Login.DBAziendaString
                .Open()
                ' The pick insert and any list-row update it triggers share this transaction, so
                ' they are committed together.
                myTransactionAziende = .BeginTransaction()

                ' The inner insert returns the new key, 0 when the key could not be read back, or
                ' -1 on error. Only a positive key leads to the commit, so a 0 is reported to the
                ' caller as -1.
                Dim iRet As Integer = InserisciPrelievoListaMovimentazione(DBAzienda, myTransactionAziende, ChiaveLista, ChiaveRigaLista, Data, Quantita, AggiornaDataUltimoAggiornamentoLista, ChiaveTestataLotto, ChiaveLotto, MagazzinoOrigine, MagazzinoDestinazione, UbicazioneOrigine, UbicazioneDestinazione, AggiornaQuantitaCompletataRiga, OrigineRiga, SerialeEtichetta, UMPeso, Peso, NumeroPallet, NumeroCollo, CodiceSerialeProdotto, ModificaManualeLettore, ChiaveReclamo, CodicePallet, CodiceBox)
                '
                If Not iRet > 0 Then Throw New Exception("er_InserisciPrelievoListaMovimentazione")
                '
                myTransactionAziende.Commit()
                ' Closed before returning; the Finally then finds the state already closed.
                .Close()
                '
                Return iRet
                '
            End With
        Catch ex As Exception
            ' Logs the error and returns -1, the same value the inner overload uses for errors.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection whenever an exception left it open.
            If Not DBAzienda.State = 0 Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce record in tabella
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveLista"></param>
    ''' <param name="ChiaveRigaLista"></param>
    ''' <param name="Data"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="AggiornaDataUltimoAggiornamentoLista"></param>
    ''' <param name="ChiaveTestataLotto"></param>
    ''' <param name="ChiaveLotto"></param>
    ''' <param name="MagazzinoOrigine"></param>
    ''' <param name="MagazzinoDestinazione"></param>
    ''' <param name="UbicazioneOrigine"></param>
    ''' <param name="UbicazioneDestinazione"></param>
    ''' <param name="AggiornaQuantitaCompletataRiga"></param>
    ''' <param name="OrigineRiga"></param>
    ''' <param name="SerialeEtichetta"></param>
    ''' <returns> Numero record inseriti,  -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciPrelievoListaMovimentazione(ByRef DBdata As OdbcConnection, _
                                       ByRef DBdataTran As OdbcTransaction, _
                                       ByVal ChiaveLista As Integer, _
                                       ByVal ChiaveRigaLista As Integer, _
                                       ByVal Data As Integer, _
                                       ByVal Quantita As Decimal, _
                                       ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, _
                                       ByVal ChiaveTestataLotto As Integer, _
                                       ByVal ChiaveLotto As Integer, _
                                       ByVal MagazzinoOrigine As String, _
                                       ByVal MagazzinoDestinazione As String, _
                                       ByVal UbicazioneOrigine As String, _
                                       ByVal UbicazioneDestinazione As String,
                                       ByVal AggiornaQuantitaCompletataRiga As Boolean, _
                                       Optional ByVal OrigineRiga As OrigineRiga = OrigineRiga.PWeb, _
                                       Optional ByVal SerialeEtichetta As String = "", _
                                       Optional ByVal UMPeso As String = "", _
                                       Optional ByVal Peso As Decimal = 0, _
                                       Optional ByVal NumeroPallet As Integer = 0, _
                                       Optional ByVal NumeroCollo As Integer = 0, _
                                       Optional ByVal CodiceSerialeProdotto As String = "", _
                                       Optional ByVal ModificaManualeLettore As Boolean = False, _
                                       Optional ByVal ChiaveReclamo As Integer = 0, _
                                       Optional ByVal CodicePallet As String = "", _
                                       Optional ByVal CodiceBox As String = "") As Integer
        '
        Try
            'preparo la query
            Dim sSQL As String = "INSERT INTO dt_maga_list_prel (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            sSQL = sSQL & "CHIAVERIGALISTA,DATA,QUANTITA,CHIAVETESTATALOTTO,CHIAVELOTTO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,UBICAZIONEORIGINE,UBICAZIONEDESTINAZIONE,ORIGINERIGA,SERIALEETICHETTA,UMPESO,PESO,"
            sSQL = sSQL & "NUMPALLET,NUMCOLLO,MODIFICAMANUALELETTORE,CODICESERIALEPRODOTTO,CHIAVERECLAMO,CODICEPALLET,CODICEBOX)"
            ' USERINUSE receives the session id, which is how the new key is found again after the
            ' insert. INUSE is set to 0 and PRGINUSE is left empty.
            sSQL = sSQL & " VALUES(0,'" & Login.SessionID & "','',"
            ' PWDATA takes the database clock rather than the application server's time.
            sSQL = sSQL & "CURRENT_TIMESTAMP,'" 'PWDATA
            sSQL = sSQL & Login.Utente & "','" 'PWUTENTE
            sSQL = sSQL & Login.ApplicazioneDelTab & "'," 'PWPROGRAMMA
            ' The company code goes through Utility.ValidateString in Strict mode, as do the label
            ' serial, product serial, pallet code and box code below. Warehouse, location and
            ' weight-unit values only have their single quotes doubled.
            sSQL = sSQL & "'" & Utility.ValidateString(Login.Azienda, MatchType.Strict) & "','',"
            ' The key is the table's current highest CHIAVE plus one, or 1 when the table has no
            ' rows. The database evaluates it inside the insert itself.
            sSQL = sSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_maga_list_prel AS NEWK)," 'CHIAVE
            sSQL = sSQL & ChiaveRigaLista & ","
            sSQL = sSQL & Data & ","
            ' Quantity is rounded to six decimals and any comma becomes a dot. Under a
            ' comma-decimal culture, 1,2345678 is written as 1.234568 and stays a valid numeric
            ' literal.
            sSQL = sSQL & System.Math.Round(Quantita, 6).ToString().Replace(",", ".") & ","
            sSQL = sSQL & ChiaveTestataLotto & ","
            sSQL = sSQL & ChiaveLotto & ","
            ' Doubling single quotes keeps the literal intact: a location code A'1 is written as
            ' 'A''1'.
            sSQL = sSQL & "'" & Replace(MagazzinoOrigine, "'", "''") & "',"
            sSQL = sSQL & "'" & Replace(MagazzinoDestinazione, "'", "''") & "',"
            sSQL = sSQL & "'" & Replace(UbicazioneOrigine, "'", "''") & "',"
            sSQL = sSQL & "'" & Replace(UbicazioneDestinazione, "'", "''") & "',"
            ' The OrigineRiga enum is written as its numeric value.
            sSQL = sSQL & OrigineRiga & ","
            sSQL = sSQL & "'" & Utility.ValidateString(SerialeEtichetta, MatchType.Strict) & "',"
            sSQL = sSQL & "'" & Replace(UMPeso, "'", "''") & "',"
            ' Weight is not rounded; only its decimal comma is swapped for a dot.
            sSQL = sSQL & Peso.ToString().Replace(",", ".") & ","
            sSQL = sSQL & NumeroPallet & ","
            sSQL = sSQL & NumeroCollo & ","
            ' The boolean is stored as the integer that Utility.Convert_BooleanToInt returns for
            ' it.
            sSQL = sSQL & Utility.Convert_BooleanToInt(ModificaManualeLettore) & ","
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceSerialeProdotto, MatchType.Strict) & "',"
            sSQL = sSQL & ChiaveReclamo & ","
            sSQL = sSQL & "'" & Utility.ValidateString(CodicePallet, MatchType.Strict) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceBox, MatchType.Strict) & "'"
            sSQL = sSQL & ")"
            '
            'istanzio il comando
            Dim myCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)
            '
            If Not myCommand.ExecuteNonQuery() = 1 Then Throw New Exception("er_InserisciPrelievoListaMovimentazione")
            '
            Dim iKey As Integer = 0
            '
            sSQL = "SELECT MAX(CHIAVE) FROM dt_maga_list_prel WHERE USERINUSE='" & Login.SessionID & "'"
            ' The new key is looked up as the largest CHIAVE carrying this session id. The lookup
            ' runs in the same transaction, so the row just inserted is visible to it.
            myCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Appending an empty string turns a null or DBNull scalar into "". That leaves iKey at
            ' 0, which makes the standalone overload treat the insert as failed.
            Dim sChiave As String = myCommand.ExecuteScalar() & ""
            '
            If sChiave <> "" Then
                ' The key is parsed only when the lookup returned something.
                iKey = Integer.Parse(sChiave)
            End If
            '
            If (AggiornaQuantitaCompletataRiga) Then
                ' When the completed quantity of the list row is recomputed, the list-date flag
                ' and the current time are handed to that call. Otherwise the list's update date
                ' alone is set, and only if asked. A failure in either update aborts through the
                ' Catch.
                If Not AggiornaQuantitaCompletataRigaListaMovimentazione(DBdata, DBdataTran, ChiaveRigaLista, AggiornaDataUltimoAggiornamentoLista, Date.Now()) Then Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & ChiaveRigaLista)
            Else
                If AggiornaDataUltimoAggiornamentoLista Then
                    ' This branch updates the list identified by ChiaveLista, while the branch
                    ' above works on the list row ChiaveRigaLista.
                    If Not AggiornaDataAggiornamentoListaMovimentazione(DBdata, DBdataTran, ChiaveLista, Date.Now()) Then Throw New Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & ChiaveLista)
                End If
            End If
            '
            Return iKey
        Catch ex As Exception
            ' Returns -1 on any error. When a follow-up update fails, the pick row is already
            ' inserted in the caller's transaction and remains there unless the caller rolls back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Elimina una riga di prelievo
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="AggiornaQuantitaCompletataRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaPrelievoListaMovimentazione(ByVal Chiave As Integer, _
                                                       ByVal AggiornaQuantitaCompletataRiga As Boolean) As Boolean
        '
        Dim DBdata As New OdbcConnection
        ' Stays Nothing until BeginTransaction runs, so the Catch can tell whether there is
        ' anything to roll back.
        Dim DBDataTran As OdbcTransaction = Nothing
        '
        Try
            'apro la connessione
            With DBdata
                .ConnectionString = Login.DBAziendaString
                .Open()
                ' The deletion of the pick and of its movements all happen under this one
                ' transaction.
                DBDataTran = DBdata.BeginTransaction()
                '
                If Not EliminaPrelievoListaMovimentazione(DBdata, DBDataTran, Chiave, AggiornaQuantitaCompletataRiga) Then Throw New Exception("er_EliminaPrelievoListaMovimentazione")
                '
                DBDataTran.Commit()

                ' Closed only after the commit.
                .Close()
                '
                Return True
                '
            End With
        Catch ex As Exception
            ' Rolls back only when the transaction was started, undoing any movements and the pick
            ' row already deleted.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close in the Try.
            If Not DBdata.State = 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina una riga di prelievo
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <param name="AggiornaQuantitaCompletataRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaPrelievoListaMovimentazione(ByRef DBdata As OdbcConnection, _
                                                       ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal Chiave As Integer, _
                                                       ByVal AggiornaQuantitaCompletataRiga As Boolean) As Boolean
        ' Reads the pick row by key first. A key not greater than 0 in the result means no row was
        ' found, and that is reported as an error before anything is deleted.
        Try
            'recupero l'oggetto originale prelievo
            Dim myObjPrelOri As PrelievoListaMovimentazione = RecuperaPrelievoListaMovimentazione(DBdata, DBdataTran, Chiave)
            '
            If Not myObjPrelOri.Chiave > 0 Then Throw New Exception("er_RecuperaPrelievoListaMovimentazione_" & Chiave)
            '
            If Not EliminaPrelievoListaMovimentazione(DBdata, DBdataTran, myObjPrelOri, AggiornaQuantitaCompletataRiga) Then Throw New Exception("er_EliminaPrelievoListaMovimentazione_" & Chiave)
            '
            Return True
            '
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una riga di prelievo
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ObjPrelOri"></param>
    ''' <param name="AggiornaQuantitaCompletataRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaPrelievoListaMovimentazione(ByRef DBdata As OdbcConnection, _
                                                       ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal ObjPrelOri As PrelievoListaMovimentazione, _
                                                       ByVal AggiornaQuantitaCompletataRiga As Boolean) As Boolean
        ' Deletes, in order, the location movements whose origin is this pick (matched by list row
        ' key and pick key), then the pick row, then optionally refreshes the list row's completed
        ' quantity. Any failing step throws and leaves the rows already deleted for the caller's
        ' transaction to roll back.
        Try
            'recupero i movimenti di riferimento
            Dim myListaIdPrel As ArrayList = Me.RecuperaMovimentiUbicazioniDaOrigine(DBdata, DBdataTran, ObjPrelOri.ChiaveRigaLista, ObjPrelOri.Chiave)
            ' Nothing signals a lookup error. An empty list only means no movements came from this
            ' pick, and the loop then does nothing.
            If myListaIdPrel Is Nothing Then Throw New Exception("er_RecuperaMovimentiUbicazioniDaOrigine_" & ObjPrelOri.Chiave)
            '
            For Each Mov As MovimentoUbicazioni In myListaIdPrel
                '
                If Not EliminaMovimentoUbicazioni(DBdata, DBdataTran, Mov, False, -1) Then Throw New Exception("er_EliminaMovimentoUbicazioni_" & Mov.Chiave)
                '
            Next
            '
            Dim stwCriteri As New Specialized.StringCollection
            ' The pick is deleted by its key alone.
            stwCriteri.Add("CHIAVE=" & ObjPrelOri.Chiave)
            '
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_list_prel", stwCriteri, False) = 1 Then Throw New Exception("er_EliminaPrelievoListaMovimentazione_" & ObjPrelOri.Chiave)
            '
            If (AggiornaQuantitaCompletataRiga) Then
                ' This passes True for the argument that the insert fills from
                ' AggiornaDataUltimoAggiornamentoLista, so deletions always request that update
                ' whenever the completed quantity is recomputed.
                If Not AggiornaQuantitaCompletataRigaListaMovimentazione(DBdata, DBdataTran, ObjPrelOri.ChiaveRigaLista, True, Date.Now()) Then Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & ObjPrelOri.Chiave)
            End If
            '
            Return True
            '
        Catch ex As Exception
            ' Returns False on any failure without undoing the steps already done.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti piccole righe di prelievo assegnante per una riga di movimentazione
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="AggiornaQuantitaCompletataRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaPrelieviRigaListaMovimentazione(ByVal ChiaveRiga As Integer, _
                                                           ByVal AggiornaQuantitaCompletataRiga As Boolean) As Boolean
        '
        Dim DBdata As New OdbcConnection
        ' Stays Nothing until the transaction is opened.
        Dim DBDataTran As OdbcTransaction = Nothing
        '
        Try
            'apro la connessione
            With DBdata
                .ConnectionString = Login.DBAziendaString
                .Open()
                ' Every pick of the row is deleted under this one transaction.
                DBDataTran = DBdata.BeginTransaction()
                '
                If Not EliminaPrelieviRigaListaMovimentazione(DBdata, DBDataTran, ChiaveRiga, AggiornaQuantitaCompletataRiga) Then Throw New Exception("er_EliminaPrelieviRigaListaMovimentazione_" & ChiaveRiga)
                '
                DBDataTran.Commit()

                ' Closed only after the commit.
                .Close()
                '
                Return True
                '
            End With
        Catch ex As Exception
            ' A failure on any single pick rolls back every deletion made for the row so far.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti piccole righe di prelievo assegnante per una riga di movimentazione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="AggiornaQuantitaCompletataRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaPrelieviRigaListaMovimentazione(ByRef DBdata As OdbcConnection, _
                                                           ByRef DBdataTran As OdbcTransaction, _
                                                           ByVal ChiaveRiga As Integer, _
                                                           ByVal AggiornaQuantitaCompletataRiga As Boolean) As Boolean
        ' Loads all picks of the row with the default CHIAVE sort and deletes each one together
        ' with its movements, in ascending key order. With AggiornaQuantitaCompletataRiga set, the
        ' completed quantity is recomputed after every single deletion rather than once at the
        ' end.
        Try
            'recupero tutte le piccole righe di prelievo assegnate per una riga di movimentazione
            Dim ListaPrel As ArrayList = Me.RecuperaPrelieviListaMovimentazione(DBdata, DBdataTran, ChiaveRiga)
            ' Nothing means the read failed. A row with no picks gives an empty list, and the
            ' method then returns True.
            If ListaPrel Is Nothing Then Throw New Exception("er_RecuperaPrelieviListaMovimentazione_" & ChiaveRiga)
            '
            For Each Prel As PrelievoListaMovimentazione In ListaPrel
                'elimino ogni piccola riga di prelievo assegnato
                If Not EliminaPrelievoListaMovimentazione(DBdata, DBdataTran, Prel, AggiornaQuantitaCompletataRiga) Then Throw New Exception("er_EliminaPrelievoListaMovimentazione_" & Prel.Chiave)
                '
            Next
            '
            Return True
            '
        Catch ex As Exception
            ' Returns False on the first pick that cannot be deleted; the picks already removed
            ' stay deleted in the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
