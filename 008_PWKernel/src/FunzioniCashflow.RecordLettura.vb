' Reads cashflow rows from dt_cashflow over ODBC and turns them into RecordCashflow objects.
' RecuperaHashRecordCashflow runs a query built by GeneraSQLTabellaDati and groups the rows by the
' value of the column shown at the requested level. RecuperaListaRecord filters dt_cashflow by
' company, calculation run, period, group, account and bank, and returns the rows in account
' order. RecuperaDataUltimaElaborazione returns the latest processing date. RecuperaListaRecord,
' RecuperaDataUltimaElaborazione and RecuperaListaRecordTMP have overloads: the shortest opens its
' own connection from Login, and the others reuse the caller's connection and, where given, its
' transaction. Every method catches errors, logs them with Login.Utente and returns Nothing or an
' empty string, so callers must check the result.
Imports TelnoVan.TelnoVan.Atom

Partial Public Class FunzioniCashflow

#Region "Recupero dati"

    ''' <summary>
    ''' Crea i vari record di cashflow raggruppati per livello
    ''' </summary>
    ''' <param name="DBData">database dati</param>
    ''' <returns>tabella hash di record cashflow raggruppati</returns>
    Public Function RecuperaHashRecordCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, TipoTotale As TipoTotale, TipoRaggr As TipoRaggr, CodGruppo As String, Livello As Integer, OrdineVis As String, ListaBanche As String, DataCalc As Integer) As Hashtable

        ' Any failure ends in the Catch below and yields Nothing rather than a partial table. This
        ' includes an empty SQL string, a Livello beyond the parts of OrdineVis, and a column
        ' missing from the result.
        Try


            'creo la stringa di select sul database
            Dim StringaSQL As String = GeneraSQLTabellaDati(TipoTotale, TipoRaggr, CodGruppo, Livello, OrdineVis, ListaBanche, DataCalc)

            'controllo la stringa
            If (StringaSQL Is Nothing OrElse StringaSQL.Trim = "") Then Throw New Exception("er_GeneraSQLTabellaDati_" & CInt(TipoTotale) & "_" & CInt(TipoRaggr))

            ' Creo il comando
            Dim DBCommand As Odbc.OdbcCommand
            ' The command joins the caller's transaction when one is given; with Nothing it runs
            ' directly on the connection.
            If (DBDataTran Is Nothing) Then
                DBCommand = New Odbc.OdbcCommand(StringaSQL, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(StringaSQL, DBData, DBDataTran)
            End If

            ' Creo il Data Adapter
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)

            ' Creo il Data Set (tabella)
            Dim DataTable As New DataTable
            ' The whole result is loaded into memory before grouping begins.
            DBAdapter.Fill(DataTable)

            ' Leggo le righe della tabella
            Dim Enumeratore As System.Collections.IEnumerator = DataTable.Rows.GetEnumerator()

            'variabili
            Dim NewRecord As New RecordCashflow
            ' Maps each key to an ArrayList of RecordCashflow, kept in the order the query
            ' returned them.
            Dim StrutturaDati As New Hashtable
            ' The final result: the same keys mapped to RecordRaggruppatoCashflow wrappers.
            Dim StrutturaRaggruppatoCashflow As New Hashtable

            Dim Chiave As String

            ' loop di lettura record
            Do While Enumeratore.MoveNext

                ' Reset for each row. A row whose level column is not one of the three known names
                ' then falls under the empty key instead of inheriting the previous row's key.
                Chiave = ""
                NewRecord = New RecordCashflow

                'ciclo per i nomi delle colonne
                For i As Integer = 0 To Livello

                    ' OrdineVis is an underscore-separated list of column names in display order,
                    ' and only the first Livello+1 are read. For example,
                    ' "CodGruppo_Conto_BancaApp" with Livello 1 reads CODGRUPPO and CONTO, and the
                    ' key becomes the CONTO value.
                    Dim NomeColonna As String = OrdineVis.Trim.ToUpper.Split("_")(i)

                    ' Names other than CODGRUPPO, CONTO and BANCAAPP are skipped without error.
                    Select Case NomeColonna.Trim
                        Case "CODGRUPPO"
                            ' The result column is looked up by the same name as the OrdineVis
                            ' part, so the query must return it under that name. The key is set
                            ' only when this name is the part at position Livello, so the deepest
                            ' level read decides the group.
                            NewRecord.CodGruppo = Enumeratore.Current(NomeColonna.Trim)
                            'se la colonna corrisponde al codice visualizzato visualizzata inserisco la chiave
                            If NomeColonna.Trim = OrdineVis.Trim.Split("_")(Livello).Trim.ToUpper Then Chiave = NewRecord.CodGruppo.Trim

                        Case "CONTO"
                            NewRecord.Conto = Enumeratore.Current(NomeColonna.Trim)
                            'se la colonna corrisponde al codice visualizzato visualizzata inserisco la chiave
                            If NomeColonna.Trim = OrdineVis.Trim.Split("_")(Livello).Trim.ToUpper Then Chiave = NewRecord.Conto.Trim

                        Case "BANCAAPP"
                            NewRecord.BancaApp = Enumeratore.Current(NomeColonna.Trim)
                            'se la colonna corrisponde al codice visualizzato visualizzata inserisco la chiave
                            If NomeColonna.Trim = OrdineVis.Trim.Split("_")(Livello).Trim.ToUpper Then Chiave = NewRecord.BancaApp.Trim

                    End Select

                Next

                'scrivo i dati
                Select Case TipoRaggr
                    ' The period columns read depend on TipoRaggr: DATA for days, otherwise ANNO
                    ' plus SETTIMANA, MESE or TRIMESTRE. If the query lacks the matching column,
                    ' the lookup fails and the method returns Nothing.
                    Case FunzioniCashflow.TipoRaggr.Giorno
                        NewRecord.Data = Enumeratore.Current("DATA")
                    Case FunzioniCashflow.TipoRaggr.Mese
                        NewRecord.Anno = Enumeratore.Current("ANNO")
                        NewRecord.Mese = Enumeratore.Current("MESE")
                    Case FunzioniCashflow.TipoRaggr.Settimana
                        NewRecord.Anno = Enumeratore.Current("ANNO")
                        NewRecord.Settimana = Enumeratore.Current("SETTIMANA")
                    Case FunzioniCashflow.TipoRaggr.Trimestre
                        NewRecord.Anno = Enumeratore.Current("ANNO")
                        NewRecord.Trimestre = Enumeratore.Current("TRIMESTRE")
                End Select
                ' VATOT is read for every grouping type and stored in ResiduoVA.
                NewRecord.ResiduoVA = Enumeratore.Current("VATOT")


                'Aggiungo il record creato alla struttura dati
                If StrutturaDati.ContainsKey(Chiave.Trim) Then
                    ' Existing key: append the record, which keeps the query order inside each
                    ' group.
                    StrutturaDati(Chiave.Trim).Add(NewRecord)
                Else
                    ' The first row for a key starts a new list.
                    Dim ListaTmp As New ArrayList
                    ListaTmp.Add(NewRecord)
                    StrutturaDati.Add(Chiave.Trim, ListaTmp)
                End If

            Loop

            'riempio la stuttura raggruppata
            Dim StrutturaRaggrRec As New RecordRaggruppatoCashflow
            ' Hashtable enumeration order is undefined, so groups come out in no particular order.
            ' Only the records inside each list keep the query order.
            For Each StrutturaRaggr As DictionaryEntry In StrutturaDati

                StrutturaRaggrRec = Nothing
                ' A new wrapper is created for each entry, so no two keys share one object.
                StrutturaRaggrRec = New RecordRaggruppatoCashflow

                StrutturaRaggrRec.Codice = (StrutturaRaggr.Key & "").Trim
                StrutturaRaggrRec.ListaRecord = StrutturaRaggr.Value
                ' Keys come from StrutturaDati and are already trimmed, so they are unique and
                ' this Add cannot hit a duplicate.
                StrutturaRaggruppatoCashflow.Add(StrutturaRaggrRec.Codice, StrutturaRaggrRec)

            Next

            Return StrutturaRaggruppatoCashflow

        Catch ex As Exception

            ' The caller receives Nothing, not the exception.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Riempie la lista dei record nella griglia
    ''' </summary>
    Public Function RecuperaListaRecord(CodGruppo As String, CodConto As String, BancaApp As String, TipoPeriodo As TipoPeriodo, TipoRaggr As TipoRaggr, TipoVisualizzazione As TipoVisTotale, Data As Integer, Settimana As Integer, Mese As Integer, Trimestre As TelnoVan.TelnoVan.Trimestre, Anno As Integer, DataCalc As Integer) As ArrayList

        ' This overload owns the connection: it opens it from the company connection string and
        ' closes it in Finally, even when the query fails.
        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Delegates to the full overload with no transaction.
            Dim Result As ArrayList = RecuperaListaRecord(DBData, Nothing, CodGruppo, CodConto, BancaApp, TipoPeriodo, TipoRaggr, TipoVisualizzazione, Data, Settimana, Mese, Trimestre, Anno, DataCalc)

            DBData.Close()

            Return Result

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for a caller that already holds an open connection. The caller keeps ownership, and
    ''' the query runs outside any transaction.
    ''' </summary>
    Public Function RecuperaListaRecord(ByRef DBData As Odbc.OdbcConnection, CodGruppo As String, CodConto As String, BancaApp As String, TipoPeriodo As TipoPeriodo, TipoRaggr As TipoRaggr, TipoVisualizzazione As TipoVisTotale, Data As Integer, Settimana As Integer, Mese As Integer, Trimestre As TelnoVan.TelnoVan.Trimestre, Anno As Integer, DataCalc As Integer) As ArrayList

        Try

            Dim Result As ArrayList = RecuperaListaRecord(DBData, Nothing, CodGruppo, CodConto, BancaApp, TipoPeriodo, TipoRaggr, TipoVisualizzazione, Data, Settimana, Mese, Trimestre, Anno, DataCalc)

            Return Result

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds the dt_cashflow query text, resolving banks over a second connection. It then runs
    ''' the query on DBData (inside DBDataTran when given) and turns each row into a record with
    ''' RiempiStrutturaRecordCashflow.
    ''' </summary>
    Public Function RecuperaListaRecord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodGruppo As String, CodConto As String, BancaApp As String, TipoPeriodo As TipoPeriodo, TipoRaggr As TipoRaggr, TipoVisualizzazione As TipoVisTotale, Data As Integer, Settimana As Integer, Mese As Integer, Trimestre As TelnoVan.TelnoVan.Trimestre, Anno As Integer, DataCalc As Integer) As ArrayList

        Dim DBData_b As New Odbc.OdbcConnection

        Try

            ' This second connection uses Login.DBString rather than the caller's connection and
            ' serves only the bank lookup below. It is closed before the main query runs.
            DBData_b.ConnectionString = Login.DBString
            DBData_b.Open()

            Dim StrSQL As String = "SELECT * FROM dt_cashflow "
            ' The ? is filled by the DITTA parameter added after the command is created. Rows with
            ' no company and rows of Login.Azienda both match, and rows with a non-empty STATO are
            ' excluded.
            StrSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            ' Only rows of the calculation run DataCalc are kept.
            StrSQL &= " AND DATACALC = " & DataCalc

            Select Case TipoVisualizzazione

                ' Immediato selects one side of the period. Prima is strictly before it, Colonna
                ' equals it, and Dopo is strictly after it.
                Case FunzioniCashflow.TipoVisTotale.Immediato
                    'In questo caso devo visualizzare i raggruppamenti solo se le date sono interne al periodo altrimenti devo sommare tutto
                    Select Case TipoRaggr
                        Case FunzioniCashflow.TipoRaggr.Giorno
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND DATA < " & Data
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND DATA = " & Data
                                Case FunzioniCashflow.TipoPeriodo.Dopo
                                    StrSQL &= " AND DATA > " & Data
                            End Select
                        ' Week, month and quarter compare the pair (ANNO, period) in order.
                        ' Example: Mese 3 with Prima gives ANNO < Anno OR (ANNO = Anno AND MESE <
                        ' 3), which is every earlier year plus months 1 and 2 of Anno.
                        Case FunzioniCashflow.TipoRaggr.Settimana
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND SETTIMANA < " & Settimana & "))"
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND ANNO = " & Anno & " AND SETTIMANA = " & Settimana
                                Case FunzioniCashflow.TipoPeriodo.Dopo
                                    StrSQL &= " AND (ANNO > " & Anno & " OR (ANNO = " & Anno & " AND SETTIMANA > " & Settimana & "))"
                            End Select
                        Case FunzioniCashflow.TipoRaggr.Mese
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND MESE < " & Mese & "))"
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND ANNO = " & Anno & " AND MESE = " & Mese
                                Case FunzioniCashflow.TipoPeriodo.Dopo
                                    StrSQL &= " AND (ANNO > " & Anno & " OR (ANNO = " & Anno & " AND MESE > " & Mese & "))"
                            End Select
                        Case FunzioniCashflow.TipoRaggr.Trimestre
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND TRIMESTRE < " & Trimestre & "))"
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND ANNO = " & Anno & " AND TRIMESTRE = " & Trimestre
                                Case FunzioniCashflow.TipoPeriodo.Dopo
                                    StrSQL &= " AND (ANNO > " & Anno & " OR (ANNO = " & Anno & " AND TRIMESTRE > " & Trimestre & "))"
                            End Select
                    End Select

                ' Progressivo accumulates. Colonna takes everything up to and including the
                ' period, and Prima everything strictly before it. Dopo, and any
                ' TipoVisualizzazione not handled here, adds no period filter at all.
                Case FunzioniCashflow.TipoVisTotale.Progressivo
                    'In questo caso devo visualizzare solo le date minori o uguali al periodo visualizzato
                    Select Case TipoRaggr
                        Case FunzioniCashflow.TipoRaggr.Giorno
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND DATA < " & Data
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND DATA <= " & Data
                            End Select
                        Case FunzioniCashflow.TipoRaggr.Settimana
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND SETTIMANA < " & Settimana & "))"
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND SETTIMANA <= " & Settimana & "))"
                            End Select
                        Case FunzioniCashflow.TipoRaggr.Mese
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND MESE < " & Mese & "))"
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND MESE <= " & Mese & "))"
                            End Select
                        Case FunzioniCashflow.TipoRaggr.Trimestre
                            Select Case TipoPeriodo
                                Case FunzioniCashflow.TipoPeriodo.Prima
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND TRIMESTRE < " & Trimestre & "))"
                                Case FunzioniCashflow.TipoPeriodo.Colonna
                                    StrSQL &= " AND (ANNO < " & Anno & " OR (ANNO = " & Anno & " AND TRIMESTRE <= " & Trimestre & "))"
                            End Select
                    End Select

            End Select

            ' The group filter is always added. CodGruppo must not be Nothing, or Trim throws and
            ' the method returns Nothing.
            StrSQL &= " AND CODGRUPPO = '" & Utility.ValidateString(CodGruppo.Trim, TelnoVan.TelnoVan.MatchType.EqualMatch) & "'"
            ' An empty account code means every account of the group.
            If CodConto.Trim <> "" Then StrSQL &= " AND CONTO = '" & Utility.ValidateString(CodConto.Trim, TelnoVan.TelnoVan.MatchType.EqualMatch) & "'"

            'gestione banca appoggio
            If BancaApp.Trim <> "" Then
                ' If BancaApp contains the marker (void), the match also covers every bank of the
                ' current company with a non-empty STATO, and the marker is stripped before
                ' comparing. Example: "(void)" alone becomes BANCAAPP = '' OR BANCAAPP IN the
                ' company's bank codes.
                If BancaApp.Trim.IndexOf("(void)") <> -1 Then

                    Dim ListaBanche As String = ""
                    Dim tmpStrSQL As String = "SELECT * FROM an_aziende_bank WHERE CODICEAZIENDA='" & Utility.ValidateString(Login.Azienda & "", TelnoVan.TelnoVan.MatchType.EqualMatch) & "' AND NOT (STATO IS NULL OR STATO='')"
                    Dim Enumeratore As System.Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData_b, tmpStrSQL, Nothing)
                    ' A Nothing enumerator is treated as a failed lookup and aborts the whole
                    ' method.
                    If Enumeratore Is Nothing Then Throw New Exception("er_GetIEnumerator " & tmpStrSQL)
                    Do While Enumeratore.MoveNext
                        ' Each code is escaped and followed by a comma.
                        ListaBanche &= Utility.ValidateString(Enumeratore.Current("CODICEBANCA").ToString, TelnoVan.TelnoVan.MatchType.EqualMatch) & ","
                    Loop
                    ' Drops the trailing comma. The list is later expanded into quoted IN items by
                    ' replacing each comma with ','.
                    ListaBanche = ListaBanche.TrimEnd(","c)

                    If ListaBanche.Trim <> "" Then
                        StrSQL &= " AND (BANCAAPP = '" & Utility.ValidateString(BancaApp.Trim.Replace("(void)", ""), TelnoVan.TelnoVan.MatchType.EqualMatch) & "'"
                        StrSQL &= " OR BANCAAPP IN ('" & ListaBanche.Replace(",", "','") & "'))"
                    Else
                        ' With no bank codes found, the filter falls back to plain equality.
                        StrSQL &= " AND BANCAAPP = '" & Utility.ValidateString(BancaApp.Trim.Replace("(void)", ""), TelnoVan.TelnoVan.MatchType.EqualMatch) & "'"
                    End If

                Else
                    ' Without the marker, BancaApp is matched exactly.
                    StrSQL &= " AND BANCAAPP = '" & Utility.ValidateString(BancaApp.Trim.Replace("(void)", ""), TelnoVan.TelnoVan.MatchType.EqualMatch) & "'"
                End If
            End If

            'ordine
            StrSQL &= " ORDER BY CONTO"

            ' The bank lookup is finished, so the second connection is closed before the main
            ' query.
            DBData_b.Close()

            ' Creo il comando
            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            ' Fills the single ? in the DITTA condition. ODBC parameters are positional, so this
            ' must stay the only placeholder in StrSQL.
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            ' Creo il Data Adapter
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)

            ' Creo il Data Set (tabella)
            Dim DataTable As New DataTable
            DBAdapter.Fill(DataTable)

            ' Leggo le righe della tabella
            Dim Enumeratore_b As System.Collections.IEnumerator = DataTable.Rows.GetEnumerator()

            ' loop di lettura record e carico struttura dati
            Dim StrutturaDati As New ArrayList
            Do While Enumeratore_b.MoveNext

                ' Each row becomes one entry, in ORDER BY CONTO order.
                StrutturaDati.Add(RiempiStrutturaRecordCashflow(Enumeratore_b))

            Loop

            Return StrutturaDati

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            ' Closes the second connection when a failure skipped the Close above.
            If DBData_b.State <> ConnectionState.Closed Then DBData_b.Close()

        End Try

    End Function

    ''' <summary>
    ''' Opens its own company connection, delegates, and closes the connection in Finally. Any error
    ''' gives an empty string.
    ''' </summary>
    Public Function RecuperaDataUltimaElaborazione() As String

        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Data As String = RecuperaDataUltimaElaborazione(DBData)

            DBData.Close()

            Return Data

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Runs on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaDataUltimaElaborazione(ByRef DBData As Odbc.OdbcConnection) As String

        Try

            Dim Data As String = RecuperaDataUltimaElaborazione(DBData, Nothing)

            Return Data

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the latest PWDATA among the company's rows with empty STATO, across all calculation
    ''' runs. The result is formatted yyyyMMdd, or is an empty string when there is no such date.
    ''' </summary>
    Public Function RecuperaDataUltimaElaborazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As String

        Try

            'recupero la data della elaborazione
            Dim StrSQL As String = "SELECT MAX(PWDATA) FROM dt_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Creo il comando
            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DataT As Date = Nothing
            Dim ObjData As Object = DBCommand.ExecuteScalar()
            ' MAX over no matching rows returns DBNull, which leaves DataT at Date's default
            ' value.
            If ObjData IsNot DBNull.Value Then DataT = CDate(ObjData)
            ' Comparing with Nothing compares with Date's default value, so only a real date
            ' produces text.
            If DataT > Nothing Then
                Return DataT.ToString("yyyyMMdd")
            Else
                Return ""
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Riempie la lista dei record nella griglia
    ''' </summary>
    Private Function RecuperaListaRecordTMP() As ArrayList

        Dim DBData As New Odbc.OdbcConnection

        Try

            ' Same connection handling as the public overloads: opened here from the company
            ' string and closed in Finally.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As ArrayList = RecuperaListaRecordTMP(DBData)

            DBData.Close()

            Return Result

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    Private Function RecuperaListaRecordTMP(ByRef DBData As Odbc.OdbcConnection) As ArrayList

        Try

            ' Delegates to the overload that takes a connection and a transaction, passing Nothing
            ' for the transaction.
            Dim Result As ArrayList = RecuperaListaRecordTMP(DBData, Nothing)

            Return Result

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

End Class
