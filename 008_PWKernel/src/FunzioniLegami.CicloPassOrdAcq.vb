' Rebuilds the rows of the dt_legamipass link table for one purchase order, with every write in a
' single transaction per method. The first method works backward from the order's lines: it
' collects the tickets referenced by open ticket activities and the distinct job codes on the
' lines. It then deletes the order's links in both roles and re-inserts links to the contract,
' jobs and tickets. The second works forward: it collects supplier invoices, supplier delivery
' notes and activity keys tied to the order, and links each of them to the order and to its
' contract. Both do all reads before opening the transaction, and on any exception they log it,
' roll back and return False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniLegami

    ''' <summary>
    ''' Recomputes the backward links for the order ChiaveOrdine. Reads run on dbData outside any
    ''' transaction, so a failure while collecting returns False without touching dt_legamipass.
    ''' </summary>
    Public Function RicalcolaLegamiCicloPass_OrdAcq(ByRef dbData As OdbcConnection, ChiaveOrdine As Integer)
        ' Starts as Nothing so the Catch can tell whether the transaction was ever opened before
        ' calling Rollback.
        Dim dbTr As OdbcTransaction = Nothing

        Try
            ' USADITTA defaults to True when the GestioneTicket parameter is missing or empty. A
            ' non-boolean value makes Boolean.Parse throw, and the whole method returns False.
            Dim usaDitta As Boolean = True
            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            If parametri.ContainsKey("USADITTA") AndAlso parametri("USADITTA") <> "" Then usaDitta = Boolean.Parse(parametri("USADITTA"))

            'RECUPERO LE CHIAVI
            Dim ListaChiaviTicket As New List(Of FunzioniTicket.Ticket)
            Dim dtChiaviAtpr As DataTable = Nothing
            Dim rChiaviAtpr As IEnumerator = Nothing
            Dim datatAdapterAtpr As OdbcDataAdapter = Nothing
            Dim comAtpr As OdbcCommand = Nothing
            Dim stringaAtpr As String = ""
            Dim funzOrd As New FunzioniOrdiniAcquisto(Login)
            ' The same usaDitta flag drives company filtering inside FunzioniTicket and the DITTA
            ' condition in the query below.
            Dim FunzioniTickets As New FunzioniTicket(Login, usaDitta)
            Dim funzDocumentale As New FunzioniDocumentale(Login)
            Dim ticket As FunzioniTicket.Ticket = Nothing
            Dim ordine As FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim righeOrdineAcquisto As ArrayList
            Dim ListaCommessaRiga As New ArrayList

            ordine = funzOrd.RecuperaTestataOrdineAcquisto(dbData, ChiaveOrdine)
            ' A non-positive key means the header was not found. Throwing here aborts before any
            ' transaction exists.
            If ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)

            righeOrdineAcquisto = funzOrd.RecuperaRigheOrdineAcquisto(dbData, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

            For Each _riga In righeOrdineAcquisto
                Dim riga As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = _riga
                'recupero ticket da righe ordine
                stringaAtpr = "SELECT DISTINCT(CHIAVETICKET) FROM dt_ticket_att WHERE (STATO IS NULL OR STATO='') "
                stringaAtpr = stringaAtpr & " AND TIPORIFERIMENTO=" & FunzioniTicket.TipoRiferimentoAttivita.OrdineAcquisto
                stringaAtpr = stringaAtpr & " AND DITTAORIGINE = ? "
                ' Matches activities that point at either the order header or this specific line.
                ' The header condition repeats on every line, so the same ticket can come back
                ' several times and is deduplicated below.
                stringaAtpr = stringaAtpr & " AND (CHIAVETESTATARIFERIMENTO=" & riga.ChiaveOrdine & " OR CHIAVERIGARIFERIMENTO=" & riga.Chiave & ")"
                '11/02/2013
                'aggiunta ditta
                If usaDitta Then _
                    stringaAtpr = stringaAtpr & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                ' ODBC binds ? placeholders by position, so DITTAORIGINE must be added before
                ' DITTA to match their order in the SQL text. Appending "" turns a Nothing company
                ' into an empty string.
                comAtpr = New OdbcCommand(stringaAtpr, dbData)
                comAtpr.Parameters.AddWithValue("@DITTAORIGINE", Login.Azienda & "")
                If usaDitta Then comAtpr.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                datatAdapterAtpr = New OdbcDataAdapter(comAtpr)
                dtChiaviAtpr = New DataTable
                Try
                    ' The Finally disposes the adapter and command even when Fill throws, and the
                    ' exception still reaches the outer Catch.
                    datatAdapterAtpr.Fill(dtChiaviAtpr)
                Finally
                    datatAdapterAtpr.Dispose()
                    comAtpr.Dispose()
                End Try
                rChiaviAtpr = dtChiaviAtpr.Rows.GetEnumerator
                While rChiaviAtpr.MoveNext
                    ' Blank keys are skipped, but non-numeric text makes Int32.Parse throw and
                    ' aborts the whole recomputation. Example: " 42 " trims to "42", parses to 42
                    ' > 0, and the ticket with key 42 is loaded.
                    If (rChiaviAtpr.Current("CHIAVETICKET") & "").trim <> "" AndAlso Int32.Parse((rChiaviAtpr.Current("CHIAVETICKET") & "").trim) > 0 Then
                        ticket = FunzioniTickets.RecuperaTicket(dbData, Int32.Parse((rChiaviAtpr.Current("CHIAVETICKET") & "").trim))
                        If ticket.Chiave > 0 Then
                            ' Duplicates are filtered by List.Contains, which relies on the
                            ' equality of FunzioniTicket.Ticket.
                            If Not ListaChiaviTicket.Contains(ticket) Then
                                ListaChiaviTicket.Add(ticket)
                            End If
                        End If
                    End If
                End While

                'recupero commessa riga 
                If riga.CodiceCommessa <> "" Then
                    ' ArrayList.Contains compares strings by value, so a job code that appears on
                    ' three lines yields a single link.
                    If Not ListaCommessaRiga.Contains(riga.CodiceCommessa) Then
                        ListaCommessaRiga.Add(riga.CodiceCommessa)
                    End If
                End If
            Next

            ' The transaction opens only after all reads, so the deletes and inserts below commit
            ' or roll back together.
            dbTr = dbData.BeginTransaction

            ' CANCELLO I LEGAMI PRECEDENTI
            EliminaLegame(dbData, dbTr, "dt_legamipass", ChiaveOrdine, "ORDINEACQUISTO", TipiLegami.Entrambi, "", "", FiltroLegame.Uguaglianza, False)

            If ordine.ContrattoRiferimento > 0 Then
                ' The existing contract-order link is removed first so the insert below does not
                ' create a duplicate row.
                EliminaLegame(dbData, dbTr, "dt_legamipass", ordine.ContrattoRiferimento, "CONTRATTO", TipiLegami.Entrambi, ChiaveOrdine, "ORDINEACQUISTO", FiltroLegame.Uguaglianza, False)
                'modifico ristrutturato 
                If Not funzDocumentale.ModificaRiferimentiDocumento(dbData, dbTr, ordine.ContrattoRiferimento, ordine.ContrattoRiferimento, "CONTRATTO") Then Throw New Exception("er_ModificaRiferimentiDocumento_CONTRATTO_" & ordine.ContrattoRiferimento)
                'inserisco legame per contratto
                If Not InserisciLegame(dbData, dbTr, "dt_legamipass", ChiaveOrdine, ordine.ContrattoRiferimento, "ORDINEACQUISTO", "CONTRATTO", False) Then Throw New Exception("er_InserisciLegame ORDINEACQUISTO:" & ChiaveOrdine & " CONTRATTO:" & ordine.ContrattoRiferimento)
            End If

            'Scorro la lista delle commesse
            For Each commessa As String In ListaCommessaRiga
                'inserisco legame per commesse
                If Not InserisciLegame(dbData, dbTr, "dt_legamipass", ChiaveOrdine, commessa, "ORDINEACQUISTO", "COMMESSA", False) Then Throw New Exception("er_InserisciLegame ORDINEACQUISTO:" & ChiaveOrdine & " COMMESSA:" & commessa & "")
            Next
            'inserisco legame per ticket
            For Each ticket1 In ListaChiaviTicket

                ' Looks up document records for each ticket inside the transaction.
                Dim documenti As ArrayList = funzDocumentale.RecuperaDocumentiDaRiferimenti(dbData, dbTr, ticket1.Chiave, "TICKET", "", "", "")
                ' A new record is created only when the lookup returns an empty list; a Nothing
                ' result skips the insert without error. The ticket's entry date is passed as the
                ' eight-digit integer yyyyMMdd.
                If documenti IsNot Nothing AndAlso documenti.Count = 0 Then
                    'AGGIUNGO IL TICKET COME TICKET NEL DOCUMENTALE
                    If funzDocumentale.SalvaFile_insert(dbData, dbTr, "", 0, "", "PROJ", ticket1.Numero, "TICKET", ticket1.Chiave, "", 0, "", CInt(ticket1.DataImmissione.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.Assoluto, 0, ticket1.CodiceElemento, Date.Now, 0) <= 0 Then Throw New Exception("er_SalvaFile_insert_PROJECT_" & ticket1.Chiave)
                End If


                ' Links the order to the ticket, with the order as the first key.
                If Not InserisciLegame(dbData, dbTr, "dt_legamipass", ChiaveOrdine, ticket1.Chiave, "ORDINEACQUISTO", "TICKET", False) Then _
                        Throw New Exception("er_InserisciLegame ORDINEACQUISTO:" & ChiaveOrdine & " Ticket:" & ticket1.Chiave & "")

                ' Each ticket is also tied to the order's contract. Deleting that specific pair
                ' first keeps one ticket-contract row per ticket across repeated runs.
                If ordine.ContrattoRiferimento > 0 Then
                    EliminaLegame(dbData, dbTr, "dt_legamipass", ordine.ContrattoRiferimento, "CONTRATTO", TipiLegami.Entrambi, ticket1.Chiave, "TICKET", FiltroLegame.Uguaglianza, False)
                    If Not InserisciLegame(dbData, dbTr, "dt_legamipass", ticket1.Chiave, ordine.ContrattoRiferimento, "TICKET", "CONTRATTO", False) Then Throw New Exception("er_InserisciLegame TICKET:" & ticket1.Chiave & " CONTRATTO:" & ordine.ContrattoRiferimento)
                End If
            Next

            ' Reached only if every insert returned True, since each False is turned into an
            ' exception.
            dbTr.Commit()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Exceptions raised before BeginTransaction leave dbTr as Nothing, so there is nothing
            ' to undo.
            If dbTr IsNot Nothing Then dbTr.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the forward links from documents derived from the order. Here USADITTA is read
    ''' from the GestioneCespiti section instead of GestioneTicket.
    ''' </summary>
    Public Function RicalcolaLegamiCicloPass_OrdAcq_Forward(ByRef dbData As OdbcConnection, ChiaveOrdine As Integer)
        Dim dbTr As OdbcTransaction = Nothing

        Try
            Dim usaDitta As Boolean = True
            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
            If parametri.ContainsKey("USADITTA") AndAlso parametri("USADITTA") <> "" Then usaDitta = Boolean.Parse(parametri("USADITTA"))

            Dim funzFF As New FunzioniFattureFornitore(Login)
            Dim funzDDT As New FunzioniDDTFornitore(Login)
            Dim funzOrd As New FunzioniOrdiniAcquisto(Login)
            Dim listaFF As New ArrayList
            Dim listaDDT As New ArrayList
            Dim listaATPR As New ArrayList
            Dim OrdineAcquisto = funzOrd.RecuperaTestataOrdineAcquisto(dbData, ChiaveOrdine)

            ' A missing order header aborts before any query or transaction.
            If OrdineAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)

            ' RECUPERO LE RIGHE DELLA FATTURA FORNITORE RELATIVA ALL'ORDINE
            Dim righeFattura As ArrayList = funzFF.RecuperaRigheFatturaFornitoreDaChiaveOrdine(dbData, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            ' Nothing is treated as a failure, whereas an empty list only means the order has no
            ' invoices.
            If righeFattura Is Nothing Then Throw New Exception("er_RecuperaRigheFatturaFornitoreDaChiaveOrdine_" & ChiaveOrdine)

            ' CICLO LE RIGHE DELLA FATTURA ALLA RICERCA DELL'EVENTUALE LEGAME PER FATTURE FORNITORI
            For Each _riga In righeFattura
                Dim riga As FunzioniFattureFornitore.RigaFattura = _riga
                ' Keeps only lines with a non-zero invoice key and order type OrdineMerceAcquisto.
                ' Keys are boxed Integers, and Contains compares them by value, so each invoice is
                ' linked once.
                If riga.ChiaveFattura <> 0 AndAlso riga.TipoOrdine = TipoOrdine.OrdineMerceAcquisto AndAlso Not listaFF.Contains(riga.ChiaveFattura) Then listaFF.Add(riga.ChiaveFattura)
            Next

            ' ALLA RICERCA DEI LEGAMI PER ATTIVITA PRATICHE
            Dim STRINGA_ATPR As String = "SELECT CHIAVEATTIVITAPRATICA FROM an_prod_cesp_ord " & _
                                         "WHERE TIPOCOSTO =" & FunzioniCespiti.TipoCosto.Acquisto & " AND CHIAVEORDINE = " & ChiaveOrdine
            ' TipoCosto and ChiaveOrdine are concatenated into the SQL text, and only DITTA is
            ' bound as a parameter.
            If usaDitta Then _
                STRINGA_ATPR = STRINGA_ATPR & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Dim COMMAND_ATPR As New OdbcCommand(STRINGA_ATPR, dbData)
            If usaDitta Then COMMAND_ATPR.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DATA_ADAPTER_ATPR As New OdbcDataAdapter(COMMAND_ATPR)
            Dim DT_ATPR As New DataTable
            Try
                DATA_ADAPTER_ATPR.Fill(DT_ATPR)
            Finally
                DATA_ADAPTER_ATPR.Dispose()
                COMMAND_ATPR.Dispose()
            End Try
            Dim RIGHE_914_ATPR As IEnumerator = DT_ATPR.Rows.GetEnumerator
            While RIGHE_914_ATPR.MoveNext
                If (RIGHE_914_ATPR.Current("CHIAVEATTIVITAPRATICA") & "").trim <> "" AndAlso Int32.Parse((RIGHE_914_ATPR.Current("CHIAVEATTIVITAPRATICA") & "").trim) > 0 Then
                    ' Activity keys are stored as trimmed strings, which makes Contains
                    ' deduplicate them by text. The loop that declares Chiave As Integer converts
                    ' them back.
                    If Not listaATPR.Contains((RIGHE_914_ATPR.Current("CHIAVEATTIVITAPRATICA") & "").trim) Then listaATPR.Add((RIGHE_914_ATPR.Current("CHIAVEATTIVITAPRATICA") & "").trim)
                End If
            End While

            ' Delivery-note keys come from the DDT module for the same order type used for
            ' invoices.
            listaDDT = funzDDT.RecuperaChiaviDDTFornitoreDaChiaveOrdine(dbData, ChiaveOrdine, TipoOrdine.OrdineMerceAcquisto)

            ' APRO LA TRANSAZIONE
            dbTr = dbData.BeginTransaction

            ' Removes only the TipiLegami.Figlio links for the order, unlike the Entrambi delete
            ' in the backward method, so links of the other type stay in place.
            EliminaLegame(dbData, dbTr, "dt_legamipass", ChiaveOrdine, "ORDINEACQUISTO", TipiLegami.Figlio, "", "", FiltroLegame.Uguaglianza, False)

            ' SALVO I LEGAMI PER DDT
            For Each Chiave In listaDDT
                ' The delivery note is the first key and the order the second, the reverse of the
                ' orientation used for the order's own contract, job and ticket links.
                If Not InserisciLegame(dbData, dbTr, "dt_legamipass", Chiave, ChiaveOrdine, "DDTFORNITORE", "ORDINEACQUISTO", False) _
                    Then Throw New Exception("er_InserisciLegame_ORDINEACQUISTO_" & ChiaveOrdine & "_DDTFORNITORE_" & Chiave)
                If OrdineAcquisto.ContrattoRiferimento > 0 Then
                    ' Same delete-then-insert pattern as for tickets, keeping one contract link
                    ' per delivery note.
                    EliminaLegame(dbData, dbTr, "dt_legamipass", OrdineAcquisto.ContrattoRiferimento, "CONTRATTO", TipiLegami.Entrambi, Chiave, "DDTFORNITORE", FiltroLegame.Uguaglianza, False)
                    If Not InserisciLegame(dbData, dbTr, "dt_legamipass", Chiave, OrdineAcquisto.ContrattoRiferimento, "DDTFORNITORE", "CONTRATTO", False) _
                Then Throw New Exception("er_InserisciLegame DDTFORNITORE:" & Chiave & " CONTRATTO:" & OrdineAcquisto.ContrattoRiferimento)
                End If
            Next

            ' SALVO I LEGAMI PER FATTURE FORNITORI
            For Each Chiave In listaFF
                ' Invoices follow the same orientation as delivery notes, with the document first
                ' and the order second.
                If Not InserisciLegame(dbData, dbTr, "dt_legamipass", Chiave, ChiaveOrdine, "FATTURAFORNITORE", "ORDINEACQUISTO", False) _
                        Then Throw New Exception("er_InserisciLegame_ORDINEACQUISTO_" & ChiaveOrdine & "_FATTURAFORNITORE_" & Chiave)
                If OrdineAcquisto.ContrattoRiferimento > 0 Then
                    ' Clears any previous invoice-contract pair before inserting it again.
                    EliminaLegame(dbData, dbTr, "dt_legamipass", OrdineAcquisto.ContrattoRiferimento, "CONTRATTO", TipiLegami.Entrambi, Chiave, "FATTURAFORNITORE", FiltroLegame.Uguaglianza, False)
                    If Not InserisciLegame(dbData, dbTr, "dt_legamipass", Chiave, OrdineAcquisto.ContrattoRiferimento, "FATTURAFORNITORE", "CONTRATTO", False) _
                    Then Throw New Exception("er_InserisciLegame FATTURAFORNITORE:" & Chiave & " CONTRATTO:" & OrdineAcquisto.ContrattoRiferimento)
                End If
            Next

            ' SALVO I LEGAMI CON LE ATTIVITA PRATICHE
            For Each Chiave As Integer In listaATPR
                ' Each activity key is linked to the order under type ATPR, again as the first
                ' key.
                If Not InserisciLegame(dbData, dbTr, "dt_legamipass", Chiave, ChiaveOrdine, "ATPR", "ORDINEACQUISTO", False) Then Throw New Exception("er_InserisciLegame ATPR:" & Chiave & " ORDINEACQUISTO:" & ChiaveOrdine)
                If OrdineAcquisto.ContrattoRiferimento > 0 Then
                    ' The activity's contract link is rebuilt only when the order references a
                    ' contract.
                    EliminaLegame(dbData, dbTr, "dt_legamipass", OrdineAcquisto.ContrattoRiferimento, "CONTRATTO", TipiLegami.Entrambi, Chiave, "ATPR", FiltroLegame.Uguaglianza, False)
                    If Not InserisciLegame(dbData, dbTr, "dt_legamipass", Chiave, OrdineAcquisto.ContrattoRiferimento, "ATPR", "CONTRATTO", False) _
                    Then Throw New Exception("er_InserisciLegame ATPR:" & Chiave & " CONTRATTO:" & OrdineAcquisto.ContrattoRiferimento)
                End If
            Next

            ' Commits only after every delivery-note, invoice and activity link was inserted.
            dbTr.Commit()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' ROLLBACK
            If dbTr IsNot Nothing Then dbTr.Rollback() 'annullo le modifiche fatte al db
            Return False
        End Try
    End Function
End Class
