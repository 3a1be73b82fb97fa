' Works out which automatic additional-expense lines a sales document still needs, and, in the
' recalculation path, deletes the existing ones so they can be rebuilt. ControllaSpeseAggAuto
' counts the matching rows for each expense article in the transit or row table picked by document
' type, and keeps only the entries that have none. RicalcolaSpeseAggAuto instead deletes the
' matching rows through the offer and order helper classes and returns every entry for
' reinsertion. The shorter overloads only supply a connection opened from the login's company
' string, or a null transaction, before reaching the full versions. Every overload logs any
' exception and returns Nothing, and the archive-transaction overload treats Nothing as the signal
' to roll back.
Imports System.Data.Odbc
Imports System.IO


Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Entry point for callers with no connection: it opens its own company-database connection and
    ''' always closes it in Finally. Nothing is returned both when opening the connection fails and
    ''' when the core check fails.
    ''' </summary>
    Public Function ControllaSpeseAggAuto(ByVal codCliente As String,
                                          ByVal codClienteSpedizione As String,
                                          ByVal causaleVendita As String,
                                          ByVal Valuta As String,
                                          ByVal TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento,
                                          ByVal ChiaveDocumento As Integer,
                                          ByVal listaSpeseAgg As SortedList) As SortedList
        'Controlla se le righe della causale da utilizzare per il calcolo automatico delle spese aggiuntive sono già state inserite in un documento o ancora in transito
        '(salta le righe presenti)
        Dim cn As New OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' This nine-argument call resolves to the overload that takes a transaction, so each
            ' COUNT query runs on the connection with no transaction.
            Dim listaSpeseAggAuto As SortedList = ControllaSpeseAggAuto(cn, Nothing, codCliente, codClienteSpedizione, causaleVendita, Valuta, TipoDocumento, ChiaveDocumento, listaSpeseAgg)

            cn.Close()

            Return listaSpeseAggAuto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Variant for callers that already hold an open connection but no transaction. The connection
    ''' is not closed here, so it stays owned by the caller.
    ''' </summary>
    Public Function ControllaSpeseAggAuto(ByRef DBdata As OdbcConnection, _
                                          ByVal codCliente As String,
                                          ByVal codClienteSpedizione As String,
                                          ByVal causaleVendita As String,
                                          ByVal Valuta As String,
                                          ByVal TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento,
                                          ByVal ChiaveDocumento As Integer,
                                          ByVal listaSpeseAgg As SortedList) As SortedList

        Try

            Return ControllaSpeseAggAuto(DBdata, Nothing, codCliente, codClienteSpedizione, causaleVendita, Valuta, TipoDocumento, ChiaveDocumento, listaSpeseAgg)


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds a new SortedList with only those entries of listaSpeseAgg whose expense article is
    ''' not yet on the document, keyed as in the input, and leaves the input list unchanged.
    ''' Example: input keys A and B with articles X and Y, and one existing row for X, give a result
    ''' with only B. An empty input gives an empty list. Any failure, a null input list included,
    ''' gives Nothing.
    ''' </summary>
    Public Function ControllaSpeseAggAuto(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal codClienteFatt As String, _
                                          ByVal codClienteSpedizione As String, _
                                          ByVal causaleVendita As String, _
                                          ByVal Valuta As String, _
                                          ByVal TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento, _
                                          ByVal ChiaveDocumento As Integer, _
                                          ByVal listaSpeseAgg As SortedList) As SortedList

        Try

            Dim cmd As OdbcCommand
            Dim stringaSql As String

            Dim listaSpeseAggAuto As New SortedList

            ' SortedList enumerates in key order, so queries run one per entry in that order.
            Dim enumeratoreSpeseAgg As IDictionaryEnumerator = listaSpeseAgg.GetEnumerator()
            While enumeratoreSpeseAgg.MoveNext

                Dim rigaSpesaAgg As DictionaryEntry = CType(enumeratoreSpeseAgg.Current, DictionaryEntry)
                Dim chiave As String = rigaSpesaAgg.Key
                Dim RigaSpesaSpedizione As SpesaSpedizione = CType(rigaSpesaAgg.Value, SpesaSpedizione)

                'Controllo del numero di righe del tipo di movimento da inserire in archivio
                stringaSql = ""
                ' Transit types have no document key yet, so their rows are found by delivery
                ' customer, currency and sales reason. Saved documents are found by their key. In
                ' both cases only rows whose company is blank or the current one, and whose STATO
                ' is blank, are counted.
                Select Case TipoDocumento

                    Case FunzioniCampagnePromozionali.TipoDocumento.OffVenTran

                        stringaSql = "SELECT COUNT(*) FROM dt_offven_tran " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "ELEMENTO='" & Utility.ValidateString(codClienteSpedizione, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "CAUSALE='" & Utility.ValidateString(causaleVendita, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"

                    Case FunzioniCampagnePromozionali.TipoDocumento.OffVen

                        stringaSql = "SELECT COUNT(*) FROM dt_offven_rows " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "CHIAVEOFFERTA=" & ChiaveDocumento

                    Case FunzioniCampagnePromozionali.TipoDocumento.OrdVenTran

                        stringaSql = "SELECT COUNT(*) FROM dt_ordven_tran " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "ELEMENTO='" & Utility.ValidateString(codClienteSpedizione, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "CAUSALE='" & Utility.ValidateString(causaleVendita, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"


                    Case FunzioniCampagnePromozionali.TipoDocumento.OrdVen

                        stringaSql = "SELECT COUNT(*) FROM dt_ordven_rows " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "CHIAVEORDINE=" & ChiaveDocumento

                    Case FunzioniCampagnePromozionali.TipoDocumento.DDTVenTran

                        stringaSql = "SELECT COUNT(*) FROM dt_ddtven_tran " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "ELEMENTO='" & Utility.ValidateString(codClienteSpedizione, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "CAUSALE='" & Utility.ValidateString(causaleVendita, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"


                    Case FunzioniCampagnePromozionali.TipoDocumento.DDTVen

                        stringaSql = "SELECT COUNT(*) FROM dt_ddtven_rows " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "CHIAVEDDT=" & ChiaveDocumento


                    Case FunzioniCampagnePromozionali.TipoDocumento.FatVenTran

                        ' The invoice transit table stores the delivery customer in
                        ' CLIENTESPEDIZIONE rather than ELEMENTO, unlike the other transit tables.
                        stringaSql = "SELECT COUNT(*) FROM dt_fatven_tran " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "CLIENTESPEDIZIONE='" & Utility.ValidateString(codClienteSpedizione, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "CAUSALE='" & Utility.ValidateString(causaleVendita, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"

                    Case FunzioniCampagnePromozionali.TipoDocumento.FatVen

                        stringaSql = "SELECT COUNT(*) FROM dt_fatven_rows " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "CHIAVEFATTURA=" & ChiaveDocumento

                End Select

                'Controlla anche l'articolo 
                stringaSql &= " AND CODICEARTICOLO='" & Utility.ValidateString(RigaSpesaSpedizione.VoceSpesa, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"

                cmd = Nothing
                ' ADO.NET requires a command on a connection with a pending transaction to carry
                ' that transaction, hence the two constructors. DBdataTran must belong to DBdata.
                If DBdataTran Is Nothing Then cmd = New OdbcCommand(stringaSql, DBdata) Else cmd = New OdbcCommand(stringaSql, DBdata, DBdataTran)

                Dim numeroRighe As Integer = 0
                Dim obj = cmd.ExecuteScalar
                ' The null and DBNull guards leave numeroRighe at 0, so a missing scalar counts as
                ' "article not present yet".
                If Not obj Is Nothing AndAlso Not obj Is DBNull.Value Then
                    numeroRighe = Integer.Parse(obj)
                End If

                'Se è ancora da inserire la spesa aggiuntiva l'aggiunge alla lista
                If numeroRighe = 0 Then
                    ' The keys come from a SortedList, so they are unique and this Add cannot meet
                    ' a duplicate.
                    listaSpeseAggAuto.Add(chiave, RigaSpesaSpedizione)
                End If

            End While

            Return listaSpeseAggAuto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' A failure on any single entry discards the partial result for all entries.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Self-contained entry point. The company connection it opens becomes DBdata with no
    ''' transaction, so the row deletions and header updates further down run outside any
    ''' transaction. Only the archive side is still wrapped, in the transaction the next overload
    ''' opens.
    ''' </summary>
    Public Function RicalcolaSpeseAggAuto(ByVal codCliente As String,
                                          ByVal codClienteSpedizione As String,
                                          ByVal causaleVendita As String,
                                          ByVal Valuta As String,
                                          ByVal TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento,
                                          ByVal ChiaveDocumento As Integer,
                                          ByVal listaSpeseAgg As SortedList) As SortedList
        Dim cn As New OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' With nine arguments this reaches the overload that opens the archive transaction,
            ' not the one taking a bare connection.
            Dim listaSpeseAggAuto As SortedList = RicalcolaSpeseAggAuto(cn, Nothing, codCliente, codClienteSpedizione, causaleVendita, Valuta, TipoDocumento, ChiaveDocumento, listaSpeseAgg)

            cn.Close()

            Return listaSpeseAggAuto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            ' Closes the connection when Close was skipped because an exception occurred.
            If cn.State <> ConnectionState.Closed Then cn.Close()

        End Try

    End Function
    ''' <summary>
    ''' Same as above for a caller-owned open connection. The result is returned by assigning it to
    ''' the function name.
    ''' </summary>
    Public Function RicalcolaSpeseAggAuto(ByRef DBdata As OdbcConnection,
                                          ByVal codCliente As String,
                                          ByVal codClienteSpedizione As String,
                                          ByVal causaleVendita As String,
                                          ByVal Valuta As String,
                                          ByVal TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento,
                                          ByVal ChiaveDocumento As Integer,
                                          ByVal listaSpeseAgg As SortedList) As SortedList

        Try

            RicalcolaSpeseAggAuto = RicalcolaSpeseAggAuto(DBdata, Nothing, codCliente, codClienteSpedizione, causaleVendita, Valuta, TipoDocumento, ChiaveDocumento, listaSpeseAgg)


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Runs the recalculation inside a transaction on the archive database, opened and owned here.
    ''' Changes made through DBdata stay under DBdataTran, whose owner commits or rolls them back;
    ''' this method does neither for that transaction.
    ''' </summary>
    Public Function RicalcolaSpeseAggAuto(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal codCliente As String, _
                                          ByVal codClienteSpedizione As String, _
                                          ByVal causaleVendita As String, _
                                          ByVal Valuta As String, _
                                          ByVal TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento, _
                                          ByVal ChiaveDocumento As Integer, _
                                          ByVal listaSpeseAgg As SortedList) As SortedList

        Dim cn As New OdbcConnection
        Dim cnTrans As OdbcTransaction = Nothing

        Try

            ' The archive connection uses a different connection string from the company database
            ' used elsewhere in this file.
            cn.ConnectionString = Login.DBArchivioString
            cn.Open()

            'Inizializzo una transazione
            cnTrans = cn.BeginTransaction

            Dim listaSpeseAggAuto As SortedList = RicalcolaSpeseAggAuto(DBdata, DBdataTran, cn, cnTrans, codCliente, codClienteSpedizione, causaleVendita, Valuta, TipoDocumento, ChiaveDocumento, listaSpeseAgg)

            ' The full overload reports failure by returning Nothing rather than throwing, so this
            ' check is what triggers the archive rollback.
            If listaSpeseAggAuto Is Nothing Then
                cnTrans.Rollback()
                Return Nothing
            End If

            cnTrans.Commit()
            cn.Close()

            Return listaSpeseAggAuto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' cnTrans is still Nothing if opening or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not cnTrans Is Nothing Then cnTrans.Rollback()

            Return Nothing

        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()

        End Try

    End Function

    ''' <summary>
    ''' For each expense entry, deletes every existing document row with that expense article, then
    ''' adds the entry to the result. When no exception occurs, the returned list therefore holds
    ''' all input entries, ready to be reinserted. After the loop, saved offers and orders get their
    ''' header refreshed and their automatic expenses recalculated once. Any failure throws
    ''' internally and ends in Nothing, which makes the archive overload roll back.
    ''' </summary>
    Public Function RicalcolaSpeseAggAuto(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByRef DBArchivio As OdbcConnection, _
                                          ByRef DBArchivioTran As OdbcTransaction, _
                                          ByVal codClienteFatt As String, _
                                          ByVal codClienteSpedizione As String, _
                                          ByVal causaleVendita As String, _
                                          ByVal Valuta As String, _
                                          ByVal TipoDocumento As FunzioniCampagnePromozionali.TipoDocumento, _
                                          ByVal ChiaveDocumento As Integer, _
                                          ByVal listaSpeseAgg As SortedList) As SortedList

        Dim cn As New OdbcConnection

        Try
            ' This extra company connection is passed only to the order expense calculation. All
            ' deletions go through DBdata.
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Dim listaSpeseAggAuto As New SortedList

            'Funzioni
            Dim FunzioniOfferteVendita As New FunzioniOfferteVendita(Login)
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)

            Dim cmd As OdbcCommand
            Dim stringaSql As String

            Dim enumeratoreSpeseAgg As IDictionaryEnumerator = listaSpeseAgg.GetEnumerator()
            While enumeratoreSpeseAgg.MoveNext

                Dim rigaSpesaAgg As DictionaryEntry = CType(enumeratoreSpeseAgg.Current, DictionaryEntry)
                Dim chiave As String = rigaSpesaAgg.Key
                Dim RigaSpesaSpedizione As SpesaSpedizione = CType(rigaSpesaAgg.Value, SpesaSpedizione)

                'Elimina le righe con quell'articolo di spesa
                stringaSql = ""
                ' Only offer and order types, in transit or saved, select rows to delete here. The
                ' filters are the same as in the counting query.
                Select Case TipoDocumento

                    Case FunzioniCampagnePromozionali.TipoDocumento.OffVenTran

                        stringaSql = "SELECT CHIAVE FROM dt_offven_tran " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "ELEMENTO='" & Utility.ValidateString(codClienteSpedizione, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "CAUSALE='" & Utility.ValidateString(causaleVendita, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"

                    Case FunzioniCampagnePromozionali.TipoDocumento.OffVen

                        stringaSql = "SELECT CHIAVE FROM dt_offven_rows " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "CHIAVEOFFERTA=" & ChiaveDocumento

                    Case FunzioniCampagnePromozionali.TipoDocumento.OrdVenTran

                        stringaSql = "SELECT CHIAVE FROM dt_ordven_tran " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "ELEMENTO='" & Utility.ValidateString(codClienteSpedizione, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "VALUTA='" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NumberOrString) & "' AND " & _
                                            "CAUSALE='" & Utility.ValidateString(causaleVendita, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"

                    Case FunzioniCampagnePromozionali.TipoDocumento.OrdVen

                        stringaSql = "SELECT CHIAVE FROM dt_ordven_rows " & _
                                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND " & _
                                            "CHIAVEORDINE=" & ChiaveDocumento

                End Select
                'Controlla anche l'articolo 
                stringaSql &= " AND CODICEARTICOLO='" & Utility.ValidateString(RigaSpesaSpedizione.VoceSpesa, TelnoVan.TelnoVan.MatchType.NumberOrString) & "'"

                cmd = Nothing
                If DBdataTran Is Nothing Then cmd = New OdbcCommand(stringaSql, DBdata) Else cmd = New OdbcCommand(stringaSql, DBdata, DBdataTran)

                Dim dataAdapter As New OdbcDataAdapter(cmd)
                Dim tabellaRighe As New DataTable
                ' Filling a DataTable reads every key before any deletion starts, so deleting rows
                ' cannot disturb an open reader on the same connection.
                dataAdapter.Fill(tabellaRighe)

                For Each rigaDati In tabellaRighe.Rows

                    ' Appending an empty string turns the value into text before trimming. Text
                    ' that is not an integer makes Integer.Parse throw, which aborts the whole
                    ' recalculation.
                    If Integer.Parse((rigaDati("CHIAVE") & "").trim) > 0 Then

                        'Elimina la riga di spesa aggiuntiva associata all'articolo
                        Select Case TipoDocumento

                            Case FunzioniCampagnePromozionali.TipoDocumento.OffVenTran

                                ' A failed deletion is turned into an exception whose message
                                ' carries the row key. The Catch below turns it into Nothing, and
                                ' the caller then rolls back.
                                If Not FunzioniOfferteVendita.EliminaRigaOffertaVenditaInTransito(DBdata, DBdataTran, rigaDati("CHIAVE")) Then Throw New Exception("er_EliminaRigaOffertaVenditaInTransito_" & rigaDati("CHIAVE"))


                            Case FunzioniCampagnePromozionali.TipoDocumento.OffVen
                                'Inserito false come quarto parametro sull'eliminazione della riga. Significa che 
                                'non vogliamo rilanciare il calcolo del costo di trasporto. (Attenzione: 1 riga).
                                If Not FunzioniOfferteVendita.EliminaRigaOffertaVendita(DBdata, DBdataTran, rigaDati("CHIAVE"), False) Then Throw New Exception("er_EliminaRigaOffertaVendita_" & rigaDati("CHIAVE"))

                            Case FunzioniCampagnePromozionali.TipoDocumento.OrdVenTran

                                If Not FunzioniOrdiniVendita.EliminaRigaOrdineVenditaInTransito(DBdata, DBdataTran, rigaDati("CHIAVE")) Then Throw New Exception("er_EliminaRigaOrdineVenditaInTransito_" & rigaDati("CHIAVE"))

                            Case FunzioniCampagnePromozionali.TipoDocumento.OrdVen


                                ' Deleting a saved order row is the only deletion that also needs
                                ' the archive connection and its transaction, which is why this
                                ' overload carries them.
                                If Not FunzioniOrdiniVendita.EliminaRigaOrdineVendita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, rigaDati("CHIAVE"), False, False) Then Throw New Exception("er_EliminaRigaOrdineVendita_" & rigaDati("CHIAVE"))

                        End Select

                    End If

                Next


                'Aggiunge alla lista dei prodotti gli articoli da inserire
                listaSpeseAggAuto.Add(chiave, RigaSpesaSpedizione)


            End While

            'Dopo aver eliminato le righe di spesa reinserisce e aggiorna la testata e ricalcola le spese
            Select Case TipoDocumento

                ' The header is refreshed once, after all expense rows are gone, not after each
                ' deletion.
                Case FunzioniCampagnePromozionali.TipoDocumento.OffVen
                    'aggiorna le spese di trasporto
                    If Not FunzioniOfferteVendita.AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveDocumento) Then Throw New Exception("er_AggiornaTestataOffertaVendita_" & ChiaveDocumento)
                    ' The offer expense calculation signals failure with a negative number, which
                    ' is turned into an exception here.
                    If FunzioniOfferteVendita.CalcolaSpeseAggAuto(DBdata, DBdataTran, ChiaveDocumento) < 0 Then Throw New Exception("er_CalcolaSpeseAggAutoOffertaVendita_" & ChiaveDocumento)


                Case FunzioniCampagnePromozionali.TipoDocumento.OrdVen

                    If Not FunzioniOrdiniVendita.AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveDocumento, True) Then Throw New Exception("er_AggiornaTestataOrdineVendita_" & ChiaveDocumento)
                    ' The order version also receives the extra company connection opened at the
                    ' start of this method, and likewise fails on a negative result.
                    If FunzioniOrdiniVendita.CalcolaSpeseAggAuto(DBdata, DBdataTran, cn, ChiaveDocumento) < 0 Then Throw New Exception("er_CalcolaSpeseAggAutoOrdineVendita_" & ChiaveDocumento)


            End Select

            ' This closes only the connection opened here. DBdata and DBArchivio stay open for
            ' their owners.
            cn.Close()

            Return listaSpeseAggAuto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' Rows deleted before the failure are undone only by rolling back the transactions of
            ' their connections. This method rolls back neither.
            Return Nothing

        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()

        End Try

    End Function

End Class
