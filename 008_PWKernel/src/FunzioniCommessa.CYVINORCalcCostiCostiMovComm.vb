' Builds a per-session job cost report in cyvinor_tm_comm_report from warehouse movements, order
' rows, supplier invoice rows and job adjustments. The public function first splits the requested
' jobs into those that have an adjustment record dated 20101231 and the rest. The rest have their
' movements turned into report rows by causale. Adjusted jobs get one row per adjustment plus,
' when the period reaches past that value, their movements from 20110101 onward. Each movement
' pass is followed by a lookup of zero-priced movements whose order rows carry an invoiced value,
' which adds 'V' rows that split that value among the order's jobs. Every statement binds its
' values through two private helpers that append positional ODBC parameters, so the order of
' helper calls must match the order of the ? markers in the SQL text.
Imports TelnoVan.Utility
Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' Fills cyvinor_tm_comm_report with the cost rows of the jobs in ElencoCommesse, keyed by
    ''' USERINUSE = Login.SessionID. ElencoCommesse and CausaliAccettate are comma-separated lists.
    ''' dataInizio and dataFine are yyyyMMdd integers, and 0 leaves that bound open. Returns False
    ''' after logging if any step raises.
    ''' </summary>
    Public Function CYVINOR_CalcCosti_CostiMovComm(ByRef DBdata As Odbc.OdbcConnection, ByVal ElencoCommesse As String, ByVal CausaliAccettate As String, ByVal dataInizio As Integer, ByVal dataFine As Integer) As Boolean
        Dim sqlDammi As String
        ' dbCommand, dbDA and dbTable are reassigned for each query and each insert, so every
        ' block finishes reading its table before the next block replaces these variables.
        Dim dbCommand As Odbc.OdbcCommand
        Dim dbDA As Odbc.OdbcDataAdapter
        Dim dbTable As DataTable

        Try
            ' Both helpers are built on the same Login as this class. Inside the loops they fetch
            ' products, single warehouse movements, and the movements that point back to a given
            ' movement key.
            Dim myFunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim myFunzioniProdotti As New FunzioniProdotti(Login)

            ' Collects the requested jobs that have a 20101231 adjustment record. These jobs are
            ' kept out of the main movement pass and are reported only through their adjustment
            ' rows and their movements from 20110101 onward.
            Dim stringaCommesseFatturate As String = ""

            ' A fresh command is needed here because SegnapostiElenco adds its parameters to this
            ' exact command. A reused command would still carry the parameters of an earlier
            ' statement and shift every position.
            dbCommand = New Odbc.OdbcCommand("", DBdata)
            ' SegnapostiElenco turns "C1,C2" into "?,?" and binds C1 and C2 in that order. The
            ' fixed DATA value is written as a literal and adds no parameter.
            sqlDammi = "SELECT DISTINCT COMMESSA FROM dt_commes_rett WHERE DATA=20101231 AND COMMESSA IN (" & SegnapostiElenco(dbCommand, ElencoCommesse) & ") "
            dbCommand.CommandText = sqlDammi
            dbDA = New Odbc.OdbcDataAdapter(dbCommand)
            dbTable = New DataTable()
            dbDA.Fill(dbTable)
            Dim dbEnumeratore As IEnumerator (Of DataRow) = dbTable.Rows.GetEnumerator()
            While (dbEnumeratore.MoveNext() = True)
                ' Builds a list such as "C1,C2,". The trailing comma is removed just below, so the
                ' result can be passed back to SegnapostiElenco.
                stringaCommesseFatturate = stringaCommesseFatturate & dbEnumeratore.Current("COMMESSA") & ","
            End While
            ' When no job has an adjustment, the list stays empty. SegnapostiElenco then still
            ' emits one placeholder bound to "". NOT IN ('') therefore leaves the main query
            ' valid, and the adjustment query below matches only jobs whose code is blank.
            If stringaCommesseFatturate.EndsWith(",") Then stringaCommesseFatturate = stringaCommesseFatturate.TrimEnd(",")

            dbCommand = New Odbc.OdbcCommand("", DBdata)
            ' Main pass: this reads the movements of the current company, or of a blank or null
            ' company, that have a blank or null state. Only movements of the requested jobs are
            ' read.
            sqlDammi = "SELECT * FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CODICECOMMESSA IN (" & SegnapostiElenco(dbCommand, ElencoCommesse) & ") "
            ' Parameters are appended in the same order as the text is built: requested jobs
            ' first, then adjusted jobs, then accepted causali. Moving any of these three clauses
            ' without moving its SegnapostiElenco call would bind values to the wrong list.
            sqlDammi = sqlDammi & "AND CODICECOMMESSA NOT IN (" & SegnapostiElenco(dbCommand, stringaCommesseFatturate) & ")"
            sqlDammi = sqlDammi & " AND CAUSALE IN (" & SegnapostiElenco(dbCommand, CausaliAccettate.ToString) & ")"
            ' Date bounds are concatenated as integer literals rather than parameters, so they do
            ' not disturb parameter positions. For example, dataInizio 20150101 with dataFine 0
            ' adds only "AND DATA >=20150101".
            If dataInizio > 0 Then sqlDammi = sqlDammi & " AND DATA >=" & dataInizio
            If dataFine > 0 Then sqlDammi = sqlDammi & " AND DATA <=" & dataFine
            ' This ordering only decides the order in which report rows are inserted. Each
            ' movement still produces its own rows.
            sqlDammi = sqlDammi & " ORDER BY VOCEDICOSTO"
            dbCommand.CommandText = sqlDammi
            dbDA = New Odbc.OdbcDataAdapter(dbCommand)
            dbTable = New DataTable()
            dbDA.Fill(dbTable)

            ' Each movement becomes zero, one or several report rows, depending on CAUSALE.
            ' PC/PM/PP, CC/CS, CM and RC each have their own branch, and every other causale goes
            ' through the linked-movement lookup in the last branch.
            dbEnumeratore = dbTable.Rows.GetEnumerator()
            While (dbEnumeratore.MoveNext() = True)

                Dim prodottoRiga As FunzioniProdotti.Prodotto
                ' The product is fetched once per movement. It supplies the description, the
                ' characteristics text, and the fallback cost code used when the job detail row
                ' has no full code.
                prodottoRiga = myFunzioniProdotti.PrelevaProdotto(DBdata, dbEnumeratore.Current("PRODOTTO"), False, False)

                ' Non-empty fields are each followed by a dash, and the trailing dash is kept. For
                ' example, CodiceCommerciale "X1", Marca "" and Dimensioni "10x20" give
                ' "X1-10x20-".
                Dim caratteristiche As String = ""
                If prodottoRiga.CodiceCommerciale & "" <> "" Then
                    caratteristiche = caratteristiche & prodottoRiga.CodiceCommerciale & "-"
                End If
                If prodottoRiga.Marca & "" <> "" Then
                    caratteristiche = caratteristiche & prodottoRiga.Marca & "-"
                End If
                If prodottoRiga.Dimensioni & "" <> "" Then
                    caratteristiche = caratteristiche & prodottoRiga.Dimensioni & "-"
                End If

                ' These causali are written as negative cost: SEGNO is '-' and the quantity is
                ' negated. The order fields come from the movement itself.
                If dbEnumeratore.Current("CAUSALE") = "PC" OrElse dbEnumeratore.Current("CAUSALE") = "PM" OrElse dbEnumeratore.Current("CAUSALE") = "PP" Then
                    Dim NumeroOrdine As String = dbEnumeratore.Current("NUMEROORDINE") & ""
                    Dim TipoOrdine As String = dbEnumeratore.Current("TIPOORDINE") & ""
                    Dim DataOrdine As String = dbEnumeratore.Current("DATAORDINE") & ""

                    ' A PC row gets a temporary order number built from its own key, for example
                    ' CHIAVE 4711 becomes "CONTOLAVORO-4711". The fix-up step after this loop
                    ' searches for exactly that prefix and replaces it with the real order data.
                    If dbEnumeratore.Current("CAUSALE") = "PC" Then
                        NumeroOrdine = "CONTOLAVORO-" & dbEnumeratore.Current("CHIAVE")
                    End If


                    ' This cost code pattern repeats in every branch. The job detail row's full
                    ' code wins when it is present; otherwise the product code is used.
                    Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                    Dim codicecosto As String = ""
                    If dettaglioriga.CodiceCompleto & "" <> "" Then
                        codicecosto = dettaglioriga.CodiceCompleto
                    Else
                        codicecosto = prodottoRiga.Codice
                    End If


                    ' INUSE is 0, and USERINUSE holds the session id, which is how the later
                    ' UPDATE and any reader find this run's rows. PRGINUSE, PWUTENTE and
                    ' PWPROGRAMMA are left blank, and TIPORIGA 'O' marks a movement row.
                    sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                    sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "-" & "',?,"
                    ' Description and characteristics are inlined after Utility.ValidateString
                    ' rather than bound. Quantity is negated before formatting, so QUANTITA 5 is
                    ' stored as -5. Replacing the comma makes a culture-formatted value such as
                    ' 12,5 appear in the SQL as 12.5.
                    sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "','" & Utility.ValidateString(caratteristiche, TelnoVan.TelnoVan.MatchType.SqlString) & "'," & Decimal.Parse(-dbEnumeratore.Current("QUANTITA")).ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','false',?,?,?,'',0)"
                    ' Six values fill the six markers in order: cost item to CODICESPESA, job to
                    ' COMMESSA, cost code to PRODOTTO, then TIPOORDINE, NUMEROORDINE and
                    ' DATAORDINE.
                    dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto, TipoOrdine, NumeroOrdine, DataOrdine)
                    dbCommand.ExecuteNonQuery()
                ElseIf dbEnumeratore.Current("CAUSALE") = "CC" OrElse dbEnumeratore.Current("CAUSALE") = "CS" Then
                    'CC = costi commessa
                    'CS = storno costi impropri
                    If dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE").ToString = "" Then
                        'devo riportare l'origine dei costi se prelevati da Prelevamento Materiali ecc....
                        'al momento però questo è una consuntivazione di costi inseriti troppo avanti nel tempo...e chi li ha inseriti aveva
                        'ancora un bug nella procedura e forse non ha modificato i dati. Per tanto per convenzione viene ricaricata come costo
                        Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                        ' This branch writes a row only when the movement has no origin key.
                        ' DBNull.ToString returns "", so a null key counts as empty. CC/CS
                        ' movements that do have an origin key add nothing here.
                        Dim codicecosto As String = ""
                        If dettaglioriga.CodiceCompleto & "" <> "" Then
                            codicecosto = dettaglioriga.CodiceCompleto
                        Else
                            codicecosto = prodottoRiga.Codice
                        End If

                        ' Unlike the PC/PM/PP branch, these rows keep their sign '+' and their
                        ' quantity unchanged.
                        sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                        sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                        ' DATAORDINE is concatenated directly as a number, while the order type
                        ' and number are bound. This leaves five markers for the five values
                        ' below.
                        sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "','" & Utility.ValidateString(caratteristiche, TelnoVan.TelnoVan.MatchType.SqlString) & "'," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",'',0)"
                        dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto, dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "")
                        dbCommand.ExecuteNonQuery()
                    End If
                ElseIf dbEnumeratore.Current("CAUSALE") = "CM" Then
                    'CM preleva Materiali c/commessa
                    Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                    ' CM movements take their order data from their own fields. When they have no
                    ' order number, the data comes from the origin movement instead.
                    Dim codicecosto As String = ""

                    Dim TipoOrdine As String = CStr(dbEnumeratore.Current("TIPOORDINE") & "").trim
                    Dim NumeroOrdine As String = CStr(dbEnumeratore.Current("NUMEROORDINE") & "").trim
                    ' CInt on the trimmed text turns DATAORDINE into an integer. An empty or
                    ' non-numeric value raises here, which ends in the Catch block with a False
                    ' result.
                    Dim DataOrdine As Integer = CInt((dbEnumeratore.Current("DATAORDINE") & "").trim)


                    ' The origin is consulted only when both conditions hold: the movement's own
                    ' order number is blank, and an origin key exists.
                    If (NumeroOrdine & "").Trim = "" AndAlso dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE").ToString <> "" Then
                        Dim rigoMovimento As FunzioniMagazzino.MovimentoMagazzino = myFunzioniMagazzino.RecuperaMovimentoMagazzino(DBdata, dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE"))
                        ' A key of 0 or less from RecuperaMovimentoMagazzino is treated as "not
                        ' found". The thrown message carries the origin key, and the whole run
                        ' ends as False.
                        If rigoMovimento.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino_" & dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE"))

                        If (rigoMovimento.NumeroOrdine & "").Trim <> "" Then
                            '21/10/2017: non solo devo modificare le righe che riportano a moviementi senza ordine ma anche le righe che puntano su prelievi frazionati di un movimento che ha ordine....
                            TipoOrdine = rigoMovimento.TipoOrdine
                            ' All three order fields are replaced together, and only when the
                            ' origin has an order number. The row therefore never mixes one
                            ' order's number with another order's date.
                            NumeroOrdine = rigoMovimento.NumeroOrdine
                            DataOrdine = rigoMovimento.DataOrdine
                        End If
                    End If


                    If dettaglioriga.CodiceCompleto & "" <> "" Then
                        codicecosto = dettaglioriga.CodiceCompleto
                    Else
                        codicecosto = prodottoRiga.Codice
                    End If

                    sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                    sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                    ' DataOrdine here may be the value copied from the origin movement, not the
                    ' value from this row.
                    sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "','" & Utility.ValidateString(caratteristiche, TelnoVan.TelnoVan.MatchType.SqlString) & "'," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','false',?,?," & DataOrdine & ",'',0)"
                    ' There are five bound values, because DATAORDINE was inlined just above.
                    dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto, TipoOrdine, NumeroOrdine)
                    dbCommand.ExecuteNonQuery()

                ElseIf dbEnumeratore.Current("CAUSALE") = "RC" Then
                    'RC riconsegna materiali su commessa: ricarico i costi in modo da contro bilanciare con lo storno
                    Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                    ' RC rows are added with a positive sign, so they offset the stored reversal
                    ' of the same material.
                    Dim codicecosto As String = ""
                    If dettaglioriga.CodiceCompleto & "" <> "" Then
                        codicecosto = dettaglioriga.CodiceCompleto
                    Else
                        codicecosto = prodottoRiga.Codice
                    End If

                    sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                    sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                    ' RIDISTRIBUZIONE is 'true', and the order fields are fixed as '' / '' / 0.
                    ' Only three markers remain: cost item, job and cost code.
                    sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "','" & Utility.ValidateString(caratteristiche, TelnoVan.TelnoVan.MatchType.SqlString) & "'," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','true','','',0,'',0)"
                    dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto)
                    dbCommand.ExecuteNonQuery()

                Else
                    'movimento di carico da CT,CM che devono essere sostituiti da CC 

                    Dim listaVCAR As ArrayList = myFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, dbEnumeratore.Current("CHIAVE"))


                    ' For any other causale, the movements whose origin key equals this movement's
                    ' CHIAVE replace it in the report. There is one row per linked movement inside
                    ' the date range. If no movement is linked, the movement itself is written as
                    ' a reservation.
                    If listaVCAR.Count > 0 Then
                        Dim enumeratoreVCAR As IEnumerator = listaVCAR.GetEnumerator
                        While enumeratoreVCAR.MoveNext
                            Dim rigoMovimentoVCAR As FunzioniMagazzino.MovimentoMagazzino = enumeratoreVCAR.Current
                            ' Linked movements outside the requested range are skipped. Each bound
                            ' applies only when Utility.IsDate accepts the text of that integer.
                            If (Utility.IsDate(CStr(dataInizio)) AndAlso rigoMovimentoVCAR.Data < Integer.Parse(dataInizio)) OrElse (Utility.IsDate(CStr(dataFine)) AndAlso rigoMovimentoVCAR.Data > Integer.Parse(dataFine)) Then Continue While


                            ' The job detail row is taken from the linked movement, so the cost
                            ' code can differ from the parent movement's detail row.
                            Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, rigoMovimentoVCAR.ChiaveDettaglioRigaCommessa)
                            Dim codicecosto As String = ""
                            If dettaglioriga.CodiceCompleto & "" <> "" Then
                                codicecosto = dettaglioriga.CodiceCompleto
                            Else
                                codicecosto = prodottoRiga.Codice
                            End If

                            sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                            sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                            ' Quantity and price come from the linked movement. Date, cost item
                            ' and order data still come from the parent movement.
                            sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "','" & Utility.ValidateString(caratteristiche, TelnoVan.TelnoVan.MatchType.SqlString) & "'," & rigoMovimentoVCAR.Quantita.ToString.Replace(",", ".") & "," & rigoMovimentoVCAR.Prezzo.ToString.Replace(",", ".") & ",'false','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",'',0)"
                            ' The job written is the linked movement's job, which can differ from
                            ' the parent movement's job.
                            dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", rigoMovimentoVCAR.CodiceCommessa & "", codicecosto, dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "")
                            dbCommand.ExecuteNonQuery()
                        End While
                    Else
                        ' With no linked movements, PRENOTAZIONE is 'true'. The product code is
                        ' used directly, without consulting the job detail row.
                        sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                        sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                        sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "','" & Utility.ValidateString(caratteristiche, TelnoVan.TelnoVan.MatchType.SqlString) & "'," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'true','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",'',0)"
                        dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", prodottoRiga.Codice & "", dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "")
                        dbCommand.ExecuteNonQuery()
                    End If
                End If
            End While

            'scrivo i costi eventualmente riconvertiti in CC da cT e CM
            'memorizzati su causale VCAR
            sqlDammi = "SELECT NUMEROORDINE FROM cyvinor_tm_comm_report WHERE USERINUSE='" & Login.SessionID & "' AND NUMEROORDINE like 'CONTOLAVORO-%'"
            dbCommand = New Odbc.OdbcCommand(sqlDammi, DBdata)
            dbDA = New Odbc.OdbcDataAdapter(dbCommand)
            dbTable = New DataTable()
            dbDA.Fill(dbTable)
            dbEnumeratore = dbTable.Rows.GetEnumerator()
            Dim identificativi As String = ""
            While (dbEnumeratore.MoveNext())
                ' Strips the prefix back to the key. For example, "CONTOLAVORO-4711" contributes
                ' "4711," to the list.
                identificativi = identificativi & dbEnumeratore.Current("NUMEROORDINE").ToString.Replace("CONTOLAVORO-", "") & ","
            End While
            If identificativi.EndsWith(",") Then identificativi = identificativi.TrimEnd(","c)

            ' When no PC row was written, the list is empty and the lookup is skipped.
            If identificativi <> "" Then
                dbCommand = New Odbc.OdbcCommand("", DBdata)
                ' Finds the movements whose origin is one of those keys. Their order number and
                ' order date replace the placeholder.
                sqlDammi = "SELECT CHIAVEMOVIMENTOORIGINE,NUMEROORDINE,DATAORDINE FROM dt_maga_mov WHERE CHIAVEMOVIMENTOORIGINE IN (" & SegnapostiElenco(dbCommand, identificativi) & ")"
                dbCommand.CommandText = sqlDammi
                dbDA = New Odbc.OdbcDataAdapter(dbCommand)
                dbTable = New DataTable()
                dbDA.Fill(dbTable)
                dbEnumeratore = dbTable.Rows.GetEnumerator()

                While (dbEnumeratore.MoveNext() = True)
                    ' Each matching origin movement rewrites the placeholder rows to TIPOORDINE
                    ' 'T' with its own order number and date. After the first update, a second
                    ' movement with the same origin no longer matches, because NUMEROORDINE has
                    ' already changed.
                    sqlDammi = "UPDATE cyvinor_tm_comm_report SET TIPOORDINE='T',NUMEROORDINE=?,DATAORDINE=" & dbEnumeratore.Current("DATAORDINE") & " WHERE USERINUSE='" & Login.SessionID & "' AND NUMEROORDINE = ?"
                    dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("NUMEROORDINE") & "", "CONTOLAVORO-" & dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE"))
                    dbCommand.ExecuteNonQuery()
                End While

            End If

            'devo aggiungere le righe che si riferiscono a fatture con il medesimo numeroordine ma di anni successivi....senza importo coste (Novembre 2018)
            dbCommand = New Odbc.OdbcCommand("", DBdata)
            ' Second step of the main pass: this finds each distinct order referenced by movements
            ' with the same filters as the main query. The parameters are again bound in the order
            ' requested jobs, adjusted jobs, causali.
            sqlDammi = "SELECT DISTINCT TIPOORDINE,NUMEROORDINE,DATAORDINE FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CODICECOMMESSA IN (" & SegnapostiElenco(dbCommand, ElencoCommesse) & ") "
            sqlDammi = sqlDammi & " AND CODICECOMMESSA NOT IN (" & SegnapostiElenco(dbCommand, stringaCommesseFatturate) & ")"
            sqlDammi = sqlDammi & " AND CAUSALE IN (" & SegnapostiElenco(dbCommand, CausaliAccettate.ToString) & ")"
            If dataInizio > 0 Then sqlDammi = sqlDammi & " AND DATA >=" & dataInizio
            If dataFine > 0 Then sqlDammi = sqlDammi & " AND DATA <=" & dataFine
            ' Only zero-priced movements that carry an order number are considered here. Their
            ' cost is rebuilt from the invoiced value of the order rows.
            sqlDammi = sqlDammi & " AND PREZZO =0 AND NUMEROORDINE<>''"
            sqlDammi = sqlDammi & " ORDER BY DATAORDINE,NUMEROORDINE "
            dbCommand.CommandText = sqlDammi
            dbDA = New Odbc.OdbcDataAdapter(dbCommand)
            dbTable = New DataTable()
            dbDA.Fill(dbTable)
            dbEnumeratore = dbTable.Rows.GetEnumerator()
            While (dbEnumeratore.MoveNext() = True)
                sqlDammi = "SELECT * FROM "
                ' TIPOORDINE 'A' reads purchase order rows from dt_ordacq_rows, and 'C' reads
                ' dt_ordter_rows.
                If dbEnumeratore.Current("TIPOORDINE") = "A" Then
                    sqlDammi = sqlDammi & "dt_ordacq_rows"
                ElseIf dbEnumeratore.Current("TIPOORDINE") = "C" Then
                    sqlDammi = sqlDammi & "dt_ordter_rows"
                End If
                sqlDammi = sqlDammi & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') "
                ' Only rows of the fixed product code listed here, on the same order number, with
                ' an invoiced value above zero and of the two row types named below are used.
                sqlDammi = sqlDammi & " AND CODICEPRODOTTO='0000000018' AND NUMEROORDINE=? AND VALOREFATTURATO>0 "
                sqlDammi = sqlDammi & " AND TIPORIGA IN ('" & ProntoOrdiniTipoRiga.Livello & "','" & ProntoOrdiniTipoRiga.Commento & "')"

                ' The order number is the only bound value. Company, state and row types are
                ' inlined.
                dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("NUMEROORDINE") & "")
                Dim dbDAR As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(dbCommand)
                Dim dbTableR As DataTable = New DataTable()
                dbDAR.Fill(dbTableR)
                Dim dbEnumeratoreR As IEnumerator(Of DataRow) = dbTableR.Rows.GetEnumerator()

                While (dbEnumeratoreR.MoveNext() = True)
                    Dim numeroFattura As String = ""
                    Dim dataFattura As String = ""
                    Dim annoMeseRegistrazione As String = ""
                    sqlDammi = "SELECT NUMEROFATTURA,DATAFATTURA FROM dt_fatfor_rows"
                    ' The order row key is inlined, and the order type is bound as the single
                    ' parameter.
                    sqlDammi = sqlDammi & " WHERE TIPOORDINE=? AND CHIAVERIGAORDINE=" & dbEnumeratoreR.Current("CHIAVE")
                    dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("TIPOORDINE") & "")

                    ' When several invoice rows match, the last one read supplies the invoice
                    ' number and date.
                    Dim dbR As Odbc.OdbcDataReader = dbCommand.ExecuteReader()
                    Do While dbR.Read
                        numeroFattura = dbR("NUMEROFATTURA")
                        dataFattura = dbR("DATAFATTURA")
                        ' The registration date is the invoice's year and month followed by "31".
                        ' For example, DATAFATTURA 20190215 gives "20190231", which is stored as
                        ' DATAMOVIMENTO.
                        annoMeseRegistrazione = Date.ParseExact(dbR("DATAFATTURA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMM") & "31"
                    Loop
                    dbR.Close()

                    ' The invoiced value is split evenly over the jobs listed on the order row.
                    ' For example, 900 with CODICECOMMESSA "C1,C2,C3" gives 300 per job.
                    Dim importoImputato As Decimal = dbEnumeratoreR.Current("VALOREFATTURATO") / dbEnumeratoreR.Current("CODICECOMMESSA").ToString.Split(",").Count
                    For Each commessa As String In dbEnumeratoreR.Current("CODICECOMMESSA").ToString.Split(",")
                        ' Only jobs that are also in ElencoCommesse get a row. The comparison is
                        ' exact and untrimmed, so " C2" does not match "C2". With C1 and C3
                        ' requested, the example above yields two rows of 300.
                        If Array.IndexOf(ElencoCommesse.Split(","c), commessa) = -1 Then Continue For

                        sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                        ' TIPORIGA 'V' marks an invoiced-value row. It is written with quantity 1,
                        ' price equal to the share, an empty cost item and empty characteristics.
                        sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','V',''," & annoMeseRegistrazione & ",'" & "+" & "',?,"
                        sqlDammi = sqlDammi & "?,?,'',1," & importoImputato.ToString.Replace(",", ".") & ",'false','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",?," & dataFattura & ")"

                        ' Six bound values: job, product code, product description, order type,
                        ' order number and invoice number. DATAORDINE and DATAFATTURA are inlined.
                        dbCommand = ComandoConParametri(DBdata, sqlDammi, commessa, dbEnumeratoreR.Current("CODICEPRODOTTO") & "", dbEnumeratoreR.Current("DESCPRODOTTO") & "", dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "", numeroFattura)
                        dbCommand.ExecuteNonQuery()
                    Next
                End While
            End While

            'rettifiche delle commesse al 31/12/2010
            dbCommand = New Odbc.OdbcCommand("", DBdata)
            ' Reads the adjustment records of the jobs excluded from the main pass. DISTINCT drops
            ' rows that are identical in all four columns.
            sqlDammi = "SELECT DISTINCT DATA,VALORE,DESCRIZIONE,COMMESSA FROM dt_commes_rett WHERE DATA=20101231 AND COMMESSA IN (" & SegnapostiElenco(dbCommand, stringaCommesseFatturate) & ") "
            dbCommand.CommandText = sqlDammi
            dbDA = New Odbc.OdbcDataAdapter(dbCommand)
            dbTable = New DataTable()
            dbDA.Fill(dbTable)
            dbEnumeratore = dbTable.Rows.GetEnumerator()
            While (dbEnumeratore.MoveNext() = True)
                sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                ' TIPORIGA 'Z' marks an adjustment row. Its date is the adjustment date, its
                ' quantity is 1, and its price is the adjustment VALORE.
                sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','Z',''," & dbEnumeratore.Current("DATA") & ",'+',?,"
                sqlDammi = sqlDammi & "'',?,'',1," & dbEnumeratore.Current("VALORE").ToString.Replace(",", ".") & ",'false','false','','',0,'',0)"
                ' Two bound values: the job, and the adjustment description, which goes into
                ' DESCRIZIONE. PRODOTTO is left empty.
                dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("COMMESSA") & "", dbEnumeratore.Current("DESCRIZIONE") & "")
                dbCommand.ExecuteNonQuery()
            End While

            ' This runs only when dataFine is open (0) or after 20101231.
            If (dataFine = 0 OrElse dataFine > 20101231) AndAlso stringaCommesseFatturate <> "" Then
                'movimenti dal 2011 delle commesse rettificate
                dbCommand = New Odbc.OdbcCommand("", DBdata)
                ' Adjusted jobs are handled by a second movement pass with the same branch logic
                ' as the main pass. It is limited to those jobs and to movements from 20110101
                ' onward.
                sqlDammi = "SELECT * FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND "
                sqlDammi = sqlDammi & " CODICECOMMESSA  IN (" & SegnapostiElenco(dbCommand, stringaCommesseFatturate) & ")"
                sqlDammi = sqlDammi & " AND CAUSALE IN (" & SegnapostiElenco(dbCommand, CausaliAccettate.ToString) & ")"
                ' The lower bound is never below 20110101. dataInizio 0 gives "DATA >=20110101",
                ' while dataInizio 20120301 gives "DATA >=20120301".
                sqlDammi = sqlDammi & " AND DATA >=" & Math.Max(dataInizio, 20110101)
                If dataFine > 0 Then sqlDammi = sqlDammi & " AND DATA <=" & dataFine
                sqlDammi = sqlDammi & " ORDER BY VOCEDICOSTO"
                dbCommand.CommandText = sqlDammi
                dbDA = New Odbc.OdbcDataAdapter(dbCommand)
                dbTable = New DataTable()
                dbDA.Fill(dbTable)
                dbEnumeratore = dbTable.Rows.GetEnumerator()
                While (dbEnumeratore.MoveNext() = True)

                    Dim prodottoRiga As FunzioniProdotti.Prodotto
                    ' From here on, the branches mirror the main loop. One difference is that
                    ' CARATTERISTICHE is bound as a parameter instead of being inlined, so each
                    ' insert below has one more bound value.
                    prodottoRiga = myFunzioniProdotti.PrelevaProdotto(DBdata, dbEnumeratore.Current("PRODOTTO"), False, False)

                    Dim caratteristiche As String = ""
                    If prodottoRiga.CodiceCommerciale <> "" Then
                        caratteristiche = caratteristiche & prodottoRiga.CodiceCommerciale & "-"
                    End If
                    If prodottoRiga.Marca <> "" Then
                        caratteristiche = caratteristiche & prodottoRiga.Marca & "-"
                    End If
                    If prodottoRiga.Dimensioni <> "" Then
                        caratteristiche = caratteristiche & prodottoRiga.Dimensioni & "-"
                    End If

                    If dbEnumeratore.Current("CAUSALE") = "PC" OrElse dbEnumeratore.Current("CAUSALE") = "PM" OrElse dbEnumeratore.Current("CAUSALE") = "PP" Then
                        Dim NumeroOrdine As String = dbEnumeratore.Current("NUMEROORDINE") & ""
                        Dim TipoOrdine As String = dbEnumeratore.Current("TIPOORDINE") & ""
                        Dim DataOrdine As String = dbEnumeratore.Current("DATAORDINE") & ""

                        ' Unlike the main pass, a PC/PM/PP movement without an order number looks
                        ' for its linked movements. It does not write a "CONTOLAVORO-"
                        ' placeholder.
                        If NumeroOrdine = "" Then
                            Dim listaVCAR As ArrayList = myFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, dbEnumeratore.Current("CHIAVE"))
                            If listaVCAR.Count > 0 Then
                                Dim enumeratoreVCAR As IEnumerator = listaVCAR.GetEnumerator
                                While enumeratoreVCAR.MoveNext
                                    Dim rigoMovimentoVCAR As FunzioniMagazzino.MovimentoMagazzino = enumeratoreVCAR.Current
                                    ' The first linked movement with causale "01" supplies the
                                    ' order number and order date. The order type is then forced
                                    ' to 'T', and Exit While stops the search there.
                                    If rigoMovimentoVCAR.Causale = "01" Then
                                        NumeroOrdine = rigoMovimentoVCAR.NumeroOrdine
                                        TipoOrdine = "T"
                                        DataOrdine = rigoMovimentoVCAR.DataOrdine
                                        Exit While
                                    End If
                                End While
                            End If
                        End If

                        Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                        Dim codicecosto As String = ""
                        If dettaglioriga.CodiceCompleto & "" <> "" Then
                            codicecosto = dettaglioriga.CodiceCompleto
                        Else
                            codicecosto = prodottoRiga.Codice
                        End If

                        sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                        sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "-" & "',?,"
                        ' DataOrdine is inlined as text and may have been taken from the linked
                        ' movement above.
                        sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "',?," & Decimal.Parse(-dbEnumeratore.Current("QUANTITA")).ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','false',?,?," & DataOrdine & ",'',0)"
                        ' Six bound values, with the characteristics text in fourth place between
                        ' the cost code and the order type.
                        dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto, caratteristiche, TipoOrdine, NumeroOrdine)
                        dbCommand.ExecuteNonQuery()
                    ElseIf dbEnumeratore.Current("CAUSALE") = "CC" OrElse dbEnumeratore.Current("CAUSALE") = "CS" Then
                        ' As in the main pass, CC/CS movements with an origin key add no row.
                        If dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE").ToString = "" Then
                            Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                            Dim codicecosto As String = ""
                            If dettaglioriga.CodiceCompleto & "" <> "" Then
                                codicecosto = dettaglioriga.CodiceCompleto
                            Else
                                codicecosto = prodottoRiga.Codice
                            End If

                            sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                            sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                            sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "',?," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",'',0)"
                            dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto, caratteristiche, dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "")
                            dbCommand.ExecuteNonQuery()
                        End If
                    ElseIf dbEnumeratore.Current("CAUSALE") = "CM" Then
                        Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                        Dim codicecosto As String = ""
                        If dettaglioriga.CodiceCompleto & "" <> "" Then
                            codicecosto = dettaglioriga.CodiceCompleto
                        Else
                            codicecosto = prodottoRiga.Codice
                        End If

                        Dim TipoOrdine As String = CStr(dbEnumeratore.Current("TIPOORDINE") & "").trim
                        Dim NumeroOrdine As String = CStr(dbEnumeratore.Current("NUMEROORDINE") & "").trim
                        Dim DataOrdine As Integer = CInt((dbEnumeratore.Current("DATAORDINE") & "").trim)

                        ' The order data is inherited from the origin movement under the same rule
                        ' as in the main pass, and a missing origin raises the same way.
                        If (NumeroOrdine & "").Trim = "" AndAlso dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE").ToString <> "" Then
                            Dim rigoMovimento As FunzioniMagazzino.MovimentoMagazzino = myFunzioniMagazzino.RecuperaMovimentoMagazzino(DBdata, dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE"))
                            If rigoMovimento.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino_" & dbEnumeratore.Current("CHIAVEMOVIMENTOORIGINE"))

                            If (rigoMovimento.NumeroOrdine & "").Trim <> "" Then
                                TipoOrdine = rigoMovimento.TipoOrdine
                                NumeroOrdine = rigoMovimento.NumeroOrdine
                                DataOrdine = rigoMovimento.DataOrdine
                            End If
                        End If

                        sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                        sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                        sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "',?," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','false',?,?," & DataOrdine & ",'',0)"
                        ' Six bound values. DataOrdine, which may have been inherited, is inlined
                        ' above.
                        dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto, caratteristiche, TipoOrdine, NumeroOrdine)
                        dbCommand.ExecuteNonQuery()

                    ElseIf dbEnumeratore.Current("CAUSALE") = "RC" Then
                        Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, dbEnumeratore.Current("CHIAVEDETTAGLIORIGACOMMESSA"))
                        Dim codicecosto As String = ""
                        If dettaglioriga.CodiceCompleto & "" <> "" Then
                            codicecosto = dettaglioriga.CodiceCompleto
                        Else
                            codicecosto = prodottoRiga.Codice
                        End If

                        sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                        sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                        sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "',?," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'false','true','','',0,'',0)"
                        ' Four bound values. The order fields are fixed in the text as '' / '' /
                        ' 0.
                        dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", codicecosto, caratteristiche)
                        dbCommand.ExecuteNonQuery()

                    Else
                        ' Movements linked by origin key replace this movement, as in the main
                        ' pass. Without any linked movement, it is written with PRENOTAZIONE
                        ' 'true'.
                        Dim listaVCAR As ArrayList = myFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, dbEnumeratore.Current("CHIAVE"))

                        If listaVCAR.Count > 0 Then
                            Dim enumeratoreVCAR As IEnumerator = listaVCAR.GetEnumerator
                            While enumeratoreVCAR.MoveNext
                                Dim rigoMovimentoVCAR As FunzioniMagazzino.MovimentoMagazzino = enumeratoreVCAR.Current
                                ' The same range check as in the main pass. It compares against
                                ' dataInizio, not against the 20110101 floor used in the query.
                                If (Utility.IsDate(CStr(dataInizio)) AndAlso rigoMovimentoVCAR.Data < Integer.Parse(dataInizio)) OrElse (Utility.IsDate(CStr(dataFine)) AndAlso rigoMovimentoVCAR.Data > Integer.Parse(dataFine)) Then Continue While

                                Dim dettaglioriga As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBdata, rigoMovimentoVCAR.ChiaveDettaglioRigaCommessa)
                                Dim codicecosto As String = ""
                                If dettaglioriga.CodiceCompleto & "" <> "" Then
                                    codicecosto = dettaglioriga.CodiceCompleto
                                Else
                                    codicecosto = prodottoRiga.Codice
                                End If

                                sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                                sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                                sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "',?," & rigoMovimentoVCAR.Quantita.ToString.Replace(",", ".") & "," & rigoMovimentoVCAR.Prezzo.ToString.Replace(",", ".") & ",'false','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",'',0)"
                                dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", rigoMovimentoVCAR.CodiceCommessa & "", codicecosto, caratteristiche, dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "")
                                dbCommand.ExecuteNonQuery()
                            End While
                        Else
                            sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                            sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','" & "O" & "',?," & dbEnumeratore.Current("DATA") & ",'" & "+" & "',?,"
                            sqlDammi = sqlDammi & "?,'" & Utility.ValidateString(prodottoRiga.Descrizione, TelnoVan.TelnoVan.MatchType.SqlString) & "',?," & dbEnumeratore.Current("QUANTITA").ToString.Replace(",", ".") & "," & dbEnumeratore.Current("PREZZO").ToString.Replace(",", ".") & ",'true','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",'',0)"
                            ' The product code is used directly here, and the characteristics are
                            ' bound fourth.
                            dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("VOCEDICOSTO") & "", dbEnumeratore.Current("CODICECOMMESSA") & "", prodottoRiga.Codice & "", caratteristiche, dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "")
                            dbCommand.ExecuteNonQuery()
                        End If
                    End If
                End While

                dbCommand = New Odbc.OdbcCommand("", DBdata)
                ' This order lookup for adjusted jobs has no DITTA or STATO filter. Its lower
                ' bound is the fixed 20110101 and is not raised by dataInizio.
                sqlDammi = "SELECT DISTINCT TIPOORDINE,NUMEROORDINE,DATAORDINE FROM dt_maga_mov WHERE CODICECOMMESSA  IN (" & SegnapostiElenco(dbCommand, stringaCommesseFatturate) & ")"
                sqlDammi = sqlDammi & " AND CAUSALE IN (" & SegnapostiElenco(dbCommand, CausaliAccettate.ToString) & ")"
                sqlDammi = sqlDammi & " AND DATA >=20110101"
                If dataFine > 0 Then sqlDammi = sqlDammi & " AND DATA <=" & dataFine
                sqlDammi = sqlDammi & " AND PREZZO =0 AND NUMEROORDINE<>''"
                sqlDammi = sqlDammi & " ORDER BY DATAORDINE,NUMEROORDINE "
                dbCommand.CommandText = sqlDammi
                dbDA = New Odbc.OdbcDataAdapter(dbCommand)
                dbTable = New DataTable()
                dbDA.Fill(dbTable)
                dbEnumeratore = dbTable.Rows.GetEnumerator()
                While (dbEnumeratore.MoveNext() = True)
                    sqlDammi = "SELECT * FROM "
                    If dbEnumeratore.Current("TIPOORDINE") = "A" Then
                        sqlDammi = sqlDammi & "dt_ordacq_rows"
                    ElseIf dbEnumeratore.Current("TIPOORDINE") = "C" Then
                        sqlDammi = sqlDammi & "dt_ordter_rows"
                    End If
                    sqlDammi = sqlDammi & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') "
                    sqlDammi = sqlDammi & " AND CODICEPRODOTTO='0000000018' AND NUMEROORDINE=? AND VALOREFATTURATO>0"
                    sqlDammi = sqlDammi & " AND TIPORIGA IN ('" & ProntoOrdiniTipoRiga.Livello & "','" & ProntoOrdiniTipoRiga.Commento & "')"

                    dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("NUMEROORDINE") & "")
                    Dim dbDAR As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(dbCommand)
                    Dim dbTableR As DataTable = New DataTable()
                    dbDAR.Fill(dbTableR)
                    Dim dbEnumeratoreR As IEnumerator(Of DataRow) = dbTableR.Rows.GetEnumerator()

                    While (dbEnumeratoreR.MoveNext() = True)
                        Dim numeroFattura As String = ""
                        Dim dataFattura As String = ""
                        Dim annoMeseRegistrazione As String = ""
                        sqlDammi = "SELECT NUMEROFATTURA,DATAFATTURA FROM dt_fatfor_rows"
                        ' Here both the order type and the order row key are bound, in that order.
                        sqlDammi = sqlDammi & " WHERE TIPOORDINE=? AND CHIAVERIGAORDINE=?"
                        dbCommand = ComandoConParametri(DBdata, sqlDammi, dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratoreR.Current("CHIAVE") & "")

                        Dim dbR As Odbc.OdbcDataReader = dbCommand.ExecuteReader()
                        Do While dbR.Read
                            numeroFattura = dbR("NUMEROFATTURA")
                            dataFattura = dbR("DATAFATTURA")
                            annoMeseRegistrazione = Date.ParseExact(dbR("DATAFATTURA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMM") & "31"
                        Loop
                        dbR.Close()

                        ' The same even split as in the main pass. The loop below again keeps only
                        ' jobs that appear in ElencoCommesse.
                        Dim importoImputato As Decimal = dbEnumeratoreR.Current("VALOREFATTURATO") / dbEnumeratoreR.Current("CODICECOMMESSA").ToString.Split(",").Count
                        For Each commessa As String In dbEnumeratoreR.Current("CODICECOMMESSA").ToString.Split(",")
                            If Array.IndexOf(ElencoCommesse.Split(","c), commessa) = -1 Then Continue For

                            sqlDammi = "INSERT INTO cyvinor_tm_comm_report (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,TIPORIGA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,PRENOTAZIONE,RIDISTRIBUZIONE,TIPOORDINE,NUMEROORDINE,DATAORDINE,NUMEROFATTURA,DATAFATTURA) VALUES "
                            sqlDammi = sqlDammi & "(0,'" & Login.SessionID & "','','','','" & Login.Azienda & "','V',''," & annoMeseRegistrazione & ",'" & "+" & "',?,"
                            sqlDammi = sqlDammi & "?,?,'',1," & importoImputato.ToString.Replace(",", ".") & ",'false','false',?,?," & dbEnumeratore.Current("DATAORDINE") & ",?," & dataFattura & ")"

                            dbCommand = ComandoConParametri(DBdata, sqlDammi, commessa, dbEnumeratoreR.Current("CODICEPRODOTTO") & "", dbEnumeratoreR.Current("DESCPRODOTTO") & "", dbEnumeratore.Current("TIPOORDINE") & "", dbEnumeratore.Current("NUMEROORDINE") & "", numeroFattura)
                            dbCommand.ExecuteNonQuery()
                        Next
                    End While
                End While
            End If
            ' Reached only when every query and insert has succeeded.
            Return True
        Catch ex As Exception
            ' Any failure is logged with the current user and reported as False. This method does
            ' not remove rows it has already inserted for the session.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a command whose parameters are added in argument order to match the positional ?
    ''' markers. Callers must therefore pass values in the same order as the markers appear in the
    ''' SQL text.
    ''' </summary>
    Private Shared Function ComandoConParametri(ByVal DBdata As Odbc.OdbcConnection, ByVal sql As String, ByVal ParamArray valori() As Object) As Odbc.OdbcCommand
        Dim comando As New Odbc.OdbcCommand(sql, DBdata)
        For Each valore As Object In valori
            ' A Nothing argument is bound as "". Callers mostly append & "" so that DBNull values
            ' also become strings before they arrive here.
            comando.Parameters.AddWithValue("?", If(valore, ""))
        Next
        Return comando
    End Function

    ''' <summary>
    ''' Adds one parameter per comma-separated item to the given command and returns the matching
    ''' placeholder list. For example, "A,B,C" binds A, B, C and returns "?,?,?".
    ''' </summary>
    Private Shared Function SegnapostiElenco(ByVal comando As Odbc.OdbcCommand, ByVal elenco As String) As String
        Dim segnaposti As String = ""
        ' Items are not trimmed, so "A, B" binds " B". An empty list still yields one placeholder
        ' bound to "".
        For Each valore As String In elenco.Split(","c)
            comando.Parameters.AddWithValue("?", valore)
            If segnaposti <> "" Then segnaposti = segnaposti & ","
            ' The placeholders are returned for the caller to insert, while the values are already
            ' on the command. Calls made against the same command must therefore follow the text
            ' order of their IN lists.
            segnaposti = segnaposti & "?"
        Next
        Return segnaposti
    End Function
End Class
