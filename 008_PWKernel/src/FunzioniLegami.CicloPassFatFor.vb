' Rebuilds the rows in dt_legamipass that tie one supplier invoice or down-payment invoice to its
' related documents. The method first reads the invoice rows and gathers the keys of linked DDTs,
' orders, contracts, job codes, tickets, reversed down-payment invoices and premiums into
' duplicate-free lists. It makes all of these reads before any transaction exists. Then it opens
' one transaction, deletes the invoice's old links and writes one link per collected key, so a
' failure at any step leaves the previous links in place. The enums and structure at the end
' describe link direction, key filters and a single link.
Imports System.Data.Odbc

Partial Public Class FunzioniLegami

#Region "Funzioni legami per ricalcolo"

    ''' <summary>
    ''' Returns True after a commit and False after any exception, which is logged. There is no As
    ''' clause, so the result comes back as an Object holding that Boolean. ChiaveFattura is the
    ''' invoice key, and TipoFattura picks both which rows are read and the type string stored on
    ''' every link.
    ''' </summary>
    Public Function RicalcolaLegamiCicloPass_FatFor(ByRef dbData As OdbcConnection, ByVal TipoFattura As FunzioniFattureFornitore.TipoFatturaFornitore, ByVal ChiaveFattura As Integer)
        Dim dbTrans As OdbcTransaction = Nothing
        Try
            Dim UsaDitta As Boolean = True
            ' USADITTA stays True when the parameter is missing or empty. Any text other than True
            ' or False makes Boolean.Parse throw, which ends in the Catch and returns False.
            Dim Param As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            If Param.ContainsKey("USADITTA") AndAlso Param.Item("USADITTA") <> "" Then UsaDitta = Boolean.Parse(Param.Item("USADITTA"))

            Dim objFunzioniFatFor As New FunzioniFattureFornitore(Login)
            Dim objFunzioniOrdAcq As New FunzioniOrdiniAcquisto(Login)
            Dim objFunzioniOrdCdl As New FunzioniOrdiniContoLavoro(Login)
            Dim objFunzioniTicket As New FunzioniTicket(Login, UsaDitta)
            Dim objFunzioniPremi As New FunzioniPremi(Login)

            ' Each ArrayList acts as an ordered set: every Add is guarded by Contains, so a key
            ' shared by several invoice rows yields a single link.
            Dim ListaDDT As New ArrayList
            Dim ListaOrdAcq As New ArrayList
            Dim ListaOrdCdl As New ArrayList
            Dim ListaAccontoStorni As New ArrayList
            Dim ListaAcconto As New ArrayList
            Dim ListaEffetti As New ArrayList
            Dim ListaCommesse As New ArrayList
            Dim ListaTicket As New ArrayList
            Dim ListaPremi As New ArrayList

            Dim Testata_OrdAcq As New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim Testata_OrdCdl As New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
            Dim Testata_Ticket As New FunzioniTicket.Ticket

            Dim strSQLTicket As String = ""
            Dim SQLComm As OdbcCommand = Nothing
            Dim SQLDataAdapter As OdbcDataAdapter = Nothing
            Dim SQLDataSet As DataTable = Nothing

            ' For any TipoFattura other than the two cases, strtipo stays empty and every list
            ' stays empty, so only the delete call further down runs.
            Dim strtipo As String = ""
            Select Case TipoFattura
                Case FunzioniFattureFornitore.TipoFatturaFornitore.FatturaFornitore
                    strtipo = "FATTURAFORNITORE"
                    Dim RigheFattura As ArrayList = objFunzioniFatFor.RecuperaRigheFatturaFornitore(dbData, ChiaveFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                    For Each RowFattura As FunzioniFattureFornitore.RigaFattura In RigheFattura

                        ' A zero DDT key means the row has no DDT.
                        If RowFattura.ChiaveDDT <> 0 Then
                            If Not ListaDDT.Contains(RowFattura.ChiaveDDT) Then ListaDDT.Add(RowFattura.ChiaveDDT)
                        End If

                        If RowFattura.ChiaveOrdine <> 0 Then
                            ' One ticket query runs for each row that has an order. Only tickets
                            ' whose STATO is null or empty are read. The TIPORIFERIMENTO filter is
                            ' added only for the two order types (3 for purchase orders, 5 for
                            ' contract-work orders).
                            strSQLTicket = "SELECT DISTINCT(CHIAVETICKET) FROM dt_ticket_att WHERE (STATO IS NULL OR STATO='') "
                            Select Case RowFattura.TipoOrdine
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                                    strSQLTicket &= " AND TIPORIFERIMENTO=" & 3
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro
                                    strSQLTicket &= " AND TIPORIFERIMENTO=" & 5
                            End Select
                            ' The ODBC driver binds ? placeholders by position, so the
                            ' AddWithValue calls below must stay in this order: DITTAORIGINE
                            ' first, then DITTA when UsaDitta is on.
                            strSQLTicket &= " AND DITTAORIGINE = ? "
                            strSQLTicket &= " AND (CHIAVETESTATARIFERIMENTO=" & RowFattura.ChiaveOrdine
                            ' On invoice rows a ticket matches either the order header key or the
                            ' order row key.
                            strSQLTicket &= " OR CHIAVERIGARIFERIMENTO=" & RowFattura.ChiaveRigaOrdine & ")"
                            If UsaDitta = True Then
                                strSQLTicket &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                            End If

                            SQLComm = New OdbcCommand(strSQLTicket, dbData)
                            ' Appending "" turns a Nothing company code into an empty string.
                            SQLComm.Parameters.AddWithValue("@DITTAORIGINE", Login.Azienda & "")
                            If UsaDitta = True Then SQLComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            SQLDataAdapter = New OdbcDataAdapter(SQLComm)
                            SQLDataSet = New DataTable
                            SQLDataAdapter.Fill(SQLDataSet)
                            SQLDataAdapter.Dispose()
                            SQLComm.Dispose()

                            For Each row As Object In SQLDataSet.Rows
                                ' Appending "" turns a DBNull key into "", and such rows are
                                ' skipped. For example, " 42 " trims to "42", parses to 42 and is
                                ' passed to RecuperaTicket. Non-numeric text makes Int32.Parse
                                ' throw, which aborts the whole recalculation.
                                If (row.Item("CHIAVETICKET") & "").trim <> "" AndAlso Int32.Parse((row.Item("CHIAVETICKET") & "").trim) > 0 Then
                                    Testata_Ticket = objFunzioniTicket.RecuperaTicket(dbData, Int32.Parse((row.Item("CHIAVETICKET") & "").trim))
                                    ' Only tickets whose header loads with a positive Chiave are
                                    ' linked.
                                    If Testata_Ticket.Chiave > 0 Then
                                        If Not ListaTicket.Contains(Testata_Ticket.Chiave) Then ListaTicket.Add(Testata_Ticket.Chiave)
                                    End If
                                End If
                            Next

                            ' An order header is fetched only the first time its key is seen. A
                            ' header that does not load throws before the transaction opens, so no
                            ' existing link is touched.
                            Select Case RowFattura.TipoOrdine
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                                    If Not ListaOrdAcq.Contains(RowFattura.ChiaveOrdine) Then
                                        ListaOrdAcq.Add(RowFattura.ChiaveOrdine)
                                        Testata_OrdAcq = objFunzioniOrdAcq.RecuperaTestataOrdineAcquisto(dbData, RowFattura.ChiaveOrdine)
                                        If Not Testata_OrdAcq.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & RowFattura.ChiaveOrdine)
                                        ' A positive ContrattoRiferimento on the order header is
                                        ' collected and later linked as CONTRATTO.
                                        If Testata_OrdAcq.ContrattoRiferimento > 0 AndAlso Not ListaEffetti.Contains(Testata_OrdAcq.ContrattoRiferimento) Then ListaEffetti.Add(Testata_OrdAcq.ContrattoRiferimento)
                                    End If
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro
                                    If Not ListaOrdCdl.Contains(RowFattura.ChiaveOrdine) Then
                                        ListaOrdCdl.Add(RowFattura.ChiaveOrdine)
                                        Testata_OrdCdl = objFunzioniOrdCdl.RecuperaTestataOrdineContoLavoro(dbData, RowFattura.ChiaveOrdine)
                                        If Not Testata_OrdCdl.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & RowFattura.ChiaveOrdine)
                                        If Testata_OrdCdl.ContrattoRiferimento > 0 AndAlso Not ListaEffetti.Contains(Testata_OrdCdl.ContrattoRiferimento) Then ListaEffetti.Add(Testata_OrdCdl.ContrattoRiferimento)
                                    End If
                            End Select
                        End If

                        ' In VB, a Nothing string compares equal to "", so rows with no job code
                        ' are skipped as well.
                        If RowFattura.CodiceCommessa <> "" Then
                            If Not ListaCommesse.Contains(RowFattura.CodiceCommessa) Then ListaCommesse.Add(RowFattura.CodiceCommessa)
                        End If
                    Next

                    ' Storno rows give the keys of earlier down-payment invoices that this invoice
                    ' reverses; they are later linked as FATTURAACCONTO.
                    Dim RigheFatt As ArrayList = objFunzioniFatFor.RecuperaRigheFatturaAccontoStornate(dbData, ChiaveFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    For Each RowFattura As FunzioniFattureFornitore.RigaFatturaAccontoStornata In RigheFatt

                        If Not ListaAccontoStorni.Contains(RowFattura.ChiaveFatturaAcconto) Then ListaAccontoStorni.Add(RowFattura.ChiaveFatturaAcconto)

                    Next

                    ' The returned list replaces the empty ListaPremi. dbTrans is still Nothing at
                    ' this point because the transaction opens only later.
                    ListaPremi = objFunzioniPremi.RecuperaListaPremiDaFattura(dbData, dbTrans, ChiaveFattura, FunzioniAnagrafiche.TipoCausale.Acquisto)
                Case FunzioniFattureFornitore.TipoFatturaFornitore.FatturaAcconto
                    strtipo = "FATTURAACCONTO"
                    ' Down-payment invoice rows add only tickets, orders and contracts. DDTs, job
                    ' codes, storni and premiums stay empty for this type.
                    Dim RigheFatt As ArrayList = objFunzioniFatFor.RecuperaRigheFatturaAcconto(dbData, ChiaveFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    For Each RowFattura As FunzioniFattureFornitore.RigaFatturaAcconto In RigheFatt

                        If RowFattura.ChiaveOrdine <> 0 Then
                            strSQLTicket = "SELECT DISTINCT(CHIAVETICKET) FROM dt_ticket_att WHERE (STATO IS NULL OR STATO='') "
                            Select Case RowFattura.TipoOrdine
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                                    strSQLTicket &= " AND TIPORIFERIMENTO=" & 3
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro
                                    strSQLTicket &= " AND TIPORIFERIMENTO=" & 5
                            End Select
                            strSQLTicket &= " AND DITTAORIGINE = ? "
                            ' Unlike invoice rows, down-payment rows match tickets on the order
                            ' header key alone.
                            strSQLTicket &= " AND CHIAVETESTATARIFERIMENTO=" & RowFattura.ChiaveOrdine
                            If UsaDitta = True Then
                                strSQLTicket &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                            End If

                            SQLComm = New OdbcCommand(strSQLTicket, dbData)
                            SQLComm.Parameters.AddWithValue("@DITTAORIGINE", Login.Azienda & "")
                            If UsaDitta = True Then SQLComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                            SQLDataAdapter = New OdbcDataAdapter(SQLComm)
                            SQLDataSet = New DataTable
                            SQLDataAdapter.Fill(SQLDataSet)

                            For Each row As Object In SQLDataSet.Rows
                                If (row.Item("CHIAVETICKET") & "").trim <> "" AndAlso Int32.Parse((row.Item("CHIAVETICKET") & "").trim) > 0 Then
                                    Testata_Ticket = objFunzioniTicket.RecuperaTicket(dbData, Int32.Parse((row.Item("CHIAVETICKET") & "").trim))
                                    If Testata_Ticket.Chiave > 0 Then
                                        If Not ListaTicket.Contains(Testata_Ticket.Chiave) Then ListaTicket.Add(Testata_Ticket.Chiave)
                                    End If
                                End If
                            Next

                            Select Case RowFattura.TipoOrdine
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                                    If Not ListaOrdAcq.Contains(RowFattura.ChiaveOrdine) Then
                                        ListaOrdAcq.Add(RowFattura.ChiaveOrdine)
                                        Testata_OrdAcq = objFunzioniOrdAcq.RecuperaTestataOrdineAcquisto(dbData, RowFattura.ChiaveOrdine)
                                        If Not Testata_OrdAcq.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & RowFattura.ChiaveOrdine)
                                        If Testata_OrdAcq.ContrattoRiferimento > 0 AndAlso Not ListaEffetti.Contains(Testata_OrdAcq.ContrattoRiferimento) Then ListaEffetti.Add(Testata_OrdAcq.ContrattoRiferimento)
                                    End If
                                Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro
                                    If Not ListaOrdCdl.Contains(RowFattura.ChiaveOrdine) Then
                                        ListaOrdCdl.Add(RowFattura.ChiaveOrdine)
                                        Testata_OrdCdl = objFunzioniOrdCdl.RecuperaTestataOrdineContoLavoro(dbData, RowFattura.ChiaveOrdine)
                                        If Not Testata_OrdCdl.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & RowFattura.ChiaveOrdine)
                                        If Testata_OrdCdl.ContrattoRiferimento > 0 AndAlso Not ListaEffetti.Contains(Testata_OrdCdl.ContrattoRiferimento) Then ListaEffetti.Add(Testata_OrdCdl.ContrattoRiferimento)
                                    End If
                            End Select
                        End If

                    Next
            End Select

            ' The transaction starts only after every read, so the delete and all inserts below
            ' commit or roll back together.
            dbTrans = dbData.BeginTransaction()

            ' Removes the invoice's existing links of this type in both directions. The inserts
            ' that follow recreate them from scratch, so running the method again gives the same
            ' set.
            EliminaLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, strtipo, FunzioniLegami.TipiLegami.Entrambi, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)

            For Each ListaCod As String In ListaCommesse
                ' A False from InserisciLegame is turned into an exception so the Catch rolls back
                ' every delete and insert already made.
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, ListaCod, strtipo, "COMMESSA", False) Then Throw New Exception("er_InserisciLegame FatturaFornitore:" & ChiaveFattura & " COMMESSA:" & ListaCod & "")
            Next
            ' The lists hold the Integer keys added above, so each element converts directly to
            ' the loop variable.
            For Each ListaCod As Integer In ListaDDT
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, ListaCod, strtipo, "DDTFORNITORE", False) Then Throw New Exception("er_InserisciLegame")
            Next
            For Each ListaCod As Integer In ListaAccontoStorni
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, ListaCod, strtipo, "FATTURAACCONTO", False) Then Throw New Exception("er_InserisciLegame")
            Next
            For Each ListaCod As Integer In ListaOrdCdl
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, ListaCod, strtipo, "ORDINECONTOLAVORO", False) Then Throw New Exception("er_InserisciLegame")
            Next
            For Each ListaCod As Integer In ListaOrdAcq
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, ListaCod, strtipo, "ORDINEACQUISTO", False) Then Throw New Exception("er_InserisciLegame")
            Next
            For Each ListaCod As Integer In ListaEffetti
                ' The contract–invoice link is deleted with the contract as the main key before
                ' being reinserted with the invoice as the main key. This keeps a single row per
                ' contract.
                EliminaLegame(dbData, dbTrans, "dt_legamipass", ListaCod, "CONTRATTO", FunzioniLegami.TipiLegami.Entrambi, ChiaveFattura, strtipo, FunzioniLegami.FiltroLegame.Uguaglianza, False)
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, ListaCod, strtipo, "CONTRATTO", False) Then Throw New Exception("er_InserisciLegame")
            Next
            For Each ListaCod As Integer In ListaTicket
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ChiaveFattura, ListaCod, strtipo, "TICKET", False) Then Throw New Exception("er_InserisciLegame")
            Next
            For Each ListaCod As Integer In ListaPremi
                ' Premium links are written the other way round: the premium key and PREMIO come
                ' first, and the invoice key and strtipo come second.
                If Not InserisciLegame(dbData, dbTrans, "dt_legamipass", ListaCod, ChiaveFattura, "PREMIO", strtipo, False) Then Throw New Exception("er_InserisciLegame")
            Next

            ' The commit happens only after every insert has succeeded.
            dbTrans.Commit()

            Return True
        Catch ex As Exception
            ' dbTrans is Nothing when the failure happens during the reading phase, and then there
            ' is nothing to roll back.
            Utility.LogRecord(ex, Login.Utente)
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Chooses how a key is compared when links are filtered. TipoDocLegato is an alias with the
    ''' same value as Uguaglianza, which the recalculation passes for exact matches.
    ''' </summary>
    Public Enum FiltroLegame As Integer
        Uguaglianza = 0
        IniziaCon = 1
        FinisceCon = 2
        Contiente = 3
        TipoDocLegato = Uguaglianza
    End Enum

    ''' <summary>
    ''' One link: the other document's code and type, whether it was entered manually, and its
    ''' direction relative to the document being viewed.
    ''' </summary>
    Public Structure Legame
        Public Codice As String
        Public Tipo As String
        Public Manuale As Boolean
        Public Relazione As FunzioniLegami.TipiLegami
    End Structure

    ''' <summary>
    ''' Direction of a link as seen from one document. Entrambi is passed to the delete calls above
    ''' to cover both directions.
    ''' </summary>
    Public Enum TipiLegami As Integer
        Padre = 0
        Figlio = 1
        Entrambi = 2
        ' The links the kernel writes put the later document in PADRE, so a document's own later documents have it as FIGLIO.
        Contiene = Figlio
    End Enum

End Class
