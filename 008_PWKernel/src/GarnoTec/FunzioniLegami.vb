' Rebuilds the link rows that tie one order key to related records in the dt_legamipass table.
' Both functions work the same way. They first read the candidate keys with plain queries outside
' any transaction. Then they open a transaction, delete the order's existing links and insert
' fresh ones, including matching links to the header's ContrattoRiferimento when it is positive.
' Any exception, including a helper returning False, is logged, rolls back whatever was written
' and makes the function return False; only a full pass commits and returns True.
Imports PWKernel
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports GarnoTec
Imports System.Linq
Namespace Global.PWKernel
Partial Public Class FunzioniLegami


    ''' <summary>
    ''' Collects ticket keys from dt_ticket_att, commessa codes from the order rows and DDT keys
    ''' from dt_ddttra_rows, all deduplicated. It then links the order to the contract, each
    ''' commessa, each ticket and each DDT, with the order as the first key. No return type is
    ''' declared, so the True/False result comes back as Object.
    ''' </summary>
    Function RicalcolaLegamiCicloPass_OrdTer(ByRef dbData As OdbcConnection, _
                                              ByVal ChiaveOrdine As Integer)
        ' Stays Nothing until BeginTransaction further down, so a failure during the read phase
        ' only logs and returns False, with nothing to roll back.
        Dim dbTransaction As OdbcTransaction = Nothing
        Try
            Dim USADITTA As Boolean = True
            ' USADITTA defaults to True and is read from the "GestioneTicket" parameter group. A
            ' non-empty value that Boolean.Parse rejects throws and ends the call with False.
            Dim Parametri As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneTicket", "", True)
            If Parametri.ContainsKey("USADITTA") = True AndAlso Parametri.Item("USADITTA") <> "" Then
                USADITTA = Boolean.Parse(Parametri.Item("USADITTA"))
            End If
            Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Me.Login)
            Dim objFunzioniTicket As New FunzioniTicket(Me.Login, USADITTA)
            Dim objFunzioniDocumentale As New FunzioniDocumentale(Me.Login)
            Dim listaTicketDaLegare As New ArrayList
            ' Caches each ticket loaded in the read phase under its key, so the write loop reuses
            ' it instead of calling RecuperaTicket again inside the transaction.
            Dim ticketCaricati As New Dictionary(Of Integer, FunzioniTicket.Ticket)
            Dim objTicket As New FunzioniTicket.Ticket
            Dim StringWhereIn As String = ""
            Dim Sql As String = ""
            Dim dbCommand As OdbcCommand = Nothing
            Dim dbAdapter As OdbcDataAdapter = Nothing
            Dim dbTable As DataTable = Nothing
            Dim dbRow As IEnumerator = Nothing

            'carico testata e righe ordine da ciclo passivo di contolavoro
            Dim objTestataDaCicloPassivo As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(dbData, ChiaveOrdine)
            ' A header Chiave of zero or less is treated as "order not found" and aborts before
            ' anything is written.
            If objTestataDaCicloPassivo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)
            End If

            Dim listaChiaviCommessa As New ArrayList
            ' One ticket query runs per order row, so an order with N rows issues N selects
            ' against dt_ticket_att.
            Dim ListaRigheDaOrdini As ArrayList = objFunzioniOrdiniContoLavoro.RecuperaRigheOrdineContoLavoro(dbData, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            For Each objRiga As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro In ListaRigheDaOrdini
                'carico chiavi ticket
                Sql = "SELECT DISTINCT(CHIAVETICKET) " & _
                      "FROM dt_ticket_att " & _
                      "WHERE (STATO IS NULL OR STATO='') "
                ' Only tickets whose STATO is NULL or empty and whose TIPORIFERIMENTO is 5 are
                ' picked up. A match on either the row's order key or the row's own key is enough.
                Sql = Sql & " AND TIPORIFERIMENTO=" & 5
                Sql = Sql & " AND DITTAORIGINE = ? "
                Sql = Sql & " AND (CHIAVETESTATARIFERIMENTO=" & objRiga.ChiaveOrdine & " OR CHIAVERIGARIFERIMENTO=" & objRiga.Chiave & ")"
                If USADITTA = True Then
                    Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                End If
                dbCommand = New OdbcCommand(Sql, dbData)
                ' ODBC binds ? placeholders by position, so DITTAORIGINE must be added before
                ' DITTA. A Nothing Azienda is sent as an empty string.
                dbCommand.Parameters.AddWithValue("@DITTAORIGINE", If(Me.Login.Azienda, ""))
                If USADITTA = True Then
                    dbCommand.Parameters.AddWithValue("@DITTA", If(Me.Login.Azienda, ""))
                End If
                dbAdapter = New OdbcDataAdapter(dbCommand)
                dbTable = New DataTable
                dbAdapter.Fill(dbTable)
                dbRow = dbTable.Rows.GetEnumerator
                While dbRow.MoveNext
                    ' Concatenating with "" turns a DBNull CHIAVETICKET into "" so it is skipped.
                    ' A non-numeric value makes Integer.Parse throw, which fails the whole call.
                    If (dbRow.Current("CHIAVETICKET") & "").trim <> "" Then
                        If Integer.Parse((dbRow.Current("CHIAVETICKET") & "").trim) > 0 Then
                            objTicket = objFunzioniTicket.RecuperaTicket(dbData, Integer.Parse((dbRow.Current("CHIAVETICKET") & "").trim))
                            ' RecuperaTicket returning a Chiave of zero or less means the ticket
                            ' could not be loaded; it is silently skipped rather than treated as
                            ' an error.
                            If objTicket.Chiave > 0 Then
                                ' A ticket referenced by several rows is kept once, so only one
                                ' link per ticket is inserted later.
                                If listaTicketDaLegare.Contains(objTicket.Chiave) = False Then
                                    listaTicketDaLegare.Add(objTicket.Chiave)
                                    ticketCaricati(objTicket.Chiave) = objTicket
                                End If
                            End If
                        End If
                    End If
                End While
                'carico chiavi commessa
                If objRiga.CodiceCommessa <> "" Then
                    ' Empty commessa codes are ignored and repeated codes are kept once.
                    If listaChiaviCommessa.Contains(objRiga.CodiceCommessa) = False Then
                        listaChiaviCommessa.Add(objRiga.CodiceCommessa)
                    End If
                End If
            Next
            'carico chiavi ddt
            Sql = "SELECT CHIAVEDDT FROM dt_ddttra_rows" & _
                " WHERE CHIAVEORDINECONTOLAVORO=" & ChiaveOrdine
            ' dbTransaction is still Nothing here, so this select runs outside any transaction,
            ' like the ticket queries above.
            dbCommand = New OdbcCommand(Sql, dbData, dbTransaction)
            dbAdapter = New OdbcDataAdapter(dbCommand)
            dbTable = New DataTable
            dbAdapter.Fill(dbTable)
            dbRow = dbTable.Rows.GetEnumerator
            While dbRow.MoveNext
                ' Only positive DDT keys are collected into the comma-separated StringWhereIn.
                If dbRow.Current("CHIAVEDDT") > 0 Then
                    ' Prefixing a comma makes the search match whole keys only. For example, with
                    ' StringWhereIn = "112,", searching ",112," for ",12," gives -1, so 12 is
                    ' appended and the list becomes "112,12,".
                    If ("," & StringWhereIn).IndexOf("," & dbRow.Current("CHIAVEDDT") & ",") = -1 Then
                        StringWhereIn = StringWhereIn & dbRow.Current("CHIAVEDDT") & ","
                    End If
                End If
            End While
            If StringWhereIn.EndsWith(",") = True Then
                ' Drops the trailing comma, turning "112,12," into "112,12". If no DDT was found
                ' the string stays empty; Split then yields one empty element, which the trim
                ' check in the DDT loop skips.
                StringWhereIn = StringWhereIn.TrimEnd(",")
            End If
            ' All deletes and inserts from here share this transaction. The first call removes
            ' every dt_legamipass link of the order on either side (TipiLegami.Entrambi), so what
            ' remains after commit is exactly what this function inserts.
            dbTransaction = dbData.BeginTransaction

            'cancello tutti i legami  dell'ordine di cl passivo
            Me.EliminaLegame(dbData, dbTransaction, "dt_legamipass", ChiaveOrdine, "ORDINECONTOLAVORO", FunzioniLegami.TipiLegami.Entrambi, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)

            'Legami Ordine cont.lav <--> contratto comm.
            If objTestataDaCicloPassivo.ContrattoRiferimento > 0 Then
                ' Clears any existing contract-to-order link before relinking. EliminaLegame's
                ' result is not checked here, while every insert failure aborts.
                Me.EliminaLegame(dbData, dbTransaction, "dt_legamipass", objTestataDaCicloPassivo.ContrattoRiferimento, "CONTRATTO", FunzioniLegami.TipiLegami.Entrambi, ChiaveOrdine, "ORDINECONTOLAVORO", FunzioniLegami.FiltroLegame.Uguaglianza, False)
                ' The same contract key is passed as both key arguments of
                ' ModificaRiferimentiDocumento. A False result throws and rolls back everything
                ' written so far.
                If objFunzioniDocumentale.ModificaRiferimentiDocumento(dbData, dbTransaction, objTestataDaCicloPassivo.ContrattoRiferimento, objTestataDaCicloPassivo.ContrattoRiferimento, "CONTRATTO") = False Then
                    Throw New Exception("er_ModificaRiferimentiDocumento_CONTRATTO_" & objTestataDaCicloPassivo.ContrattoRiferimento)
                End If
                ' Key order and type order must match: the order key goes with "ORDINECONTOLAVORO"
                ' and the contract key with "CONTRATTO".
                If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", _
                                      ChiaveOrdine, objTestataDaCicloPassivo.ContrattoRiferimento, _
                              "ORDINECONTOLAVORO", "CONTRATTO", False) = False Then
                    Throw New Exception("er_InserisciLegame ORDINECONTOLAVORO:" & ChiaveOrdine & " CONTRATTO:" & objTestataDaCicloPassivo.ContrattoRiferimento)
                End If
            End If


            'Legami Ordine cont.lav <--> commesse collegate nelle righe 
            For Each codicecommessa As String In listaChiaviCommessa
                ' The commessa code string itself is the second key of the link.
                If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveOrdine, codicecommessa, "ORDINECONTOLAVORO", "COMMESSA", False) = False Then
                    Throw New Exception("er_InserisciLegame ORDINECONTOLAVORO:" & ChiaveOrdine & " COMMESSA:" & codicecommessa & "")
                End If
            Next

            For Each ChiaveTicket As Integer In listaTicketDaLegare
                objTicket = ticketCaricati(ChiaveTicket)
                ' Looks up documents that reference the ticket. A Nothing result skips document
                ' creation; only an empty list triggers it.
                Dim lista As ArrayList = objFunzioniDocumentale.RecuperaDocumentiDaRiferimenti(dbData, dbTransaction, objTicket.Chiave, "TICKET", "", "", "")
                If lista IsNot Nothing Then
                    If lista.Count = 0 Then
                        ' Registers a "PROJ" document for the ticket, carrying its number, key,
                        ' element code and entry date formatted as yyyyMMdd. A returned key of
                        ' zero or less counts as failure.
                        If objFunzioniDocumentale.SalvaFile_insert(dbData, dbTransaction, "", 0, "", "PROJ", objTicket.Numero, "TICKET", objTicket.Chiave, "", 0, "", objTicket.DataImmissione.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.Assoluto, 0, objTicket.CodiceElemento, Date.Now, 0) <= 0 Then
                            Throw New Exception("er_SalvaFile_insert_PROJECT_" & objTicket.Chiave)
                        End If
                    End If
                End If

                'Legami Ordine cont.lav <--> Ticket che richiedevano l'ordine interno
                If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", _
                                      ChiaveOrdine, ChiaveTicket, _
                                      "ORDINECONTOLAVORO", "TICKET", False) = False Then
                    ' The message uses "kprj" for the ticket key, so log entries for ticket links
                    ' can be told apart from DDT links ("kdt").
                    Throw New Exception("er_InserisciLegame_ko_" & ChiaveOrdine & "_kprj_" & ChiaveTicket)
                Else
                    ' Each linked ticket also gets its contract link refreshed: the old
                    ' contract-to-ticket link is deleted, then a ticket-to-contract link is
                    ' inserted.
                    If objTestataDaCicloPassivo.ContrattoRiferimento > 0 Then
                        Me.EliminaLegame(dbData, dbTransaction, "dt_legamipass", objTestataDaCicloPassivo.ContrattoRiferimento, "CONTRATTO", FunzioniLegami.TipiLegami.Entrambi, objTicket.Chiave, "TICKET", FunzioniLegami.FiltroLegame.Uguaglianza, False)
                        If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", objTicket.Chiave, objTestataDaCicloPassivo.ContrattoRiferimento, "TICKET", "CONTRATTO", False) = False Then
                            Throw New Exception("er_InserisciLegame TICKET:" & objTicket.Chiave & " CONTRATTO:" & objTestataDaCicloPassivo.ContrattoRiferimento)
                        End If
                    End If
                End If
            Next

            'Legami Ordine cont.lav <--> Ddt traporto
            For Each ChiaveDDT_String As String In StringWhereIn.Split(",")
                If (ChiaveDDT_String).Trim <> "" Then
                    ' The DDT key is passed as the string taken from StringWhereIn, not as an
                    ' Integer.
                    If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveOrdine, ChiaveDDT_String, "ORDINECONTOLAVORO", "DDTTRASPORTO", False) = False Then
                        Throw New Exception("er_InserisciLegame_ko_" & ChiaveOrdine & "_kdt_" & ChiaveDDT_String)
                    End If
                End If
            Next
            ' Commit makes all deletions and insertions visible together; the catch below undoes
            ' them if any step threw first.
            dbTransaction.Commit()
            Return True
        Catch ex As Exception
            ' Logs under the current user. Rollback runs only if the transaction had already been
            ' opened.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If dbTransaction IsNot Nothing Then
                dbTransaction.Rollback()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links the order to activities found in an_prod_cesp_ord, to invoices whose rows reference
    ''' the order and to DDTs found by order key. Unlike the first function, the order is the second
    ''' key in each link. The result is True on commit and False after logging and rollback.
    ''' </summary>
    Function RicalcolaLegamiCicloPass_OrdTer_Forward(ByRef dbData As OdbcConnection, _
                                              ByVal ChiaveOrdine As Integer)
        Dim dbTransaction As OdbcTransaction = Nothing
        Try
            Dim USADITTA As Boolean = True
            ' The USADITTA switch here comes from the "GestioneCespiti" parameter group, not
            ' "GestioneTicket" as in the first function.
            Dim Parametri As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneCespiti", "", True)
            If Parametri.ContainsKey("USADITTA") = True AndAlso Parametri.Item("USADITTA") <> "" Then
                USADITTA = Boolean.Parse(Parametri.Item("USADITTA"))
            End If
            Dim objFunzioniFattureFornitore As New FunzioniFattureFornitore(Me.Login)
            Dim objFunzioniDDTFornitore As New FunzioniDDTFornitore(Me.Login)
            Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Me.Login)
            Dim listaFattureFornitoreDaLegare As New ArrayList
            Dim listDDTFornitoreDaLegare As New ArrayList
            Dim listaAttivitàPraticaDaLegare As New ArrayList
            ' The brackets let the keyword String serve as the variable name. Only rows with
            ' TIPOCOSTO 3 for this order are read.
            Dim [String] As String = "SELECT CHIAVEATTIVITAPRATICA FROM an_prod_cesp_ord WHERE TIPOCOSTO =" & 3 & " AND CHIAVEORDINE = " & ChiaveOrdine
            If USADITTA = True Then
                [String] = [String] & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            Dim dbCommand As New OdbcCommand([String], dbData)
            If USADITTA = True Then
                ' The single ? placeholder exists only when USADITTA is True, so the parameter is
                ' added under the same condition.
                dbCommand.Parameters.AddWithValue("@DITTA", If(Me.Login.Azienda, ""))
            End If
            Dim dbAdapter As New OdbcDataAdapter(dbCommand)
            Dim dbTable As New DataTable
            dbAdapter.Fill(dbTable)
            Dim dbRow As IEnumerator = dbTable.Rows.GetEnumerator
            While dbRow.MoveNext
                If (dbRow.Current("CHIAVEATTIVITAPRATICA") & "").trim <> "" Then
                    If Integer.Parse((dbRow.Current("CHIAVEATTIVITAPRATICA") & "").trim) > 0 Then
                        ' Activity keys are stored as trimmed strings and deduplicated as strings.
                        ' The loop that links them declares Integer, so each key is converted back
                        ' when iterated.
                        If listaAttivitàPraticaDaLegare.Contains((dbRow.Current("CHIAVEATTIVITAPRATICA") & "").trim) = False Then
                            listaAttivitàPraticaDaLegare.Add((dbRow.Current("CHIAVEATTIVITAPRATICA") & "").trim)
                        End If
                    End If
                End If
            End While

            'carico testata e righe ordine da ciclo passivo di contolavoro
            Dim objTestataDaCicloPassivo As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(dbData, ChiaveOrdine)
            If objTestataDaCicloPassivo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)
            End If
            ' A Nothing result aborts, while an empty list simply yields no invoice links.
            Dim listaRigheFatture As ArrayList = objFunzioniFattureFornitore.RecuperaRigheFatturaFornitoreDaChiaveOrdine(dbData, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
            If listaRigheFatture Is Nothing Then
                Throw New Exception("er_RecuperaRigheFatturaFornitoreDaChiaveOrdine_" & ChiaveOrdine)
            End If
            For Each objRifFat As FunzioniFattureFornitore.RigaFattura In listaRigheFatture
                ' Only rows with a non-zero invoice key and TipoOrdine.ContoLavoro count; each
                ' invoice key is kept once however many rows it has.
                If objRifFat.ChiaveFattura <> 0 AndAlso objRifFat.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    If listaFattureFornitoreDaLegare.Contains(objRifFat.ChiaveFattura) = False Then
                        listaFattureFornitoreDaLegare.Add(objRifFat.ChiaveFattura)
                    End If
                End If
            Next
            ' The DDT keys are used as returned, with no deduplication step of their own.
            listDDTFornitoreDaLegare = objFunzioniDDTFornitore.RecuperaChiaviDDTFornitoreDaChiaveOrdine(dbData, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro)

            ' Inside the transaction, the cleanup passes TipiLegami.Figlio where the first
            ' function passes Entrambi. Every link inserted below puts the order in the second key
            ' position.
            dbTransaction = dbData.BeginTransaction
            'cancello tutti i legami  dell'ordine di cl passivo
            Me.EliminaLegame(dbData, dbTransaction, "dt_legamipass", ChiaveOrdine, "ORDINECONTOLAVORO", FunzioniLegami.TipiLegami.Figlio, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)

            'Legami DDT Fornitore <--> Ordine cont.lav
            For Each ChiaveDDTFornitore As Object In listDDTFornitoreDaLegare
                ' The DDT is the first key and the order the second, the reverse of the first
                ' function's layout.
                If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveDDTFornitore, ChiaveOrdine, "DDTFORNITORE", "ORDINECONTOLAVORO", False) = False Then
                    Throw New Exception("er_InserisciLegame_ORDINECONTOLAVORO_" & ChiaveOrdine & "_DDTFORNITORE_" & ChiaveDDTFornitore)
                End If
                If objTestataDaCicloPassivo.ContrattoRiferimento > 0 Then
                    ' Refreshes the contract link for each DDT: the old pair is deleted, then
                    ' DDT-to-contract is inserted, only when the header has a positive contract
                    ' key.
                    Me.EliminaLegame(dbData, dbTransaction, "dt_legamipass", objTestataDaCicloPassivo.ContrattoRiferimento, "CONTRATTO", FunzioniLegami.TipiLegami.Entrambi, ChiaveDDTFornitore, "DDTFORNITORE", FunzioniLegami.FiltroLegame.Uguaglianza, False)
                    If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveDDTFornitore, objTestataDaCicloPassivo.ContrattoRiferimento, "DDTFORNITORE", "CONTRATTO", False) = False Then
                        Throw New Exception("er_InserisciLegame DDTFORNITORE:" & ChiaveDDTFornitore & " CONTRATTO:" & objTestataDaCicloPassivo.ContrattoRiferimento)
                    End If
                End If
            Next
            'Legami Fatture Fornitore <--> Ordine cont.lav
            For Each ChiaveFatturaFornitore As Object In listaFattureFornitoreDaLegare
                ' Invoice links follow the same layout as DDT links: the invoice key first, the
                ' order key second.
                If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveFatturaFornitore, ChiaveOrdine, "FATTURAFORNITORE", "ORDINECONTOLAVORO", False) = False Then
                    Throw New Exception("er_InserisciLegame_ORDINECONTOLAVORO_" & ChiaveOrdine & "_FATTURAFORNITORE_" & ChiaveFatturaFornitore)
                End If
                If objTestataDaCicloPassivo.ContrattoRiferimento > 0 Then
                    ' Each invoice's contract link is rebuilt with the same delete-then-insert
                    ' pair used for DDTs.
                    Me.EliminaLegame(dbData, dbTransaction, "dt_legamipass", objTestataDaCicloPassivo.ContrattoRiferimento, "CONTRATTO", FunzioniLegami.TipiLegami.Entrambi, ChiaveFatturaFornitore, "FATTURAFORNITORE", FunzioniLegami.FiltroLegame.Uguaglianza, False)
                    If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveFatturaFornitore, objTestataDaCicloPassivo.ContrattoRiferimento, "FATTURAFORNITORE", "CONTRATTO", False) = False Then
                        Throw New Exception("er_InserisciLegame FATTURAFORNITORE:" & ChiaveFatturaFornitore & " CONTRATTO:" & objTestataDaCicloPassivo.ContrattoRiferimento)
                    End If
                End If
            Next

            ' Each activity is linked as "ATPR" to the order. On success, its contract link is
            ' refreshed in the same way.
            For Each ChiaveAttivitàPratica As Integer In listaAttivitàPraticaDaLegare
                If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveAttivitàPratica, ChiaveOrdine, "ATPR", "ORDINECONTOLAVORO", False) = False Then
                    Throw New Exception("er_InserisciLegame_ORDINECONTOLAVORO_" & ChiaveOrdine & "_ATPR_" & ChiaveAttivitàPratica)
                Else
                    If objTestataDaCicloPassivo.ContrattoRiferimento > 0 Then
                        Me.EliminaLegame(dbData, dbTransaction, "dt_legamipass", objTestataDaCicloPassivo.ContrattoRiferimento, "CONTRATTO", FunzioniLegami.TipiLegami.Entrambi, ChiaveAttivitàPratica, "ATPR", FunzioniLegami.FiltroLegame.Uguaglianza, False)
                        If Me.InserisciLegame(dbData, dbTransaction, "dt_legamipass", ChiaveAttivitàPratica, objTestataDaCicloPassivo.ContrattoRiferimento, "ATPR", "CONTRATTO", False) = False Then
                            Throw New Exception("er_InserisciLegame ATPR:" & ChiaveAttivitàPratica & " CONTRATTO:" & objTestataDaCicloPassivo.ContrattoRiferimento)
                        End If
                    End If
                End If
            Next
            ' Commit publishes all links at once. Any earlier throw leaves the order's previous
            ' links in place through the rollback in the catch below.
            dbTransaction.Commit()
            Return True
        Catch ex As Exception
            ' Errors are logged under the current user and surface to the caller only as a False
            ' result.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If dbTransaction IsNot Nothing Then
                dbTransaction.Rollback()
            End If
            Return False
        End Try
    End Function

End Class

End Namespace
