' Picks the automatic additional shipping charges for an order from the an_paraspesesped rules
' table, in up to three stages: rules for the shipping customer, then rules for the invoicing
' customer, then rules for the nation refined by customer category. Each stage loads its candidate
' rows once, ordered by descending order-value threshold. It then rescans them in rounds that go
' from rules matching every given criterion to rules that leave criteria blank. The first row
' found for a charge item (VOCESPESA) wins, and the collected items are shared across stages. A
' matching row with ESCLUDILIVELLISUP set stops the search after its round, and any failure yields
' Nothing.
Imports System.Data.Odbc
Imports Ionic.Zip
Imports TelnoVan.dataManipulation
Imports TelnoVan.dateTimeManipulation
Imports TelnoVan.fileSystemManipulation
Imports TelnoVan.stringManipulation
Imports TelnoVan.logging

Partial Public Class FunzioniAnagrafiche

#Region " Spese di Spedizione "

    ''' <summary>
    ''' Calcola le spese di spedizione
    ''' </summary>
    ''' <param name="DBdata">Connessione SQL</param>
    ''' <param name="DBdataTran">Eventuale transazione SQL attiva</param>
    ''' <param name="codNazione">Codice della nazione</param>
    ''' <param name="codCategoriaClie">Categoria di appartenenza del cliente</param>
    ''' <param name="codClienteFatt">Cliente di fatturazione</param>
    ''' <param name="codClienteSpedizione">Cliente di spedizione</param>
    ''' <param name="causaleVendita">Causale di vendita</param>
    ''' <param name="Modalitapag">Modalità di pagamento</param>
    ''' <param name="ModConsegna">Modalità di consegna</param>
    ''' <param name="valOrdine">Valore dell'ordine</param>
    ''' <returns>SortedList</returns>
    Public Function CalcolaSpesaAggAuto(ByRef DBdata As OdbcConnection, _
                                        ByRef DBdataTran As OdbcTransaction, _
                                        ByVal codNazione As Integer, _
                                        ByVal codCategoriaClie As String, _
                                        ByVal codClienteFatt As String, _
                                        ByVal codClienteSpedizione As String, _
                                        ByVal causaleVendita As String, _
                                        ByVal Modalitapag As String, _
                                        ByVal ModConsegna As String, _
                                        ByVal valOrdine As Decimal) As SortedList
        ' Everything runs inside one Try. A database error, a failed conversion or the Chiave
        ' check below all land in the Catch, which returns Nothing instead of the partial list.
        ' Callers therefore have to tell Nothing (failure) apart from an empty SortedList (no rule
        ' applied).
        Try
            ' Shared by all three stages and never reset. Once a round sets it, the function
            ' returns right after that round, even if later stages would have matched further
            ' rows.
            Dim esclLivelliSup As Boolean = False
            ' Result, keyed by VOCESPESA with a SpesaSpedizione as value. Keys are only added,
            ' never replaced, so the first rule found for an item is final and later rounds or
            ' stages can only contribute new items. Being a SortedList, it enumerates by key, not
            ' in the order the items were found.
            Dim spese As New SortedList
            ' Each stage gives this variable a fresh statement with plain assignment before
            ' appending to it, so no clause carries over from one stage to the next.
            Dim selectString As String = ""

            ' se c'è il trasportatore al momento non prendo in considerazione le spese per trasportatore


            ''''''''''''''''''''''''''''''''''''''
            ' ****** NUM 1 TIPO DI FILTRO *******
            ''''''''''''''''''''''''''''''''''''''


            ' calcolo cliente spedizione

            If If(codClienteSpedizione, "").Trim <> "" Then

                ' Shipping-customer stage, entered only when the code is not blank after trimming;
                ' a Nothing code counts as blank through If(..., ""). Rows whose DITTA is NULL,
                ' empty or equal to the current company are all candidates and are read together;
                ' nothing in the query prefers a company-specific row over a shared one.
                selectString = "SELECT * FROM an_paraspesesped WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                ' Only rows with a NULL or empty STATO are read, here and in the two other stages.
                selectString += " AND (STATO IS NULL OR STATO = '')"
                ' Second ? marker. This stage looks only at rows tied to this shipping customer,
                ' whatever their CLIENTE or NAZIONE.
                selectString += " AND CLIENTESPEDIZIONE=?"
                ' The order value is written into the text rather than bound. Decimal.ToString
                ' follows the current culture, so a comma decimal separator is swapped for a dot:
                ' 1250.75 under an Italian culture gives 1250,75, then 1250.75, and the clause
                ' reads VALOREORDINE<=1250.75. Rows whose threshold exceeds the order value are
                ' left out, so each row acts as a from-this-value-up bracket.
                selectString += " AND VALOREORDINE<=" & valOrdine.ToString.Replace(",", ".")

                ' Descending thresholds make the first matching row of a round the one with the
                ' highest threshold not above the order value. Example: rows with the same pattern
                ' for one item at 0, 500 and 1000, with an order of 800, come back as 500 then 0.
                ' The 500 row is stored and the 0 row is skipped by the ContainsKey test. This
                ' ordering ranks rows only within a round, not across rounds.
                selectString += " ORDER BY VALOREORDINE DESC"

                ' With a caller transaction, the command is enlisted in it, so the read runs in
                ' the same transaction as the caller's pending work; without one, it runs directly
                ' on the connection. The transaction is used only here; the function neither
                ' commits nor rolls back.
                Dim myCommand As OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    myCommand = New OdbcCommand(selectString, DBdata)
                Else
                    myCommand = New OdbcCommand(selectString, DBdata, DBdataTran)
                End If
                ' ODBC binds ? markers by position and ignores parameter names, so the calls must
                ' follow the marker order: DITTA first, then the customer code. Appending "" turns
                ' a Nothing company into an empty string.
                myCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' Bound untrimmed: the blank test above trims, but surrounding spaces in the
                ' argument reach the query unchanged.
                myCommand.Parameters.AddWithValue("@CLIENTESPEDIZIONE", codClienteSpedizione)

                ' The adapter reads through myCommand, so the transaction choice above also
                ' governs the fill.
                Dim daOrdine As New OdbcDataAdapter(myCommand)

                Dim tbOrdine As New DataTable
                ' Fill loads every qualifying row into memory with a single query. It opens the
                ' connection if it is closed and closes it again afterwards, leaving an already
                ' open connection open. The rounds then rescan this table rather than querying
                ' again.
                daOrdine.Fill(tbOrdine)

                ' One enumerator serves all eight rounds of this stage; each round after the first
                ' calls Reset to walk the same rows again. Current is used late-bound as a
                ' DataRow, so column names are checked only at run time, and a missing column
                ' fails into the Catch.
                Dim iEnum As IEnumerator = tbOrdine.Rows.GetEnumerator

                ' prima controllo la causale di vendita e la modalità di pagamento 
                ' e se coincidono ai parametri inseriti

                '
                ' ******* ROUND 1 *******
                ' con causale / con pagamento / con modalità consegna
                '
                While iEnum.MoveNext()
                    ' Round 1 needs all three columns equal to the arguments. Each column is
                    ' trimmed after & "" turns a NULL into an empty string, while the argument is
                    ' compared as passed. A Nothing argument compares equal to an empty string in
                    ' Visual Basic. So a Nothing or empty argument makes this round and its
                    ' blank-column counterpart match the same rows.
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                ' Keeps the first row per charge item. Example: rows for item X at
                                ' thresholds 300 and 100 both match round 1 for an order of 400.
                                ' The 300 row is read first and stored, and the 100 row fails this
                                ' test.
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    ' Receives the enumerator while it is positioned on the
                                    ' matching row, before the loop advances it.
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    ' A built item whose Chiave is zero or negative is rejected by
                                    ' throwing er_SpeseAgg_ followed by the row's CHIAVE. The
                                    ' Catch turns this into a Nothing result, so one bad rule
                                    ' discards every charge gathered so far, including those from
                                    ' earlier stages.
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    ' Keyed by the raw VOCESPESA value of the row, the same value
                                    ' the ContainsKey test used.
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                ' Any row that matches this round with the flag set ends the
                                ' search after the round, including rows whose charge item was
                                ' already taken and was skipped above. A later matching row
                                ' without the flag does not clear it. For example, an order of 800
                                ' matches two rows: one at 500 with the flag set and one at 0
                                ' without it. The search still ends after this round. A NULL in
                                ' ESCLUDILIVELLISUP cannot be converted to Boolean. Unless the
                                ' flag is already set, it throws, and the whole call ends in the
                                ' Catch, returning Nothing.
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                ' Ends the call as soon as the round just finished met a flagged row; the less
                ' specific rounds and the later stages are not consulted. Without this test, the
                ' next round would add its own charge items to the list.
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 2 *******
                ' con causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' Round 2 accepts only rows with a blank MODCONSEGNA, which act as a wildcard for
                ' delivery mode. A row whose MODCONSEGNA is non-blank and differs from the
                ' argument matches no round of this stage, so it is never used for this order.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    ' Reached only after ContainsKey returned False, so no later
                                    ' round can overwrite an item, and SortedList.Add, which
                                    ' throws on a duplicate key, never sees one.
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                ' A flagged row that matches only in this round stops the search
                                ' after the round, even though round 1 found nothing flagged.
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                ' Items found in rounds 1 and 2 are returned together when this round met a
                ' flagged row.
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 3 *******
                ' con causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' Round 3 keeps the causale and delivery mode but accepts a blank payment mode.
                ' Because it comes after round 2, an exact payment match outranks an exact
                ' delivery match. Example: with arguments V1, P1, C1, a row (V1, P1, blank) for
                ' item X is taken in round 2. A row (V1, blank, C1) for X is skipped here because
                ' X is already present.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            ' Delivery mode is still matched exactly even though payment is blank;
                            ' a blank column only ever widens the match for its own criterion.
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 4 *******
                ' con causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' Round 4 is the last with an exact causale: both payment and delivery mode must
                ' be blank. Thresholds do not compete across rounds. With an order of 800, a round
                ' 1 row at 0 for item X beats a round 4 row at 500 for X, because round 1 runs
                ' first.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 5 *******
                ' senza causale / con pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' Round 5 starts the second half, where CAUSALEVENDITA must be blank. Every round
                ' with an exact causale has already run, so the causale weighs more than payment
                ' or delivery mode. A row that is exact on payment and delivery but has a blank
                ' causale yields to any row with the exact causale.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 6 *******
                ' senza causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 7 *******
                ' senza causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' Round 7 is the only round of this stage that ignores both causale and payment
                ' while still requiring the exact delivery mode.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 8 *******
                ' senza causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' Round 8 takes the customer's catch-all rows, with causale, payment and delivery
                ' mode all blank. Any such row for this shipping customer applies whatever the
                ' arguments are.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                ' If round 8 also met no flagged row, control leaves this stage with the items
                ' found so far. It continues to the invoicing-customer stage, or to the nation
                ' stage if that code is blank.
                If esclLivelliSup Then
                    Return spese
                End If

            End If


            ' Invoicing-customer stage, entered when the code is not blank after trimming and no
            ' flagged row stopped the shipping stage. Both codes are tested independently, so this
            ' stage can run after the shipping stage in the same call.
            If If(codClienteFatt, "").Trim <> "" Then


                ''''''''''''''''''''''''''''''''''''''
                ' ****** NUM 1 TIPO DI FILTRO *******
                ''''''''''''''''''''''''''''''''''''''


                ' calcolo clienteFatt
                selectString = "SELECT * FROM an_paraspesesped WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                ' Same company and STATO filters as the shipping stage; only the customer column
                ' differs.
                selectString += " AND (STATO IS NULL OR STATO = '')"
                ' Matches the CLIENTE column against the invoicing customer; the CLIENTESPEDIZIONE
                ' and NAZIONE of these rows are not examined.
                selectString += " AND CLIENTE=?"
                ' Same culture-dependent formatting as in the shipping stage: an order of 99.9
                ' reaches the query as 99.9 whether the current culture writes 99,9 or 99.9.
                selectString += " AND VALOREORDINE<=" & valOrdine.ToString.Replace(",", ".")

                ' Descending order again lets the first matching row per item carry the highest
                ' applicable threshold.
                selectString += " ORDER BY VALOREORDINE DESC"

                ' Enlisted in the caller's transaction when one is given, as in the first stage.
                Dim myCommand As OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    myCommand = New OdbcCommand(selectString, DBdata)
                Else
                    myCommand = New OdbcCommand(selectString, DBdata, DBdataTran)
                End If
                ' Positional binding again: DITTA must be added before CLIENTE to match the marker
                ' order.
                myCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' Passed untrimmed, like the shipping code in the first stage.
                myCommand.Parameters.AddWithValue("@CLIENTE", codClienteFatt)

                Dim daOrdine As New OdbcDataAdapter(myCommand)

                Dim tbOrdine As New DataTable
                ' A separate table for this stage; the shipping stage's rows are not reused.
                daOrdine.Fill(tbOrdine)

                ' Fresh enumerator over this stage's table, reset before each round after the
                ' first.
                Dim iEnum As IEnumerator = tbOrdine.Rows.GetEnumerator

                '
                ' ******* ROUND 1 *******
                ' con causale / con pagamento / con modalità consegna
                '
                While iEnum.MoveNext()
                    ' The eight rounds repeat the shipping stage's ladder in the same order. A
                    ' rule for the invoicing customer is therefore ranked by causale, then payment
                    ' mode, then delivery mode, exactly as there.
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        ' Arguments are compared untrimmed against trimmed columns here too. A
                        ' causale argument with trailing spaces matches no non-blank row in either
                        ' customer stage.
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                ' A charge item already taken from the shipping customer's rows
                                ' keeps that rule, and the invoicing customer's row for the same
                                ' item is ignored. Shipping rules therefore take precedence item
                                ' by item.
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                ' The flag carried over from the shipping stage is always false at
                                ' this point, since a true one would already have returned.
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                ' Returns the combined shipping and invoicing items when this round met a flagged
                ' row.
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 2 *******
                ' con causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 3 *******
                ' con causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' As in the shipping stage, a non-blank column that differs from its argument
                ' excludes the row from every round, so only blank columns widen the match.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 4 *******
                ' con causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 5 *******
                ' senza causale / con pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' From this round on, CAUSALEVENDITA must be blank; rows with a different
                ' non-blank causale are never reached.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 6 *******
                ' senza causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 7 *******
                ' senza causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 8 *******
                ' senza causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' Catch-all rows for the invoicing customer, reached only when no earlier round of
                ' either customer stage met a flagged row.
                While iEnum.MoveNext()
                    If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                        If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                            If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                    Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                    If spesa.Chiave <= 0 Then
                                        Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                    End If
                                    spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                End If
                                esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                            End If
                        End If
                    End If
                End While
                ' Without a flag, the list passes on to the nation stage with the items from both
                ' customer stages.
                If esclLivelliSup Then
                    Return spese
                End If
            End If



            ' Nation stage, entered only for a positive nation code. With zero or a negative code
            ' it is skipped, and the items from the customer stages, possibly none, are returned.
            ' When both customer codes are blank and the code is 0, no query runs and an empty
            ' list comes back.
            If codNazione > 0 Then

                ''''''''''''''''''''''''''''''''''''''
                ' ****** NUM 1 TIPO DI FILTRO *******
                ''''''''''''''''''''''''''''''''''''''

                ' calcolo nazione / categoria Cliente
                selectString = "SELECT * FROM an_paraspesesped WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                selectString += " AND (STATO IS NULL OR STATO = '')"
                ' The integer nation code is concatenated directly. It is positive here and has no
                ' decimal part, so no separator handling is needed.
                selectString += " AND NAZIONE=" & codNazione
                ' Same culture-dependent formatting of the order value as in the customer stages.
                selectString += " AND VALOREORDINE<=" & valOrdine.ToString.Replace(",", ".")
                ' Keeps only rows tied to neither an invoicing customer nor a shipping customer.
                ' A NULL or empty value in either column counts as not tied.
                selectString += " AND (CLIENTE IS NULL OR CLIENTE='') AND (CLIENTESPEDIZIONE IS NULL OR CLIENTESPEDIZIONE='')"

                ' Descending thresholds again decide between rows that share the same category,
                ' causale, payment and delivery pattern.
                selectString += " ORDER BY VALOREORDINE DESC"

                Dim myCommand As OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    myCommand = New OdbcCommand(selectString, DBdata)
                Else
                    myCommand = New OdbcCommand(selectString, DBdata, DBdataTran)
                End If
                ' Only one ? marker remains, because the nation is written into the text, so DITTA
                ' is the sole parameter.
                myCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

                Dim daOrdine As New OdbcDataAdapter(myCommand)

                Dim tbOrdine As New DataTable
                ' Loads the nation's generic rows once; the sixteen rounds below rescan them.
                daOrdine.Fill(tbOrdine)

                ' Reused with Reset by all sixteen rounds of this stage.
                Dim iEnum As IEnumerator = tbOrdine.Rows.GetEnumerator

                '
                ' ******* ROUND 1 *******
                ' con categoria / con causale / con pagamento / con modalità consegna
                '
                While iEnum.MoveNext()
                    ' Adds CATEGORIAAPPARTENENZA as a fourth criterion, checked before the others.
                    ' Rounds 1 to 8 require the exact customer category and rounds 9 to 16 a blank
                    ' one. Each half runs the same causale, payment and delivery ladder, so
                    ' category outranks causale. A Nothing category argument compares equal to a
                    ' blank column.
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    ' Items already gathered by either customer stage are kept;
                                    ' nation rules only fill in items not yet present.
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        ' Customer-stage keys are never replaced, so a nation rule
                                        ' cannot override a customer-specific one for the same
                                        ' item.
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    ' A flagged nation row stops the search at the end of this
                                    ' round, as in the customer stages.
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                ' A flagged row with the exact category and all three exact criteria stops here,
                ' before any looser nation rule is read.
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 2 *******
                ' con categoria / con causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 3 *******
                ' con categoria / con causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 4 *******
                ' con categoria / con causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 5 *******
                ' con categoria / senza causale / con pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' Still with the exact category, the causale becomes blank from this round on.
                ' Within each causale level, payment is relaxed before delivery, as in the
                ' customer stages.
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                ' Each return test sits after a complete round. A flagged row found midway still
                ' lets the rest of that round add its items before the call ends.
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 6 *******
                ' con categoria / senza causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' The row's threshold still competes only with other rows of this same round.
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 7 *******
                ' con categoria / senza causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 8 *******
                ' con categoria / senza causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' Most general rule for the exact category: only the category must match.
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = codCategoriaClie Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                ' After this return test, only rows with a blank category are considered, so every
                ' category-specific rule has already been read.
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 9 *******
                ' senza categoria / con causale / con pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' Round 9 restarts the ladder for rows with a blank category, which apply to every
                ' customer category. Example: with category A, if the rows for A define only item
                ' X, blank-category rows can still add item Y, while their own X row is skipped.
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 10 *******
                ' senza categoria / con causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' Blank-category rows that are exact on causale and payment still come after every
                ' exact-category round, including round 8, whose rows have all three other
                ' criteria blank.
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 11 *******
                ' senza categoria / con causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 12 *******
                ' senza categoria / con causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = causaleVendita Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 13 *******
                ' senza categoria / senza causale / con pagamento / con modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 14 *******
                ' senza categoria / senza causale / con pagamento / senza modalità consegna
                '
                iEnum.Reset()
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = Modalitapag Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 15 *******
                ' senza categoria / senza causale / senza pagamento / con modalità consegna
                '
                iEnum.Reset()
                ' Only delivery mode remains as a criterion here. A row with a non-blank category,
                ' causale or payment mode that differs from the arguments never reaches any round
                ' of this stage.
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = ModConsegna Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                If esclLivelliSup Then
                    Return spese
                End If

                '
                ' ******* ROUND 16 *******
                ' senza categoria / senza causale / senza pagamento / senza modalità consegna
                '
                iEnum.Reset()
                ' Round 16 reads the nation's default rows, with category, causale, payment and
                ' delivery mode all blank; they fill any item still missing.
                While iEnum.MoveNext()
                    If (iEnum.Current("CATEGORIAAPPARTENENZA") & "").trim = "" Then
                        If (iEnum.Current("CAUSALEVENDITA") & "").trim = "" Then
                            If (iEnum.Current("MODALITAPAGAMENTO") & "").trim = "" Then
                                If (iEnum.Current("MODCONSEGNA") & "").trim = "" Then
                                    If Not spese.ContainsKey(iEnum.Current("VOCESPESA")) Then
                                        Dim spesa As SpesaSpedizione = RiempiStrutturaSpesaSpedizione(iEnum)
                                        If spesa.Chiave <= 0 Then
                                            Throw New Exception("er_SpeseAgg_" & iEnum.Current("CHIAVE"))
                                        End If
                                        spese.Add(iEnum.Current("VOCESPESA"), spesa)
                                    End If
                                    esclLivelliSup = esclLivelliSup OrElse CBool(iEnum.Current("ESCLUDILIVELLISUP"))
                                End If
                            End If
                        End If
                    End If
                End While
                ' Returns after the last round only if it met a flagged row; otherwise control
                ' reaches the shared return below with the same list.
                If esclLivelliSup Then
                    Return spese
                End If

            End If

            ' Reached when no round met a flagged row or no stage ran. The list holds every item
            ' gathered and is empty when no rule applied.
            Return spese
        Catch ex As Exception
            ' The exception is passed to Utility.LogRecord with Login.Utente; the caller never
            ' sees it, only the Nothing below.
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure; partial results collected before the error are dropped.
            Return Nothing
        End Try

    End Function

#End Region

End Class
