' Rebuilds the dt_legamipass rows that link a transport DDT or a supplier DDT to the documents it
' refers to, using one ODBC transaction per method. The first two methods gather distinct keys
' from the DDT rows before opening the transaction. They then delete the DDT's existing links
' through EliminaLegame and recreate them one by one through InserisciLegame, throwing on the
' first failed insert. The Forward variant opens its transaction before reading supplier invoice
' rows and rebuilds only invoice links. On error each method logs the exception, rolls back if a
' transaction was opened, and returns False; otherwise it returns True after commit.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniLegami

#Region "Trasferimento"

    'Chiave DDT Da Legare
    Public Function RicalcolaLegamiCicloPass_DDTTras(ByRef dbData As OdbcConnection, ByVal ChiaveDDT As Integer)
        ' Stays Nothing until BeginTransaction, so the Catch block rolls back only when the
        ' failure comes after the transaction was opened; errors during the initial read just log
        ' and return False.
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Dim IntestazioneOrdineContoLavoro As String = ""
            ' Only rows with a work order key above zero or a non-empty job code are read, with
            ' the DDT key concatenated into the SQL as an integer. The command gets a Nothing
            ' transaction because the transaction is opened only after this read.
            Dim SqlSrcOrdiniContoLavoro As String = "SELECT CHIAVEORDINECONTOLAVORO, CODICECOMMESSA FROM dt_ddttra_rows WHERE CHIAVEDDT =" & ChiaveDDT & " AND (" &
             "CHIAVEORDINECONTOLAVORO > 0 OR CODICECOMMESSA <> '')"
            Dim cmdSel As New OdbcCommand(SqlSrcOrdiniContoLavoro, dbData, Transazione)
            Dim adpSel As New OdbcDataAdapter(cmdSel)
            Dim dtbSel As New DataTable
            adpSel.Fill(dtbSel)
            Dim enmMovimentiMagazzino As System.Collections.IEnumerator = dtbSel.Rows.GetEnumerator
            Dim listaCommesse As New ArrayList
            While enmMovimentiMagazzino.MoveNext
                ''Determino lista ORDINI CdL
                If enmMovimentiMagazzino.Current("CHIAVEORDINECONTOLAVORO") > 0 Then
                    ' Keys build up as a comma-terminated string, and the search puts a comma
                    ' before both sides so only whole keys match. Example: with "12,5," the text
                    ' searched is ",12,5,"; key 5 finds ",5," and is skipped, while key 2 finds
                    ' nothing inside ",12," and is appended.
                    If ("," & IntestazioneOrdineContoLavoro).IndexOf("," & enmMovimentiMagazzino.Current("CHIAVEORDINECONTOLAVORO") & ",") = -1 Then
                        IntestazioneOrdineContoLavoro &= enmMovimentiMagazzino.Current("CHIAVEORDINECONTOLAVORO") & ","
                    End If
                End If

                'Determino lista COMMESSE
                If enmMovimentiMagazzino.Current("CODICECOMMESSA") <> "" Then
                    ' Job codes are kept distinct, so each job gets one link however many rows
                    ' share it.
                    If Not listaCommesse.Contains(enmMovimentiMagazzino.Current("CODICECOMMESSA")) Then listaCommesse.Add(enmMovimentiMagazzino.Current("CODICECOMMESSA"))
                End If
            End While

            'Rimozione ultima virgola (aggiunta all'ultimo valore dell'lista Ordine)
            If IntestazioneOrdineContoLavoro.EndsWith(",") Then
                ' Drops the trailing comma so "12,5," becomes "12,5"; when no order was found the
                ' string stays empty and the later Split yields a single empty element.
                IntestazioneOrdineContoLavoro = IntestazioneOrdineContoLavoro.Remove(IntestazioneOrdineContoLavoro.Length - 1, 1)
            End If

            'APERTURA TRANSAZIONE - ELIMINA TUTTO
            Transazione = dbData.BeginTransaction
            ' Clears the transport DDT's existing links (TipiLegami.Entrambi) before rebuilding,
            ' so the result reflects only the current rows; a later failure rolls this delete back
            ' as well.
            EliminaLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, "DDTTRASPORTO", TipiLegami.Entrambi, "", "", FiltroLegame.Uguaglianza, False)

            ' The job code is passed as the first key with type COMMESSA and the DDT second, the
            ' reverse of the argument layout used for supplier DDT links below.
            For Each chiaveCommessa As String In listaCommesse
                If Not InserisciLegame(dbData, Transazione, "dt_legamipass", chiaveCommessa, ChiaveDDT,
                     "COMMESSA", "DDTTRASPORTO", False) Then Throw New Exception("er_InserisciLegame DDTTRASPORTO:" & ChiaveDDT & " COMMESSA:" & chiaveCommessa & "")
            Next

            'Inserimento Legami
            For Each Ordine As String In IntestazioneOrdineContoLavoro.Split(",")
                ' Skips the empty element produced by splitting an empty list; If() also covers a
                ' Nothing element.
                If If(Ordine, "").Trim <> "" Then
                    If Not InserisciLegame(dbData, Transazione, "dt_legamipass",
                         Ordine, ChiaveDDT, "ORDINECONTOLAVORO", "DDTTRASPORTO", False) Then Throw New Exception("er_InserisciLegame_ko_" & Ordine & "_kdt_" & ChiaveDDT)
                End If
            Next

            'COMMIT TRANSAZIONE - TUTTO ANDATO A BUON FINE
            Transazione.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Rolling back undoes the delete together with any inserts already made, so the DDT is
            ' never left with a partial link set.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally

        End Try
    End Function


    'Chiave DDT Da Legare
    Public Function RicalcolaLegamiCicloPass_DDTFor(ByRef dbData As OdbcConnection, ByVal ChiaveDDT As Integer)
        Dim Transazione As OdbcTransaction = Nothing
        Try
            'Recupero Ditte Utilizzatrici
            Dim UsaditteTick As Boolean = True
            ' UsaditteTick defaults to True and changes only when USADITTA is present and
            ' non-empty. Boolean.Parse throws on any text other than True or False (in any case),
            ' which reaches Catch and returns False before a transaction exists.
            Dim parameters As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneTicket", "", True)
            If parameters.ContainsKey("USADITTA") AndAlso parameters("USADITTA") <> "" Then UsaditteTick = Boolean.Parse(parameters("USADITTA"))

            Dim funDDTFor As New FunzioniDDTFornitore(Login)
            Dim funOA As New FunzioniOrdiniAcquisto(Login)
            Dim funOCL As New FunzioniOrdiniContoLavoro(Login)
            Dim funTic As New FunzioniTicket(Login, UsaditteTick)
            Dim funRec As New FunzioniReclami(Login, Nothing)


            ' Each list collects distinct keys across all DDT rows; every Add is preceded by
            ' Contains so no link is inserted twice.
            Dim listaContratto As New ArrayList
            Dim listaOA As New ArrayList
            Dim listaOCL As New ArrayList
            Dim listaCommesse As New ArrayList
            Dim listaTicket As New ArrayList

            Dim TestataOrdineAcquisto As New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim TestataOrdineContoLavoro As New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
            Dim Ticket As FunzioniTicket.Ticket = Nothing

            'ROWS
            Dim DBRFor As ArrayList = funDDTFor.RecuperaRigheDDTFornitore(dbData, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, True, "", "", "", "")

            ' Rows are loaded before the transaction opens. Each row adds tickets and an order
            ' header only when it refers to an order, and adds its job code whether or not it
            ' does.
            For Each RigaOrigine In DBRFor
                Dim RigaDocumento As FunzioniDDTFornitore.RigaDDT = CType(RigaOrigine, FunzioniDDTFornitore.RigaDDT)

                If RigaDocumento.ChiaveOrdine <> 0 Then
                    'RecuperaLegameTicket
                    Dim sqlSelT As String = "SELECT DISTINCT(CHIAVETICKET) FROM dt_ticket_att WHERE (STATO IS NULL OR STATO='') "
                    ' The TIPORIFERIMENTO filter is added only for these two order types; for any
                    ' other type the query does not filter on it.
                    Select Case RigaDocumento.TipoOrdine
                        Case TipoOrdine.OrdineAC
                            sqlSelT &= " AND TIPORIFERIMENTO=" & 3
                        Case TipoOrdine.OrdineCL
                            sqlSelT &= " AND TIPORIFERIMENTO=" & 5
                    End Select
                    ' ODBC placeholders are positional, so parameters must be added in the order
                    ' of the question marks: DITTAORIGINE first, then DITTA only when UsaditteTick
                    ' added its placeholder.
                    sqlSelT &= " AND DITTAORIGINE = ? "
                    ' A ticket matches on either the order header key or the order row key.
                    sqlSelT &= " AND (CHIAVETESTATARIFERIMENTO=" & RigaDocumento.ChiaveOrdine & " OR CHIAVERIGARIFERIMENTO=" & RigaDocumento.ChiaveRigaOrdine & ")"
                    If UsaditteTick Then sqlSelT &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

                    Dim cmdSelT As New OdbcCommand(sqlSelT, dbData)
                    cmdSelT.Parameters.AddWithValue("@DITTAORIGINE", Login.Azienda & "")
                    If UsaditteTick Then cmdSelT.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    Dim dtaSelT As New OdbcDataAdapter(cmdSelT)
                    Dim dtbSelT As New DataTable
                    dtaSelT.Fill(dtbSelT)

                    Dim enmTicket As System.Collections.IEnumerator = dtbSelT.Rows.GetEnumerator
                    While enmTicket.MoveNext
                        ' Blank or non-positive keys are skipped; a non-numeric value makes
                        ' Int32.Parse throw and aborts the whole recalculation.
                        If (enmTicket.Current("CHIAVETICKET") & "").Trim <> "" AndAlso (Int32.Parse((enmTicket.Current("CHIAVETICKET") & "").Trim)) > 0 Then
                            Ticket = funTic.RecuperaTicket(dbData, (Int32.Parse((enmTicket.Current("CHIAVETICKET") & "").Trim)))

                            ' A ticket is linked only when RecuperaTicket returns a positive key,
                            ' and each key only once.
                            If Ticket.Chiave > 0 Then
                                If Not listaTicket.Contains(Ticket.Chiave) Then listaTicket.Add(Ticket.Chiave)
                            End If
                        End If
                    End While

                    'RecuperaLegameTestata
                    Select Case RigaDocumento.TipoOrdine
                        Case TipoOrdine.OrdineAC
                            ' The header is fetched only the first time an order key appears, so
                            ' rows of the same order cost one lookup. A header key of zero or less
                            ' throws, and the method returns False with no links changed.
                            If Not listaOA.Contains(RigaDocumento.ChiaveOrdine) Then
                                listaOA.Add(RigaDocumento.ChiaveOrdine)
                                TestataOrdineAcquisto = funOA.RecuperaTestataOrdineAcquisto(dbData, RigaDocumento.ChiaveOrdine)
                                If TestataOrdineAcquisto.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & RigaDocumento.ChiaveOrdine)
                                Else
                                    ' A contract referenced by the order header is collected as
                                    ' well, so the DDT is linked to contracts through its orders.
                                    If TestataOrdineAcquisto.ContrattoRiferimento > 0 Then
                                        If Not listaContratto.Contains(TestataOrdineAcquisto.ContrattoRiferimento) Then listaContratto.Add(TestataOrdineAcquisto.ContrattoRiferimento)
                                    End If
                                End If
                            End If
                        Case TipoOrdine.OrdineCL
                            If Not listaOCL.Contains(RigaDocumento.ChiaveOrdine) Then
                                listaOCL.Add(RigaDocumento.ChiaveOrdine)
                                TestataOrdineContoLavoro = funOCL.RecuperaTestataOrdineContoLavoro(dbData, RigaDocumento.ChiaveOrdine)
                                If TestataOrdineContoLavoro.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & RigaDocumento.ChiaveOrdine)
                                Else
                                    If TestataOrdineContoLavoro.ContrattoRiferimento > 0 Then
                                        If Not listaContratto.Contains(TestataOrdineContoLavoro.ContrattoRiferimento) Then listaContratto.Add(TestataOrdineContoLavoro.ContrattoRiferimento)
                                    End If
                                End If
                            End If
                    End Select
                End If

                'RecuperaLegameCommessa
                If RigaDocumento.CodiceCommessa <> "" Then
                    If Not listaCommesse.Contains(RigaDocumento.CodiceCommessa) Then listaCommesse.Add(RigaDocumento.CodiceCommessa)
                End If
            Next

            'APERTURA TRANSAZIONE - ELIMINA TUTTO ED INSERISCE I NUOVI LEGAMI
            Transazione = dbData.BeginTransaction
            ' Removes the supplier DDT's existing links (Entrambi) before any of the inserts
            ' below.
            EliminaLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, "DDTFORNITORE", TipiLegami.Entrambi, "", "", FiltroLegame.Uguaglianza, False)

            For Each Commessa As String In listaCommesse
                If Not InserisciLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, Commessa,
                     "DDTFORNITORE", "COMMESSA", False) Then Throw New Exception("er_InserisciLegame FatturaFornitore:" & ChiaveDDT & " COMMESSA:" & Commessa & "")
            Next
            ' Here the DDT is the first key and type and the order second; jobs, contracts,
            ' tickets and claims use the same layout.
            For Each Ordine As Integer In listaOA
                If Not InserisciLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, Ordine,
                     "DDTFORNITORE", "ORDINEACQUISTO", False) Then Throw New Exception("er_InserisciLegame")
            Next
            For Each Ordine As Integer In listaOCL
                If Not InserisciLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, Ordine,
                     "DDTFORNITORE", "ORDINECONTOLAVORO", False) Then Throw New Exception("er_InserisciLegame")
            Next

            For Each Contratto As Integer In listaContratto
                ' This delete is keyed on the contract, with the DDT as second filter. It is
                ' separate from the DDT-keyed delete above and runs before each DDT-to-contract
                ' insert.
                EliminaLegame(dbData, Transazione, "dt_legamipass", Contratto, "CONTRATTO", TipiLegami.Entrambi, ChiaveDDT, "DDTFORNITORE", FiltroLegame.Uguaglianza, False)
                If Not InserisciLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, Contratto,
                     "DDTFORNITORE", "CONTRATTO", False) Then Throw New Exception("er_InserisciLegame")
            Next

            For Each chiaveTicket As Integer In listaTicket
                If Not InserisciLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, chiaveTicket,
                     "DDTFORNITORE", "TICKET", False) Then Throw New Exception("er_InserisciLegame")
            Next

            'recupero reclami associati
            Dim listaReclami As ArrayList = funRec.RecuperaListaChiaviReclamiDaDDTFor(dbData, Transazione, ChiaveDDT, 0)
            ' Claim keys are read inside the open transaction; Nothing or an empty list adds no
            ' claim links.
            If listaReclami IsNot Nothing AndAlso listaReclami.Count > 0 Then
                For Each reclamo As Integer In listaReclami
                    If Not InserisciLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, reclamo, "DDTFORNITORE", "RECLAMO", False) Then
                        Throw New Exception("er_InserisciLegame DDTFORN: " & ChiaveDDT & " AND RECLAMO:" & reclamo)
                    End If
                Next
            End If

            'COMMIT TRANSAZIONE - TUTTO ANDATO A BUON FINE
            Transazione.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Rebuilds only the links between supplier invoices and this DDT, found through invoice rows
    ''' that carry the DDT key.
    ''' </summary>
    Public Function RicalcolaLegamiCicloPass_DDTFor_Forward(ByRef dbData As OdbcConnection, ByVal ChiaveDDT As Integer)
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Dim funFF As New FunzioniFattureFornitore(Login)

            Dim listaFattureFornitore As New ArrayList
            Dim listaContratto As New ArrayList
            Dim DBRFatture As ArrayList

            ' Unlike the other two methods, this one opens the transaction before reading and
            ' reads the invoice rows through it.
            Transazione = dbData.BeginTransaction
            DBRFatture = funFF.RecuperaRigheFatturaFornitoreDaChiaveDDT(dbData, Transazione, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            ' A Nothing result counts as a failure and is rolled back; an empty list instead
            ' deletes the links and inserts none.
            If DBRFatture Is Nothing Then
                Throw New Exception("er_RecuperaRigheFatturaFornitoreDaChiaveOrdine_" & ChiaveDDT)
            End If
            For Each RigaOrigine In DBRFatture
                Dim RigaDocumento As FunzioniFattureFornitore.RigaFattura = CType(RigaOrigine, FunzioniFattureFornitore.RigaFattura)

                ' Rows with invoice key 0 are ignored, and the rest are reduced to distinct
                ' invoice keys.
                If RigaDocumento.ChiaveFattura <> 0 Then
                    If Not listaFattureFornitore.Contains(RigaDocumento.ChiaveFattura) Then
                        listaFattureFornitore.Add(RigaDocumento.ChiaveFattura)
                    End If
                End If
            Next

            ' Passes TipiLegami.Figlio rather than Entrambi, so only that kind of link for the DDT
            ' is deleted before the invoice links are reinserted.
            EliminaLegame(dbData, Transazione, "dt_legamipass", ChiaveDDT, "DDTFORNITORE", TipiLegami.Figlio, "", "", FiltroLegame.Uguaglianza, False)
            For Each itm In listaFattureFornitore
                ' The invoice key goes first with FATTURAFORNITORE and the DDT second; the first
                ' failed insert throws, and the rollback also undoes the delete.
                If InserisciLegame(dbData, Transazione, "dt_legamipass", itm, ChiaveDDT, "FATTURAFORNITORE", "DDTFORNITORE", False) = False Then
                    Throw New Exception("er_InserisciLegame_DDTFORNITORE_" & ChiaveDDT & "_FATTURAFORNITORE_" & itm)
                End If
            Next

            'COMMIT TRANSAZIONE - TUTTO ANDATO A BUON FINE
            Transazione.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally

        End Try
    End Function
#End Region

End Class
