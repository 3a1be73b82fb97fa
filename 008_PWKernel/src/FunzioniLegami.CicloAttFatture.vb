' Rebuilds the stored links between a sales invoice or a proforma invoice and the documents it
' derives from. Each method runs in its own ODBC transaction begun on the connection passed in, so
' that connection must already be open. Each method first gathers the distinct related keys by
' reading invoice rows and related records. It then deletes the invoice's existing links and
' inserts one link per key through EliminaLegame and InserisciLegame. Any failure throws into the
' Catch block, which logs, rolls back and returns False; otherwise the transaction commits and the
' method returns True.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniLegami


    ''' <summary>
    ''' All lookups run before any deletion, and all inserts run after the deletions, so the new
    ''' links are never removed by the same call. Every read and write receives DBTran, so a failure
    ''' at any step undoes the whole rebuild.
    ''' </summary>
    Public Function RicalcolaLegamiCicloAtt_FatVen(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean
        ' Declared outside Try so the Catch block can reach it; it stays Nothing only if
        ' BeginTransaction itself fails, and then there is nothing to roll back.
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBTran = DBData.BeginTransaction()

            Dim Anag As New FunzioniAnagrafiche(Login)
            Dim Ord As New FunzioniOrdiniVendita(Login)
            Dim All As New FunzioniAllestimentiVendita(Login)
            Dim pack As New FunzioniPackingList(Login)
            Dim fatt As New FunzioniFattureVendita(Login)
            Dim Premio As New FunzioniPremi(Login)
            Dim rec As New FunzioniReclami(Login)
            Dim rsCom As New FunzioniResiComm(Login)
            ' These ArrayLists act as ordered sets: each add is guarded by Contains, so each key
            ' gets exactly one link even when many rows repeat it.
            Dim ChiaveOfferta As New System.Collections.ArrayList
            Dim ChiaveOrdine As New System.Collections.ArrayList
            Dim ChiaveAllestimento As New System.Collections.ArrayList
            Dim ChiavePacking As New System.Collections.ArrayList
            Dim ChiaveDDT As New System.Collections.ArrayList
            Dim ListaPremi As New System.Collections.ArrayList


            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = fatt.RecuperaTestataFatturaVendita(DBData, DBTran, ChiaveFattura)
            ' A key of zero or less is the sign that no invoice header was found.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
            End If

            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = Anag.RecuperaCausaleVendita(DBData, DBTran, TestataFattura.Causale)
            ' Concatenating "" turns a Nothing code into an empty string so Trim cannot fail; an
            ' empty code means the sale reason was not found.
            If (CausaleVendita.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
            End If

            ListaPremi = Premio.RecuperaListaPremiDaFattura(DBData, DBTran, ChiaveFattura, FunzioniAnagrafiche.TipoCausale.Vendita)


            Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine = Nothing

            Dim ListaRighe As System.Collections.ArrayList = fatt.RecuperaRigheFatturaVendita(DBData, DBTran, TestataFattura.Chiave)

            ' Each invoice row can add an order, a DDT and an offer key. For example, rows
            ' pointing to orders 10, 10 and 12 leave ChiaveOrdine holding 10 and 12.
            For Each riga As FunzioniFattureVendita.RigaFattura In ListaRighe
                'Se è riga di riferimento Ordine
                If riga.ChiaveOrdine <> 0 Then
                    If Not ChiaveOrdine.Contains(riga.ChiaveOrdine) Then ChiaveOrdine.Add(riga.ChiaveOrdine)
                End If

                If riga.ChiaveDDT <> 0 Then
                    If Not ChiaveDDT.Contains(riga.ChiaveDDT) Then ChiaveDDT.Add(riga.ChiaveDDT)
                End If

                'Se riga è un riferimento a offerta cerco chiave offerta
                If riga.ChiaveRigaOrdine > 0 Then
                    ' The offer key is not on the invoice row, so it is reached through the order
                    ' row. This costs one read per row with an order-row key, repeats included.
                    RigaOrdine = Ord.RecuperaRigaOrdineVendita(DBData, DBTran, riga.ChiaveRigaOrdine)

                    If RigaOrdine.ChiaveOfferta > 0 Then
                        If Not ChiaveOfferta.Contains(RigaOrdine.ChiaveOfferta) Then ChiaveOfferta.Add(RigaOrdine.ChiaveOfferta)
                    End If

                End If


            Next

            'Cicio le righe del ddt associato a chiave packing
            Dim ChiaveConAllestimento As Integer = 0
            Dim RigaPacking As FunzioniPackingList.TestataPackingList = Nothing
            For Each RDDT As Integer In ChiaveDDT
                ' Each distinct DDT is looked up as a packing-type DDT; a DDT without a packing
                ' list comes back with Chiave zero or less and is skipped.
                RigaPacking = pack.RecuperaPackingListDaChiaveDDT(DBData, DBTran, RDDT, TelnoVan.TelnoVan.TipoDDT.VenditaPack)
                If RigaPacking.Chiave > 0 Then
                    If Not ChiavePacking.Contains(RigaPacking.Chiave) Then ChiavePacking.Add(RigaPacking.Chiave)
                End If
            Next

            'Ciclo le righe del ddt associato à chiave allestimento
            Dim TestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita = Nothing
            ' Second pass over the same DDT keys, this time collecting outfitting headers. A DDT
            ' can yield both a packing list and an outfitting.
            For Each RDDT As Integer In ChiaveDDT
                TestataAllestimento = All.RecuperaTestataAllestimentoVenditaDaChiaveDDT(DBData, DBTran, RDDT)
                If TestataAllestimento.Chiave > 0 Then
                    If Not ChiaveAllestimento.Contains(TestataAllestimento.Chiave) Then ChiaveAllestimento.Add(TestataAllestimento.Chiave)
                End If
            Next

            'Recupero chiave fatture di acconto
            Dim ListaFatAcc As New System.Collections.ArrayList
            ' ODBC binds "?" placeholders by position, so the parameter name below is ignored and
            ' only the order of parameters matters. DISTINCT and the <>0 filter keep each advance
            ' invoice once and drop empty references.
            Dim cmdSelFatAcc As New Odbc.OdbcCommand("SELECT DISTINCT CHIAVEFATTURAACCONTO FROM dt_fatven_acco WHERE CHIAVEFATTURA=?" &
                                                     " AND CHIAVEFATTURAACCONTO<>0", DBData, DBTran)
            cmdSelFatAcc.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
            Dim DataAdSelFatAcc As New Odbc.OdbcDataAdapter(cmdSelFatAcc)
            Dim RigheSelFatAcc As New DataTable
            DataAdSelFatAcc.Fill(RigheSelFatAcc)


            For Each DRConto As DataRow In RigheSelFatAcc.Rows
                ListaFatAcc.Add(DRConto("CHIAVEFATTURAACCONTO"))
            Next

            Dim ListaChiaviResiNotaCredito As List(Of Integer) = rsCom.RecuperaChiaviResiDaNotaCredito(DBData, DBTran, TestataFattura.Chiave)

            ' Nothing from this lookup is treated as a failure. An empty list just means there are
            ' no returns, and the loop at the end then adds nothing.
            If ListaChiaviResiNotaCredito Is Nothing Then
                Throw New Exception("er_RecuperaChiaviResiDaNotaCredito " & TestataFattura.Chiave)
            End If

            'Elimina legami figlio dalle fatture verso reclami e resi
            If EliminaLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, "FATTURAVENDITA", TipiLegami.Padre) < 0 Then
                ' A negative count is the failure signal; zero or more is accepted. This call uses
                ' Padre and the next uses Figlio, so the invoice's dt_legami links are cleared in
                ' both roles.
                Throw New Exception("er_EliminaLegamePadre_" & TestataFattura.Chiave)
            End If

            'Elimina legami padre dalle fatture verso reclami e resi
            If EliminaLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, "FATTURAVENDITA", TipiLegami.Figlio) < 0 Then
                Throw New Exception("er_EliminaLegameFiglio_" & TestataFattura.Chiave)
            End If

            'Elimina i Legami di tipo Figlio provenienti da un PREMIO
            If EliminaLegame(DBData, DBTran, "dt_legamipass", TestataFattura.Chiave, "FATTURAVENDITA", TipiLegami.Figlio, , "PREMIO") < 0 Then
                ' The extra argument limits this deletion on dt_legamipass to links tied to
                ' PREMIO. These are the links rebuilt by the premium loop further down, where the
                ' invoice is the child.
                Throw New Exception("er_EliminaLegamePassFiglio_" & TestataFattura.Chiave)
            End If

            'Creo legame fatture e offerta
            'Creo legame fatture e ordine
            'Creo legame fatture e allestimento 
            'Creo legame fatture e Lista DDT
            'Creo il legame fatture e packing list 
            For Each RigaOfferta As Integer In ChiaveOfferta
                ' In these loops the invoice is the first key and the related document the second.
                ' A False from InserisciLegame aborts the whole rebuild.
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, RigaOfferta,
                                              "FATTURAVENDITA", "OFFERTAVENDITA") Then
                    Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " OFFERTAVENDITA:" & RigaOfferta & "")
                End If
            Next

            For Each KOrdine As Integer In ChiaveOrdine
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, KOrdine,
                                              "FATTURAVENDITA", "ORDINEVENDITA") Then
                    Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " ORDINEVENDITA:" & KOrdine & "")
                End If
            Next

            For Each RigaAllestimento As Integer In ChiaveAllestimento
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, RigaAllestimento,
                                              "FATTURAVENDITA", "ALLESTIMENTOVENDITA") Then
                    Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " ALLESTIMENTOVENDITA:" & RigaAllestimento & "")
                End If
            Next

            For Each RigaDDT As Integer In ChiaveDDT
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, RigaDDT,
                                              "FATTURAVENDITA", "DDTVENDITA") Then
                    Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " DDTVENDITA:" & RigaDDT & "")
                End If
            Next

            For Each KPacking As Integer In ChiavePacking
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, KPacking,
                                              "FATTURAVENDITA", "PACKINGLIST") Then
                    Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " PACKINGLIST:" & KPacking & "")
                End If
            Next

            For Each RigaFatAcc As Integer In ListaFatAcc
                ' Advance invoices are linked with both sides typed FATTURAVENDITA, with the
                ' current invoice in the first slot.
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, RigaFatAcc,
                                              "FATTURAVENDITA", "FATTURAVENDITA") Then
                    Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " FATTURAVENDITA_ACC:" & RigaFatAcc & "")
                End If
            Next

            'Associo la fattura di Riferimento indicata a mano (Select Devono essere separati da come Es.('22','657'))
            'L'eccezione sono le autofatture e autofatture di cession di beni e servizi

            If CausaleVendita.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.AutoFattura AndAlso (TestataFattura.RiferimentiFatture & "").Trim <> "" Then
                ' Self-invoice reasons are excluded by the condition above. The reference text is
                ' split on commas, and each piece becomes a link with the referenced invoice in
                ' the first slot and the current invoice in the second. For example, "22,657"
                ' gives links 22→current and 657→current. This is the reverse direction of the
                ' advance-invoice links.
                Dim RiferimentiFatture() As String = (TestataFattura.RiferimentiFatture & "").Trim.Split(",")

                For Each Rif As String In RiferimentiFatture
                    If Not InserisciLegame(DBData, DBTran, "dt_legami", Rif, TestataFattura.Chiave, "FATTURAVENDITA", "FATTURAVENDITA") Then
                        Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " FATTURAVENDITA_RIF:" & Rif & "")
                    End If
                Next
            End If

            'Crea il legame della fattura elettronica
            Dim ListaFatturaElettronica As ArrayList = fatt.RecuperaStatoFattElettronicaDaChiaveFattura(DBData, DBTran, TestataFattura.Chiave)

            ' One link per electronic-invoice status record returned for this invoice.
            For Each ritFattElettronica As FunzioniFattureVendita.StatoFattElettronica In ListaFatturaElettronica
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, ritFattElettronica.Chiave,
                                          "FATTURAVENDITA", "FATTURAELETTRONICA") Then
                    Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " FATTURAELETTRONICA:" & ritFattElettronica.Chiave & "")
                End If
            Next

            'CODICE WLAELT Creo il legame fattura e premi
            For Each RigaPremio As Integer In ListaPremi
                ' Premiums go to dt_legamipass with the premium as parent and the invoice as
                ' child, which matches the Figlio/PREMIO deletion made earlier.
                If Not InserisciLegame(DBData, DBTran, "dt_legamipass", RigaPremio, TestataFattura.Chiave,
                                              "PREMIO", "FATTURAVENDITA") Then
                    Throw New Exception("er_InserisciLegame PREMIO:" & RigaPremio & " FATTURAVENDITA:" & TestataFattura.Chiave & "")
                End If
            Next

            'CODICE WLPHPDC creo legame fattura e Reclamo

            Dim ListaChiaviReclami As ArrayList = rec.RecuperaListaReclamiDaKNotaCr(DBData, DBTran, TestataFattura.Chiave)
            ' Unlike the returns lookup, Nothing here is not an error; it is treated the same as
            ' an empty list.
            If ListaChiaviReclami IsNot Nothing AndAlso ListaChiaviReclami.Count > 0 Then
                For Each reclamo As FunzioniReclami.Reclamo In ListaChiaviReclami


                    ' The complaint is the parent and the invoice the child, so this link is
                    ' removed again by the Figlio deletion on the next rebuild.
                    If Not InserisciLegame(DBData, DBTran, "dt_legami", reclamo.Chiave, TestataFattura.Chiave,
                                            "RECLAMO", "FATTURAVENDITA") Then
                        Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & TestataFattura.Chiave & " RECLAMO:" & reclamo.Chiave & "")
                    End If

                    If reclamo.KOrdineColl > 0 Then
                        ' An order already collected from the invoice rows is skipped, so it keeps
                        ' its single invoice→order link. Otherwise the complaint's order gets an
                        ' order→invoice link in the reversed direction.
                        If Not ChiaveOrdine.Contains(reclamo.KOrdineColl) Then
                            If Not InserisciLegame(DBData, DBTran, "dt_legami", reclamo.KOrdineColl, TestataFattura.Chiave,
                                                   "ORDINEVENDITA", "FATTURAVENDITA") Then
                                Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & ChiaveFattura & " ORDINEVENDITA:" & reclamo.KOrdineColl & "")
                            End If
                            ' Recording the order here stops a second complaint with the same
                            ' order from inserting a duplicate link.
                            ChiaveOrdine.Add(reclamo.KOrdineColl)
                        End If
                    End If

                Next
            End If

            'WLCSRIC: Creo il legame tra la fattura e la nota credito generata dal reso del cliente
            For Each chiaveResoNotaCredito As Integer In ListaChiaviResiNotaCredito
                If Not InserisciLegame(DBData, DBTran, "dt_legami", TestataFattura.Chiave, chiaveResoNotaCredito,
                                       "FATTURAVENDITA", "RESOCOMM") Then Throw New Exception("er_InserisciLegame FATTURAVENDITA:" & TestataFattura.Chiave & " RESOCOMM:" & chiaveResoNotaCredito)
            Next

            ' The commit comes only after every delete and insert has succeeded.
            DBTran.Commit()

            Return True
        Catch ex As Exception
            ' The caller only sees False, so the logged exception is the one place where the cause
            ' is recorded.
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Proforma variant with fewer sources: only offers and orders. There is no header lookup, so
    ''' ChiaveFattura is used directly. Offers come both straight from the rows and through their
    ''' order rows.
    ''' </summary>
    Public Function RicalcolaLegamiCicloAtt_FatPro(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBTran = DBData.BeginTransaction()

            Dim Ord As New FunzioniOrdiniVendita(Login)
            Dim fatt As New FunzioniFattureProforma(Login)
            Dim ChiaveOfferta As New System.Collections.ArrayList
            Dim ChiaveOrdine As New System.Collections.ArrayList
            Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine = Nothing

            ' Every read and write below shares DBTran, so a failed insert also undoes the
            ' deletion.
            Dim ListaRighe As System.Collections.ArrayList = fatt.RecuperaRigheFatturaProforma(DBData, DBTran, ChiaveFattura)

            For Each riga As FunzioniFattureProforma.RigaFatturaProforma In ListaRighe
                'Se è riga di riferimento Ordine
                If riga.ChiaveOrdine <> 0 Then
                    If Not ChiaveOrdine.Contains(riga.ChiaveOrdine) Then ChiaveOrdine.Add(riga.ChiaveOrdine)
                End If

                ' Proforma rows can carry an offer key directly, unlike sales invoice rows, where
                ' it is only reached through the order row.
                If riga.ChiaveOfferta <> 0 Then
                    If Not ChiaveOfferta.Contains(riga.ChiaveOfferta) Then ChiaveOfferta.Add(riga.ChiaveOfferta)
                End If

                'Se riga è un riferimento a offerta cerco chiave offerta
                If riga.ChiaveRigaOrdine > 0 Then
                    RigaOrdine = Ord.RecuperaRigaOrdineVendita(DBData, DBTran, riga.ChiaveRigaOrdine)
                    ' AndAlso skips the Contains check when the order row has no offer.
                    If RigaOrdine.ChiaveOfferta > 0 AndAlso Not ChiaveOfferta.Contains(RigaOrdine.ChiaveOfferta) Then
                        ChiaveOfferta.Add(RigaOrdine.ChiaveOfferta)
                    End If
                End If
            Next


            ' Only Padre links of the proforma are deleted. Links where the proforma is a child
            ' are left untouched, and the inserts below always put the proforma first.
            Dim EliminaLegameFigliFattureProforma As Integer = EliminaLegame(DBData, DBTran, "dt_legami", ChiaveFattura, "FATTURAPROFORMA",
                                                                             TipiLegami.Padre)
            If EliminaLegameFigliFattureProforma < 0 Then
                Throw New Exception("er_EliminaLegamePadre_" & ChiaveFattura)
            End If

            'Creo legame fatture e offerta
            'Creo legame fatture e ordine
            For Each RigaOfferta As Integer In ChiaveOfferta
                ' An offer reached both directly and through an order row was added once, so it is
                ' linked once.
                If Not InserisciLegame(DBData, DBTran, "dt_legami", ChiaveFattura, RigaOfferta, "FATTURAPROFORMA",
                                       "OFFERTAVENDITA") Then Throw New Exception("er_InserisciLegame FATTURAPROFORMA:" & ChiaveFattura & " OFFERTAVENDITA:" & RigaOfferta & "")
            Next

            For Each KOrdine As Integer In ChiaveOrdine

                If Not InserisciLegame(DBData, DBTran, "dt_legami", ChiaveFattura, KOrdine, "FATTURAPROFORMA",
                                       "ORDINEVENDITA") Then Throw New Exception("er_InserisciLegame FATTURAPROFORMA:" & ChiaveFattura & " ORDINEVENDITA:" & KOrdine & "")
            Next

            ' The commit happens only after all links have been inserted; any earlier throw
            ' reaches the rollback below instead.
            DBTran.Commit()

            Return True
        Catch ex As Exception
            ' The exception is logged before the rollback, so the cause is recorded even if the
            ' rollback fails.
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        End Try

    End Function


End Class
