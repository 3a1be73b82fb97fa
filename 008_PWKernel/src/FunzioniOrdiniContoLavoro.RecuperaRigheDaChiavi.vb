' Reads pending conto-lavoro order rows from dt_ordter_rows by three routes (a comma-separated
' list of row keys, the CHIAVEFASEPRODUZIONE column, or an order key with an optional TIPORIGA
' filter) and inserts one order row inside a transaction. Each read is a chain of overloads: the
' first opens its own connection from Login.DBAziendaString, the second takes an open connection,
' and the third takes a connection plus an optional transaction and does the work, so queries run
' inside a caller's transaction when one is supplied. The worker fills a DataTable, walks it with
' an enumerator and hands each row to RiempiStrutturaRigaOrdineContoLavoro, optionally attaching
' notes and distinte fetched on the same connection and transaction. CreaSegnapostiLista turns
' list strings into "?" markers plus values that the commands bind by position. Every public
' method logs exceptions through Utility.LogRecord and signals failure with Nothing or -1 instead
' of throwing.
Imports System.Data.Odbc
Imports Siberix.Report
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro


#Region "Funzioni Modifica Ordini - Recupero dati"

    '2008-10-07
    Public Function RecuperaRigheOrdineContoLavoroDaChiaviRighe(ByVal ListaChiavi As String, _
                                                                ByVal RecuperaDistinteRiga As Boolean, _
                                                                ByVal RecuperaNote As Boolean, _
                                                                ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' The connection is created outside Try so the Finally block can inspect its State even
        ' when Open or the query throws.
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString

            'Apro la connessione con il database
            DBdata.Open()

            ' Passing Nothing as the transaction makes the worker build its commands on the
            ' connection alone; this overload owns the connection and closes it before returning.
            Dim dst As ArrayList = RecuperaRigheOrdineContoLavoroDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaDistinteRiga, RecuperaNote, ModalitaRestituzioneNota)

            DBdata.Close()

            Return dst

        Catch myerror As Exception
            ' Any failure is logged and turned into Nothing, including a malformed key list
            ' rejected by CreaSegnapostiLista, so callers must tell Nothing (error) apart from an
            ' empty ArrayList (empty input or no matching rows).
            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing
        Finally
            ' The connection is closed here only when an exception left it open; on the success
            ' path it was already closed above.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    '2008-10-07
    Public Function RecuperaRigheOrdineContoLavoroDaChiaviRighe(ByRef DBdata As OdbcConnection, _
                                                                ByVal ListaChiavi As String, _
                                                                ByVal RecuperaDistinteRiga As Boolean, _
                                                                ByVal RecuperaNote As Boolean, _
                                                                ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try

            ' The caller keeps ownership of DBdata: it must already be open, and this overload
            ' neither opens nor closes it.
            Return RecuperaRigheOrdineContoLavoroDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaDistinteRiga, RecuperaNote, ModalitaRestituzioneNota)

        Catch myerror As Exception

            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing

        End Try
    End Function

    '2008-10-07
    Public Function RecuperaRigheOrdineContoLavoroDaChiaviRighe(ByRef DBdata As OdbcConnection, _
                                                                ByRef DBdataTran As OdbcTransaction, _
                                                                ByVal ListaChiavi As String, _
                                                                ByVal RecuperaDistinteRiga As Boolean, _
                                                                ByVal RecuperaNote As Boolean, _
                                                                ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            '2008/12/08 Tolto stato come parametro e reso sempre non completato che è l'unico caso passato anche ora
            Dim dst As New ArrayList

            ' An empty ListaChiavi skips the query and returns an empty ArrayList; a Nothing
            ' string behaves the same, because VB compares Nothing as equal to "".
            If ListaChiavi <> "" Then
                Dim objFunzioniCommenti As New FunzioniCommenti(Login)
                Dim Cmd As String = ""

                ' The DITTA test also accepts rows with an empty or null company, and only rows
                ' whose STATO is empty or null are returned.
                Cmd = "SELECT * FROM dt_ordter_rows WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND (STATO='' OR STATO IS NULL)"

                Dim ValoriChiavi As New List(Of Object)
                ' Keys become one "?" per element, so "12, 15, 'A'" yields "CHIAVE IN (?,?,?)"
                ' with ValoriChiavi holding 12, 15 and "A". Because rows are sorted by CHIAVE, the
                ' result follows key order rather than the order of ListaChiavi, and a key listed
                ' twice still yields one row.
                Cmd = Cmd & " AND CHIAVE IN (" & CreaSegnapostiLista(ListaChiavi, ValoriChiavi) & ") ORDER BY CHIAVE ASC"

                'Istanzio il command
                Dim cmdRd As OdbcCommand = Nothing
                ' When a transaction is supplied the command must be enlisted in it, since ADO.NET
                ' refuses to execute a command on a connection with a pending local transaction
                ' unless the command carries that transaction.
                If Not DBdataTran Is Nothing Then
                    cmdRd = New OdbcCommand(Cmd, DBdata, DBdataTran)
                Else
                    cmdRd = New OdbcCommand(Cmd, DBdata)
                End If
                ' ODBC binds "?" markers by position, not by name, so DITTA must be added first to
                ' match the first marker, followed by the key values in the order
                ' CreaSegnapostiLista produced them.
                cmdRd.Parameters.AddWithValue("DITTA", Login.Azienda)
                For Each ValoreChiave As Object In ValoriChiavi
                    cmdRd.Parameters.AddWithValue("CHIAVE", ValoreChiave)
                Next

                'Istanzio un data adapter
                Dim objDataAdapter As New OdbcDataAdapter(cmdRd)

                Dim TabellaRigheOrdine As New DataTable

                ' Fill loads every row before the loop starts, so the per-row note and distinta
                ' queries below can run on the same connection without an open reader in the way.
                objDataAdapter.Fill(TabellaRigheOrdine)

                Dim objEnum As IEnumerator = TabellaRigheOrdine.Rows.GetEnumerator

                ' These stay Nothing when the matching flag is False, so
                ' RiempiStrutturaRigaOrdineContoLavoro receives Nothing rather than an empty list.
                ' Because the flags do not change inside the loop, no value is carried over from a
                ' previous row.
                Dim NoteRigaOrdine As ArrayList = Nothing
                Dim DistinteRigaOrdine As ArrayList = Nothing

                Do While objEnum.MoveNext
                    If RecuperaNote = True Then
                        ' objEnum.Current is typed Object, so Item("CHIAVE") resolves to the
                        ' DataRow indexer through late binding at run time; each returned row
                        ' costs one extra notes query.
                        NoteRigaOrdine = RecuperaNoteRigaOrdine(DBdata, DBdataTran, objEnum.Current.Item("CHIAVE"), ModalitaRestituzioneNota)
                    End If

                    If RecuperaDistinteRiga = True Then
                        ' One distinta query per returned row, again within the caller's
                        ' transaction when one was passed.
                        DistinteRigaOrdine = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, objEnum.Current.Item("CHIAVE"), "")
                    End If

                    ' The enumerator itself is passed, positioned on the current row by the
                    ' preceding MoveNext; results are appended in CHIAVE order.
                    dst.Add(RiempiStrutturaRigaOrdineContoLavoro(objEnum, DistinteRigaOrdine, NoteRigaOrdine))
                Loop
            End If


            Return dst


        Catch myerror As Exception

            ' Errors are logged and Nothing is returned, and the wrapper overloads pass that
            ' Nothing straight back to their callers.
            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing

        End Try

    End Function

    '2008/12/08
    'Funzione che recupera le righe di un ordine per chiave fase di ciclo di lavoro
    Public Function RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(ByVal ChiaveFaseProduzione As Integer) As ArrayList

        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Delegates with no transaction and closes the connection it opened before returning
            ' the rows.
            Dim dst As ArrayList = RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(DBdata, Nothing, ChiaveFaseProduzione)

            DBdata.Close()

            Return dst

        Catch myerror As Exception
            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing
        End Try

    End Function

    '2008/12/08
    'Funzione che recupera le righe di un ordine per chiave fase di ciclo di lavoro
    Public Function RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(ByRef DBdata As OdbcConnection, _
                                                                         ByVal ChiaveFaseProduzione As Integer) As ArrayList
        Try

            ' As with the other mid-level overloads, DBdata must arrive open and stays open
            ' afterwards.
            Return RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(DBdata, Nothing, ChiaveFaseProduzione)

        Catch myerror As Exception
            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Worker for reads by CHIAVEFASEPRODUZIONE: every matching row of the current company,
    ''' regardless of STATO, each built with empty note and distinta lists.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(ByRef DBdata As OdbcConnection, _
                                                                         ByRef DBdataTran As OdbcTransaction, _
                                                                         ByVal ChiaveFaseProduzione As Integer) As ArrayList
        Try
            Dim dst As New ArrayList


            ' The phase key is an Integer concatenated into the SQL as a number, so only DITTA is
            ' bound. Unlike the key-list query, rows with an empty or null DITTA are excluded, and
            ' with no ORDER BY the rows come back in whatever order the database returns.
            Dim Cmd As String = "SELECT * FROM dt_ordter_rows WHERE DITTA=? AND CHIAVEFASEPRODUZIONE=" & ChiaveFaseProduzione

            'Istanzio il command
            Dim cmdRd As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                cmdRd = New OdbcCommand(Cmd, DBdata, DBdataTran)
            Else
                cmdRd = New OdbcCommand(Cmd, DBdata)
            End If
            ' DITTA is the only marker, taken from Login.Azienda.
            cmdRd.Parameters.AddWithValue("DITTA", Login.Azienda)

            'Istanzio un data adapter
            Dim objDataAdapter As New OdbcDataAdapter(cmdRd)

            Dim TabellaRigheOrdine As New DataTable

            objDataAdapter.Fill(TabellaRigheOrdine)

            Dim objEnum As IEnumerator = TabellaRigheOrdine.Rows.GetEnumerator

            Do While objEnum.MoveNext
                ' Empty ArrayLists are passed for distinte and notes instead of Nothing, because
                ' this reader never loads them.
                dst.Add(RiempiStrutturaRigaOrdineContoLavoro(objEnum, New ArrayList, New ArrayList))
            Loop

            Return dst

        Catch myerror As Exception
            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing
        End Try

    End Function


    '2008-10-02
    Public Function RecuperaRigheOrdineContoLavoroNonCompletate(ByVal ChiaveOrdine As Integer, _
                                                                ByVal RecuperaDistinteRiga As Boolean, _
                                                                ByVal RecuperaNote As Boolean, _
                                                                ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                                Optional ByVal FiltroTipoRiga As String = "") As List(Of RigaOrdineContoLavoro)
        ' Declared outside Try so Finally can close it after any failure.
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString

            'Apro la connessione con il database
            DBdata.Open()

            ' FiltroTipoRiga is forwarded unchanged; unlike the ArrayList readers, this chain
            ' returns a typed list.
            Dim dst As List(Of RigaOrdineContoLavoro) = RecuperaRigheOrdineContoLavoroNonCompletate(DBdata, ChiaveOrdine, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

            DBdata.Close()

            Return dst

        Catch myerror As Exception
            Utility.LogRecord(myerror, Login.Utente)
            ' The error path returns Nothing; an order with no pending rows returns an empty list
            ' instead.
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function


    '2008-10-02
    Public Function RecuperaRigheOrdineContoLavoroNonCompletate(ByRef DBdata As OdbcConnection, _
                                                                 ByVal ChiaveOrdine As Integer, _
                                                                 ByVal RecuperaDistinteRiga As Boolean, _
                                                                 ByVal RecuperaNote As Boolean, _
                                                                 ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                                Optional ByVal FiltroTipoRiga As String = "") As List(Of RigaOrdineContoLavoro)
        Try

            ' The caller owns DBdata; Nothing as the transaction runs the query on the bare
            ' connection.
            Return RecuperaRigheOrdineContoLavoroNonCompletate(DBdata, Nothing, ChiaveOrdine, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

        Catch myerror As Exception
            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing
        End Try
    End Function

    '2008-10-03
    Public Function RecuperaRigheOrdineContoLavoroNonCompletate(ByRef DBdata As OdbcConnection, _
                                                                ByRef DBdataTran As OdbcTransaction, _
                                                                 ByVal ChiaveOrdine As Integer, _
                                                                 ByVal RecuperaDistinteRiga As Boolean, _
                                                                 ByVal RecuperaNote As Boolean, _
                                                                 ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                                Optional ByVal FiltroTipoRiga As String = "") As List(Of RigaOrdineContoLavoro)
        Try
            Dim dst As New List(Of RigaOrdineContoLavoro)

            ' Starts from rows whose STATO is empty or null; no DITTA condition is added in this
            ' query.
            Dim Cmd As String = "SELECT * FROM dt_ordter_rows WHERE (STATO IS NULL OR STATO='')"

            ' A ChiaveOrdine of zero or less drops the order filter, so passing 0 returns pending
            ' rows from every order in the table.
            If ChiaveOrdine > 0 Then
                Cmd = Cmd & "AND CHIAVEORDINE=" & ChiaveOrdine
            End If

            Dim ValoriTipoRiga As New List(Of Object)
            If FiltroTipoRiga <> "" Then
                ' FiltroTipoRiga uses the same list format as ListaChiavi, so "'A','B'" becomes
                ' "TIPORIGA IN (?,?)" with values "A" and "B". An element that is neither quoted
                ' nor a whole number makes CreaSegnapostiLista throw, and the method returns
                ' Nothing.
                Cmd = Cmd & " AND TIPORIGA IN (" & CreaSegnapostiLista(FiltroTipoRiga, ValoriTipoRiga) & ")"
            End If

            ' Rows whose AVANZAMETOFATTURAZIONE or AVANZAMETOBOLLETTAZIONE is 'C' are excluded.
            ' Under SQL three-valued logic, a NULL in either column also fails "<> 'C'", so those
            ' rows are dropped as well.
            Cmd = Cmd & " AND AVANZAMETOFATTURAZIONE <> 'C'"
            Cmd = Cmd & " AND AVANZAMETOBOLLETTAZIONE <> 'C'"

            ' Sorting by RIGAORDINE first, then RIFERIMENTI and DATARIFERIMENTI, keeps rows that
            ' share an order-row number together.
            Cmd = Cmd & " ORDER BY RIGAORDINE,RIFERIMENTI,DATARIFERIMENTI"

            'Istanzio il command
            Dim cmdRd As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                cmdRd = New OdbcCommand(Cmd, DBdata, DBdataTran)
            Else
                cmdRd = New OdbcCommand(Cmd, DBdata)
            End If
            ' These are the only markers in this query, so the values bind in the order they
            ' appear in FiltroTipoRiga; ChiaveOrdine is concatenated as a number, not bound.
            For Each ValoreTipoRiga As Object In ValoriTipoRiga
                cmdRd.Parameters.AddWithValue("TIPORIGA", ValoreTipoRiga)
            Next

            'Istanzio un data adapter
            Dim objDataAdapter As New OdbcDataAdapter(cmdRd)

            Dim TabellaRigheOrdine As New DataTable

            objDataAdapter.Fill(TabellaRigheOrdine)

            Dim objEnum As IEnumerator = TabellaRigheOrdine.Rows.GetEnumerator

            Dim NoteRigaOrdine As ArrayList = Nothing
            Dim DistinteRigaOrdine As ArrayList = Nothing

            ' Same per-row pattern as the key-list reader: optional note and distinta queries on
            ' the caller's connection and transaction, then the enumerator is handed to
            ' RiempiStrutturaRigaOrdineContoLavoro.
            Do While objEnum.MoveNext
                If RecuperaNote = True Then
                    NoteRigaOrdine = RecuperaNoteRigaOrdine(DBdata, _
                                                            DBdataTran, _
                                                            objEnum.Current.Item("CHIAVE"), _
                                                            ModalitaRecuperaNote)
                End If

                If RecuperaDistinteRiga = True Then
                    DistinteRigaOrdine = RecuperaDistinteRigaOrdineContoLavoro(DBdata, _
                                                                               DBdataTran, _
                                                                               objEnum.Current.Item("CHIAVE"), _
                                                                               "")
                End If

                dst.Add(RiempiStrutturaRigaOrdineContoLavoro(objEnum, DistinteRigaOrdine, NoteRigaOrdine))
            Loop

            Return dst

        Catch myerror As Exception
            Utility.LogRecord(myerror, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Trasforma una lista separata da virgole in segnaposti e relativi valori
    Private Function CreaSegnapostiLista(ByVal Lista As String, ByVal Valori As List(Of Object)) As String
        ' Values are appended to the caller's Valori in the same order as the markers returned,
        ' which the positional ODBC binding relies on; Valori is not cleared first.
        Dim Segnaposti As New List(Of String)
        ' The split happens before quotes are examined, so a quoted value containing a comma is
        ' cut in two and each piece fails the checks below, raising the exception.
        For Each Elemento As String In Lista.Split(","c)
            Dim Valore As String = Elemento.Trim()
            ' A value counts as quoted only if it is at least two characters long and wrapped in
            ' single quotes; inner doubled quotes are collapsed, so 'O''K' becomes O'K.
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Valori.Add(Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            Else
                Dim Numero As Long
                ' Anything else must parse as a Long. An empty element (as in "1,,2"), a lone
                ' quote, or text like abc throws ArgumentException, which the calling reader
                ' catches and logs.
                If Not Long.TryParse(Valore, Numero) Then Throw New ArgumentException("Elemento di lista non valido: " & Valore)
                Valori.Add(Numero)
            End If
            Segnaposti.Add("?")
        Next
        ' Returns one "?" per element joined by commas, so three elements give "?,?,?".
        Return String.Join(",", Segnaposti)
    End Function

#End Region

    ' 20090926 SE CI SONO DEI COMPONENTI A MAGAZZINO IN COMMESSA VIENE QUERY AGGIUNTA UPDATE SULLA TABELLA
    ' DT_COMMTL_ROWS SE NO LA NORMALE QUERY DI UPDATE
    '2008/09/30 Aggiunto chiave stazione
    '2008-10-09 Aggiunta fase della chiave fase produzione
    Public Function InserisciRigaOrdineContoLavoroEdEventualeInsComponenteInCommessa(ByVal ChiaveOrdine As Integer, _
                                                                                     ByVal MagazzinoImpegnoForzato As String, _
                                                                                     ByVal DataConsegnaRichiesta As Integer, _
                                                                                     ByVal DataConsegnaConfermata As Integer, _
                                                                                     ByVal Prodotto As String, _
                                                                                     ByVal UnitaMisura As String, _
                                                                                     ByVal Quantita As Double, _
                                                                                     ByVal Prezzo As Decimal, _
                                                                                     ByVal Sconto1 As Decimal, _
                                                                                     ByVal Sconto2 As Decimal, _
                                                                                     ByVal Sconto3 As Decimal, _
                                                                                     ByVal Sconto4 As Decimal, _
                                                                                     ByVal Sconto5 As Decimal, _
                                                                                     ByVal Sconto6 As Decimal, _
                                                                                     ByVal Sconto7 As Decimal, _
                                                                                     ByVal Sconto8 As Decimal, _
                                                                                     ByVal Sconto9 As Decimal, _
                                                                                     ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                                                                     ByVal Riferimenti As String, _
                                                                                     ByVal DataRiferimenti As Integer, _
                                                                                     ByVal CodiceCommessa As String, _
                                                                                     ByVal CreaComponenteInCommessa As Boolean, _
                                                                                     ByVal VoceDiCosto As String, _
                                                                                     ByVal ChiaveStazione As Integer, _
                                                                                     ByVal Nota As String, _
                                                                                     ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, _
                                                                                     ByVal RiportaNotaSuOrdine As Boolean, _
                                                                                     ByVal AggiornaTestataOrdine As Boolean, _
                                                                                     ByVal AggiungiComponenteInCommessa As Boolean, _
                                                                                     ByVal InserisciDistintaRigaOrdineCL As Boolean, _
                                                                                     ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                                                                                     ByVal InserisciNoteAutomatiche As Boolean, _
                                                                                     ByVal InserisciNoteAutomaticheProdotto As Boolean, _
                                                                                     ByVal FaseLavorazione As String, _
                                                                                     ByRef DescProdotto As String, _
                                                                                     ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                                                     ByVal Magazzino As String, _
                                                                                     ByVal ChiaveOrdineProgrammaOri As Integer, _
                                                                                     ByVal ChiaveRigaProgrammaOri As Integer, _
                                                                                     ByVal CodiceIVA As String, _
                                                                                     ByVal CentroDiCosto As String) As Integer

        ' Both connections and the transaction are declared outside Try so the Catch can roll back
        ' and Finally can close whatever was opened.
        Dim DBdata As New OdbcConnection
        Dim DBDataTrans As OdbcTransaction = Nothing
        Dim DbData2 As New OdbcConnection
        Try

            'Apro la connessione con il database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Inizio la transazione
            DBDataTrans = DBdata.BeginTransaction
            ' A second connection on the same connection string is opened outside the transaction
            ' and passed as the first argument to the worker overload, alongside the transactional
            ' one. Anything executed on it is not part of DBDataTrans, so the rollback below does
            ' not undo it.
            DbData2.ConnectionString = Login.DBAziendaString
            DbData2.Open()


            ' The worker receives every parameter unchanged except Quantita, which CDec converts
            ' from Double to Decimal; its return value is taken as the new row key.
            Dim ChiaveRigaOrdine As Integer = InserisciRigaOrdineContoLavoroEdEventualeInsComponenteInCommessa(DbData2, DBdata, DBDataTrans, ChiaveOrdine, _
                                                MagazzinoImpegnoForzato, _
                                                DataConsegnaRichiesta, _
                                                DataConsegnaConfermata, _
                                                Prodotto, _
                                                UnitaMisura, _
                                                CDec(Quantita), _
                                                Prezzo, _
                                                Sconto1, _
                                                Sconto2, _
                                                Sconto3, _
                                                Sconto4, _
                                                Sconto5, _
                                                Sconto6, _
                                                Sconto7, _
                                                Sconto8, _
                                                Sconto9, _
                                                ConfermaPrz, _
                                                Riferimenti, _
                                                DataRiferimenti, _
                                                CodiceCommessa, _
                                                CreaComponenteInCommessa, _
                                                VoceDiCosto, _
                                                ChiaveStazione, _
                                                Nota, _
                                                TipoNota, _
                                                RiportaNotaSuOrdine, _
                                                AggiornaTestataOrdine, _
                                                AggiungiComponenteInCommessa, _
                                                InserisciDistintaRigaOrdineCL, _
                                                AbilitaInsAutoNoteDettagliProdotto, _
                                                InserisciNoteAutomatiche, _
                                                InserisciNoteAutomaticheProdotto, _
                                                FaseLavorazione, _
                                                DescProdotto, _
                                                TipoRiga, _
                                                Magazzino, _
                                                ChiaveOrdineProgrammaOri, _
                                                ChiaveRigaProgrammaOri, _
                                                CodiceIVA, _
                                                CentroDiCosto)

            ' A key of zero or less is treated as failure and thrown, so the Catch rolls back the
            ' work done through DBdata. For example, a worker returning -1 leads to rollback and a
            ' -1 result here.
            If ChiaveRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoroEdEventualeInsComponenteInCommessa")

            ' Commit happens only after a positive key; the connections are then closed
            ' explicitly, and Finally skips them because their State is already Closed.
            DBDataTrans.Commit()

            DBdata.Close()
            DbData2.Close()

            Return ChiaveRigaOrdine

        Catch myerror As Exception
            ' DBDataTrans is still Nothing if opening DBdata failed, so Rollback runs only once a
            ' transaction exists; callers see -1 for any failure.
            If DBDataTrans IsNot Nothing Then DBDataTrans.Rollback()
            Utility.LogRecord(myerror, Login.Utente)

            Return -1

        Finally
            ' Each connection is checked and closed independently, so a failure while opening
            ' DbData2 still closes DBdata.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DbData2.State <> ConnectionState.Closed Then
                DbData2.Close()
            End If

        End Try

    End Function


End Class
