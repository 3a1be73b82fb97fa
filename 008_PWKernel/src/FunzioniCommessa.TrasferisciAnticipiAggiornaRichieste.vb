' Moves the requests attached to one commessa detail row onto another detail row, with their links
' to order rows, and checks whether a branch of the commessa tree still holds any quantity.
' TrasferisciAnticipi_AggiornaRichieste reads the origin requests through a FunzioniRichieste
' instance and opens a copy of each on the destination. It then either moves purchase-order links
' whole or moves received quantities up to the requested amount. Finally it calls
' AllineaRichiestaDestinazione to keep, trim or drop each copy. Every database call shares the
' caller's connection and transaction. ControllaPresenzaQtaFigliInCommessa walks child rows
' recursively and stops at the first one holding a non-zero quantity.
#Region "Imports"


Imports System.Data.Odbc

#End Region

Partial Public Class FunzioniCommessa

#Region "Dichiarazioni"

    'Variabili locali di stato

#End Region

#Region "Funzioni private"

    ''' <summary>
    ''' Trasferisce gli anticipi da importi della richiesta originale a nuovo dettaglio di destinazione.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Commessa"></param>
    ''' <param name="ChiaveDettaglioOrigine"></param>
    ''' <param name="ChiaveDettaglioDestinazione"></param>
    ''' <param name="QtaTrasferita"></param>
    ''' <param name="QtaOA_Ori"></param>
    ''' <param name="QtaOT_Ori"></param>
    ''' <param name="QtaOP_Ori"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TrasferisciAnticipi_AggiornaRichieste(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Commessa As String, ByVal ChiaveDettaglioOrigine As Integer, ByVal ChiaveDettaglioDestinazione As Integer, ByVal QtaTrasferita As Decimal, ByRef QtaOA_Ori As Decimal, ByRef QtaOT_Ori As Decimal, ByRef QtaOP_Ori As Decimal) As Boolean

        ' Any step that fails throws an exception whose message starts with er_ followed by the
        ' failed call's name. The Catch logs it and returns False. The function neither commits
        ' nor rolls back DBDataTran, so changes already made stay inside the caller's transaction.
        Try

            'Dichiarazioni
            Dim U As New PWKernel.FunzioniRichieste(Login)
            ' QtaDaTrasf counts what is still to be moved in the received-quantity branch. It
            ' starts at QtaTrasferita and only that branch lowers it, so the purchase-order branch
            ' moves its links whatever this value is.
            Dim QtaDaTrasf As Decimal
            Dim ElencoRichieste, ElencoRigheOrdini As ArrayList
            Dim ChiaveRichiesta As Integer

            'Inizializzazioni
            QtaDaTrasf = QtaTrasferita

            'Recupera i legami tra righe commessa, richieste, righe ordini clienti.
            ElencoRichieste = U.RecuperaRichiesteDaChiaveDettaglioRigaCommessa(DBData, DBDataTran, Commessa, ChiaveDettaglioOrigine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' Only Nothing means the lookup failed. An empty list is valid: the loop below then
            ' does nothing and the function returns True.
            If IsNothing(ElencoRichieste) Then
                Throw New Exception("er_RecuperaRichiesteDaChiaveDettaglioRigaCommessa_" & ChiaveDettaglioOrigine)
            End If

            'Scorri l'elenco delle righe di richiesta aperte
            Dim R_Ele As FunzioniRichieste.Richiesta
            Dim RG_EleTra As New FunzioniRichieste.RichiestaRigaOrdineLegame
            ' RestaQta tracks what is left on the original request. It restarts at R_Ele.Quantita
            ' for each request and decides two things: whether the original is deleted, and, as
            ' Quantita minus RestaQta, how much the new request keeps.
            Dim RestaQta As Decimal

            Dim CheckCodProdDest As String = ""

            Dim OdbcCmd As OdbcCommand

            ElencoRigheOrdini = Nothing
            OdbcCmd = Nothing
            ' Each original request first gets a new request on the destination detail with its
            ' full Quantita, before its links are read. Once the links are handled, the new
            ' request is set to the quantity actually moved, or removed when nothing moved.
            For Each R_Ele In ElencoRichieste

                'Inserisci richiesta
                ChiaveRichiesta = U.InserisciRichiestaDaCommessa(DBData, DBDataTran, R_Ele.Prodotto, R_Ele.UnitaMisura, R_Ele.Quantita, ChiaveDettaglioDestinazione, Commessa, "")
                ' A key of zero or less means the insert failed. The new key is where every moved
                ' link of this request gets attached.
                If ChiaveRichiesta <= 0 Then
                    Throw New Exception("er_InserisciRichiestaDaCommessa_" & R_Ele.Prodotto & "_" & R_Ele.Quantita)
                End If

                'Legge le righe ordini collegate
                ElencoRigheOrdini = U.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, R_Ele.Chiave)
                ' As with the request list, only Nothing is an error. A request without links
                ' keeps RestaQta at Quantita, so its new request is removed by the alignment step.
                If IsNothing(ElencoRigheOrdini) Then
                    Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & R_Ele.Chiave)
                End If

                ' Nothing received and nothing in transit: every purchase-order link is moved
                ' whole to the new request, regardless of QtaTrasferita. Example: Quantita 10 with
                ' purchase links of 4 and 6, and QtaOA_Ori 12. QtaOA_Ori goes to 8 then 2, and
                ' RestaQta to 6 then 0. The original request is deleted and the new one keeps all
                ' 10.
                If R_Ele.QuantitaRicevuta <= 0 AndAlso R_Ele.QuantitaInOrdineInTransito = 0 Then
                    'Se non hai quantita ricevute e in transito elimini tutte le righe ordini collegate puntando alla nuova richiesta inserita
                    'la qta collegata e decurti qta di quella precedente.

                    RestaQta = R_Ele.Quantita

                    For Each RG_EleTra In ElencoRigheOrdini

                        ' Links of any other order type stay on the original request, so RestaQta
                        ' keeps their share and the original request survives.
                        If RG_EleTra.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then

                            'Elimina legame
                            If Not U.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, RG_EleTra.ChiaveRichiesta, RG_EleTra.ChiaveRigaOrdine, RG_EleTra.ChiaveOrdine, RG_EleTra.TipoOrdine, RG_EleTra.Competenza, False) Then
                                Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RG_EleTra.ChiaveRichiesta & "_" & RG_EleTra.ChiaveRigaOrdine & "_" & RG_EleTra.ChiaveOrdine & "_" & RG_EleTra.TipoOrdine & "_" & RG_EleTra.Competenza)
                            End If

                            'Scala quantita' da ordine originale
                            QtaOA_Ori = Math.Max(QtaOA_Ori - RG_EleTra.Competenza, 0)

                            ' The origin detail's purchase-order quantity is overwritten with the
                            ' running total rather than adjusted by a delta. QtaOA_Ori is ByRef,
                            ' so the caller sees the reduced value. Math.Max above keeps it from
                            ' going negative: 3 minus a link of 5 gives 0.
                            If Not ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.InOrdineAcquisto, QtaOA_Ori) Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            End If

                            'C_Dest
                            'Inserisci legame
                            If Not U.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, ChiaveRichiesta, RG_EleTra.ChiaveOrdine, RG_EleTra.TipoOrdine, RG_EleTra.ChiaveRigaOrdine, RG_EleTra.Competenza, R_Ele.LineaProduzione, R_Ele.DataEvasione, RG_EleTra.ChiaveDDT, RG_EleTra.TipoDDT, RG_EleTra.ChiaveRigaDDT, RG_EleTra.ChiaveFattura, RG_EleTra.TipoFattura, RG_EleTra.ChiaveRigaFattura) Then
                                Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & RG_EleTra.ChiaveRichiesta & "_" & RG_EleTra.ChiaveRigaOrdine & "_" & RG_EleTra.ChiaveOrdine & "_" & RG_EleTra.TipoOrdine & "_" & RG_EleTra.Competenza - QtaDaTrasf)
                            End If

                            ' Deducted only after the link has been deleted and re-created on the
                            ' new request, so RestaQta reflects links actually moved.
                            RestaQta -= RG_EleTra.Competenza

                            'Elimina richiesta se ha tutte le righe collegate
                            If RestaQta = 0 AndAlso Not U.EliminaRichiesta(DBData, DBDataTran, R_Ele.Chiave, False) Then
                                Throw New Exception("er_EliminaRichiesta_" & R_Ele.Chiave)
                            End If

                        End If

                    Next

                    ' The destination request was inserted with the full Quantita. Passing the
                    ' moved total lets AllineaRichiestaDestinazione keep it, shrink it, or delete
                    ' it when no purchase link was moved.
                    If Not AllineaRichiestaDestinazione(DBData, DBDataTran, U, ChiaveRichiesta, R_Ele, R_Ele.Quantita - RestaQta) Then
                        Throw New Exception("er_AllineaRichiestaDestinazione_" & ChiaveRichiesta)
                    End If

                ElseIf R_Ele.QuantitaRicevuta > 0 AndAlso QtaDaTrasf > 0 Then
                    'Se hai delle qta ricevute, quelle in transito lasci con qta pari a non ricevuta/non evasa e gestisci bollettazione (verifica su quante qta tenute in transito).

                    RestaQta = R_Ele.Quantita
                    Dim QtaRicTot As Decimal = 0

                    'Verifica che non si solo qta in ordini di produzione
                    Dim FoundRimanenteInOP As Boolean = True
                    ' The received branch moves anything only when none of the links is
                    ' ContoLavoro or OrdineCassa. A single such link skips every move. RestaQta
                    ' then stays at Quantita, the original request is kept, and the new request is
                    ' deleted by the alignment below.
                    For Each RG_EleTra In ElencoRigheOrdini
                        If RG_EleTra.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro OrElse RG_EleTra.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineCassa Then
                            FoundRimanenteInOP = False
                        End If
                    Next

                    ' Links are consumed in list order until QtaDaTrasf reaches zero. Each link is
                    ' either split, when it holds more than what is left to move, or moved whole.
                    If FoundRimanenteInOP Then
                        'Scorre tutte le righe ordini collegate
                        For Each RG_EleTra In ElencoRigheOrdini

                            ' Split case. Example: Quantita 10, QtaDaTrasf 4 and a link of 6. The
                            ' original request drops to 6, its link is re-created with 2, and the
                            ' new request gets a link of 4. QtaDaTrasf ends at 0, and the new
                            ' request is later trimmed to 10 minus 6, i.e. 4.
                            If QtaDaTrasf < RG_EleTra.Competenza Then
                                'Scala quantita da richiesta originale, aggiorni e inserisci righe ordini legate a destinazione e origine
                                RestaQta -= QtaDaTrasf
                                If Not U.ModificaRichiesta(DBData, DBDataTran, R_Ele.Chiave, R_Ele.UnitaMisura, RestaQta, "", R_Ele.LineaProduzione, R_Ele.DataEvasione) Then
                                    Throw New Exception("er_ModificaRichiesta_" & R_Ele.Chiave)
                                End If

                                'Elimina il legame della competenza da spostare
                                If Not U.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, RG_EleTra.ChiaveRichiesta, RG_EleTra.ChiaveRigaOrdine, RG_EleTra.ChiaveOrdine, RG_EleTra.TipoOrdine, RG_EleTra.Competenza, True) Then
                                    Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RG_EleTra.ChiaveRichiesta & "_" & RG_EleTra.ChiaveRigaOrdine & "_" & RG_EleTra.ChiaveOrdine & "_" & RG_EleTra.TipoOrdine & "_" & RG_EleTra.Competenza)
                                End If

                                'Re-inserisce il legame della competenza che resta da spostare
                                'I.Origine
                                'Inserisci legame
                                If Not U.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, RG_EleTra.ChiaveRichiesta, RG_EleTra.ChiaveOrdine, RG_EleTra.TipoOrdine, RG_EleTra.ChiaveRigaOrdine, RG_EleTra.Competenza - QtaDaTrasf, R_Ele.LineaProduzione, R_Ele.DataEvasione, RG_EleTra.ChiaveDDT, RG_EleTra.TipoDDT, RG_EleTra.ChiaveRigaDDT, RG_EleTra.ChiaveFattura, RG_EleTra.TipoFattura, RG_EleTra.ChiaveRigaFattura) Then
                                    ' The link is replaced by delete and re-insert rather than
                                    ' edited in place. It keeps its order, DDT and invoice keys,
                                    ' while its Competenza is lowered by the moved amount.
                                    Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & RG_EleTra.ChiaveRichiesta & "_" & RG_EleTra.ChiaveRigaOrdine & "_" & RG_EleTra.ChiaveOrdine & "_" & RG_EleTra.TipoOrdine & "_" & RG_EleTra.Competenza - QtaDaTrasf)
                                End If

                                'Aggiorna avanzamento bollettazione e fatturazione
                                If Not U.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, R_Ele.Chiave, -QtaDaTrasf, R_Ele.DataArrivoEffettivo, RG_EleTra.TipoOrdine, False, -1D, True, False, False) Then
                                    ' Bollettazione progress leaves the original request as a
                                    ' negative delta. The same amount is added to the new request
                                    ' further down, so the two requests together keep the same
                                    ' total.
                                    Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_" & ChiaveRichiesta)
                                End If
                                ' Fatturazione progress is reduced on the original request only
                                ' when that request has a shipped (QuantitaEvasa) quantity.
                                If R_Ele.QuantitaEvasa > 0 Then
                                    If Not U.AggiornaAvanzamentoFatturazioneSuRichiesta(DBData, DBDataTran, R_Ele.Chiave, -QtaDaTrasf) Then
                                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneSuRichiesta_" & ChiaveRichiesta)
                                    End If
                                End If

                                'Aggiorna quantita origine
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, QtaDaTrasf) Then
                                    ' AggiornaQuantitaDettaglioRigaCommessa is called with signed
                                    ' amounts: +QtaDaTrasf here for the origin, -QtaDaTrasf
                                    ' further down for the destination.
                                    ' ModificaQuantitaDettaglioRigaCommessa, by contrast, receives
                                    ' absolute totals.
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                End If

                                ' Rewrites the origin detail's total for the link's order type
                                ' from the ByRef values the caller passed in. This branch does not
                                ' change those values.
                                Select Case RG_EleTra.TipoOrdine
                                    Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                                        'Aggiorna quantita origine
                                        If Not ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InOrdineAcquisto, QtaOA_Ori) Then
                                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                        End If

                                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                                        'Aggiorna quantita origine
                                        If Not ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InOrdineContoLavoro, QtaOT_Ori) Then
                                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                        End If

                                    Case TelnoVan.TelnoVan.TipoOrdine.OrdineCassa
                                        'Aggiorna quantita origine
                                        If Not ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InLavorazione, QtaOP_Ori) Then
                                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                        End If

                                End Select


                                'C.Dest
                                'Inserisci legame
                                If Not U.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, ChiaveRichiesta, RG_EleTra.ChiaveOrdine, RG_EleTra.TipoOrdine, RG_EleTra.ChiaveRigaOrdine, QtaDaTrasf, R_Ele.LineaProduzione, R_Ele.DataEvasione, RG_EleTra.ChiaveDDT, RG_EleTra.TipoDDT, RG_EleTra.ChiaveRigaDDT, RG_EleTra.ChiaveFattura, RG_EleTra.TipoFattura, RG_EleTra.ChiaveRigaFattura) Then
                                    Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & RG_EleTra.ChiaveRichiesta & "_" & RG_EleTra.ChiaveRigaOrdine & "_" & RG_EleTra.ChiaveOrdine & "_" & RG_EleTra.TipoOrdine & "_" & RG_EleTra.Competenza - QtaDaTrasf)
                                End If

                                'Aggiorna avanzamento bollettazione e fatturazione
                                If Not U.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, ChiaveRichiesta, QtaDaTrasf, R_Ele.DataArrivoEffettivo, RG_EleTra.TipoOrdine, False, -1D, True, False, False) Then
                                    Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_" & ChiaveRichiesta)
                                End If

                                'Aggiorna quantita destinazione
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglioDestinazione, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, -QtaDaTrasf) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                End If

                                'Fine gestione quantita' parziali
                                QtaDaTrasf = 0

                            Else

                                'Elimina il vecchio legame
                                If Not U.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, RG_EleTra.ChiaveRichiesta, RG_EleTra.ChiaveRigaOrdine, RG_EleTra.ChiaveOrdine, RG_EleTra.TipoOrdine, RG_EleTra.Competenza, True) Then
                                    Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RG_EleTra.ChiaveRichiesta & "_" & RG_EleTra.ChiaveRigaOrdine & "_" & RG_EleTra.ChiaveOrdine & "_" & RG_EleTra.TipoOrdine & "_" & RG_EleTra.Competenza)
                                End If
                                ' Whole-link case, where the link's Competenza is at most
                                ' QtaDaTrasf. Example: QtaDaTrasf 7 with links of 3 and 5. The 3
                                ' moves whole, leaving QtaDaTrasf 4. The 5 is then split into 1
                                ' left on the origin and 4 moved.
                                RestaQta -= RG_EleTra.Competenza

                                ' The original request is rewritten after each moved link, so its
                                ' stored quantity always equals the current RestaQta.
                                If Not U.ModificaRichiesta(DBData, DBDataTran, R_Ele.Chiave, R_Ele.UnitaMisura, RestaQta, "", R_Ele.LineaProduzione, R_Ele.DataEvasione) Then
                                    Throw New Exception("er_ModificaRichiesta_" & R_Ele.Chiave)
                                End If

                                'Aggiorna avanzamento bollettazione e fatturazione
                                If Not U.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, R_Ele.Chiave, -RG_EleTra.Competenza, R_Ele.DataArrivoEffettivo, RG_EleTra.TipoOrdine, False, -1D, True, False, False) Then
                                    Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_" & ChiaveRichiesta)
                                End If

                                'Aggiorna quantita origine
                                Select Case RG_EleTra.TipoOrdine
                                    Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                                        'Aggiorna quantita origine
                                        If Not ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InOrdineAcquisto, QtaOA_Ori) Then
                                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                        End If

                                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                                        'Aggiorna quantita origine
                                        If Not ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InOrdineContoLavoro, QtaOT_Ori) Then
                                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                        End If

                                    Case TelnoVan.TelnoVan.TipoOrdine.OrdineCassa
                                        'Aggiorna quantita origine
                                        If Not ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, R_Ele.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InLavorazione, QtaOP_Ori) Then
                                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                        End If

                                End Select

                                'Inserisci legame
                                'C_Dest
                                If Not U.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, ChiaveRichiesta, RG_EleTra.ChiaveOrdine, RG_EleTra.TipoOrdine, RG_EleTra.ChiaveRigaOrdine, RG_EleTra.Competenza, R_Ele.LineaProduzione, R_Ele.DataEvasione, RG_EleTra.ChiaveDDT, RG_EleTra.TipoDDT, RG_EleTra.ChiaveRigaDDT, RG_EleTra.ChiaveFattura, RG_EleTra.TipoFattura, RG_EleTra.ChiaveRigaFattura) Then
                                    ' The link is re-created on the new request with the same
                                    ' Competenza and the same DDT and invoice keys it had on the
                                    ' original.
                                    Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & RG_EleTra.ChiaveRichiesta & "_" & RG_EleTra.ChiaveRigaOrdine & "_" & RG_EleTra.ChiaveOrdine & "_" & RG_EleTra.TipoOrdine & "_" & RG_EleTra.Competenza - QtaDaTrasf)
                                End If

                                'Aggiorna avanzamento bollettazione e fatturazione
                                If Not U.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, ChiaveRichiesta, RG_EleTra.Competenza, R_Ele.DataArrivoEffettivo, RG_EleTra.TipoOrdine, False, -1D, True, False, False) Then
                                    Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_" & ChiaveRichiesta)
                                End If

                                'Aggiorna quantita destinazione
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglioDestinazione, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, -RG_EleTra.Competenza) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                                End If

                                ' This can reach exactly zero, which ends the link loop below. If
                                ' all links together hold less than QtaDaTrasf, the remainder
                                ' carries over to the next request in the outer loop.
                                QtaDaTrasf -= RG_EleTra.Competenza


                            End If

                            'Esci se hai trasferito tutta la qta
                            If QtaDaTrasf = 0 Then Exit For

                        Next
                    End If

                    'Elimina richiesta se ha tutte le righe collegate
                    If RestaQta = 0 AndAlso Not U.EliminaRichiesta(DBData, DBDataTran, R_Ele.Chiave, False) Then
                        ' Runs once after the link loop, so the original request is deleted only
                        ' when its whole quantity has been moved off it.
                        Throw New Exception("er_EliminaRichiesta_" & R_Ele.Chiave)
                    End If

                    ' Here Quantita minus RestaQta equals the total Competenza moved for this
                    ' request. Once QtaDaTrasf hits zero the outer loop stops, so later requests
                    ' get no destination copy at all.
                    If Not AllineaRichiestaDestinazione(DBData, DBDataTran, U, ChiaveRichiesta, R_Ele, R_Ele.Quantita - RestaQta) Then
                        Throw New Exception("er_AllineaRichiestaDestinazione_" & ChiaveRichiesta)
                    End If

                    'Esci se hai trasferito tutta la qta
                    If QtaDaTrasf = 0 Then Exit For

                Else

                    ' This path covers two cases: received quantity but nothing left to move, or
                    ' nothing received but quantity in transit. Neither moves anything. Passing 0
                    ' deletes the new request, except when Quantita is 0, where the first check in
                    ' AllineaRichiestaDestinazione keeps it.
                    If Not AllineaRichiestaDestinazione(DBData, DBDataTran, U, ChiaveRichiesta, R_Ele, 0D) Then
                        Throw New Exception("er_AllineaRichiestaDestinazione_" & ChiaveRichiesta)
                    End If

                End If

            Next

            ' Reached only when every request was handled without an exception.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'Allinea la richiesta di destinazione alla quantita' effettivamente spostata
    Private Function AllineaRichiestaDestinazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal U As PWKernel.FunzioniRichieste, ByVal ChiaveRichiesta As Integer, ByVal R_Ele As FunzioniRichieste.Richiesta, ByVal QtaSpostata As Decimal) As Boolean
        ' A moved quantity equal to the full Quantita means the request as inserted is already
        ' right, so nothing is written. Because this check comes first, a request with Quantita 0
        ' is always kept.
        If QtaSpostata = R_Ele.Quantita Then Return True
        ' Zero or negative moved quantity means nothing landed on the new request, so it is
        ' removed rather than left standing.
        If QtaSpostata <= 0 Then Return U.EliminaRichiesta(DBData, DBDataTran, ChiaveRichiesta, False)
        ' Otherwise the new request is trimmed to the moved amount: Quantita 10 with 4 moved
        ' becomes 4.
        Return U.ModificaRichiesta(DBData, DBDataTran, ChiaveRichiesta, R_Ele.UnitaMisura, QtaSpostata, "", R_Ele.LineaProduzione, R_Ele.DataEvasione)
    End Function

    ''' <summary>
    ''' Controlla la presenza di qta su una riga di commessa e sui rami figli. Se nessuna riga e nessun figlio di una determinata riga ha qta, ritorna false.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ControllaPresenzaQtaFigliInCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Commessa As String, ByVal ChiavePadre As Integer) As TelnoVan.TelnoVan.stResult

        ' Returns Trovato as soon as any row under ChiavePadre, at any depth, has a non-zero
        ' quantity column. Returns Errore on any failure, including one raised in a nested call.
        ' With no child rows, or none holding quantity anywhere, R stays at Nothing, the default
        ' value of stResult.
        Try

            'Dimensiona Risultati
            Dim R As TelnoVan.TelnoVan.stResult = Nothing
            Dim SQ As String

            'Imposta query di selezione
            SQ = "SELECT * FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Commessa is trimmed and passed through Utility.ValidateString before being
            ' concatenated into the SQL, while DITTA is sent as a ? parameter. ChiavePadre is an
            ' Integer, so it goes in as a plain number.
            SQ &= " AND CODICECOMMESSA = '" & Utility.ValidateString(Trim(Commessa), TelnoVan.TelnoVan.MatchType.Complete) & "'"
            SQ &= " AND CHIAVEPADRE = " & ChiavePadre

            Dim CommandADO As New Odbc.OdbcCommand(SQ, DBData, DBDataTran)
            ' ODBC binds ? markers by position, so the parameter name is not used. A Nothing
            ' Login.Azienda is sent as an empty string, and then only rows with a null or empty
            ' DITTA match.
            CommandADO.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim AdapterADO As New Odbc.OdbcDataAdapter(CommandADO)
            Dim T As New DataTable
            ' Only rows with a null or empty STATO are loaded, so children with any status are
            ' skipped together with their whole subtrees.
            AdapterADO.Fill(T)

            'Scorri risultati
            For Each R2 As Object In T.Rows

                ' A row with all nine quantity columns at zero is not enough to settle the answer:
                ' its own children are checked by recursion, depth first, and the first Trovato
                ' stops the scan. An Errore from below is rethrown here, so the failure is logged
                ' again at each level on the way up.
                If R2("QUANTITAINCOMMESSA") = 0 AndAlso R2("QUANTITAINORDINEACQUISTO") = 0 AndAlso R2("QUANTITAINORDINECONTOLAVORO") = 0 AndAlso R2("QUANTITAINALLESTIMENTO") = 0 AndAlso R2("QUANTITAINLAVORAZIONE") = 0 AndAlso R2("QUANTITAIMPEGNATAPERCONTOLAVORO") = 0 AndAlso R2("QUANTITAIMPEGNATAPERPRODUZIONE") = 0 AndAlso R2("QUANTITAINORDINEACQUISTOINTRANSITO") = 0 AndAlso R2("QUANTITAINORDINECONTOLAVOROINTRANSITO") = 0 Then

                    'Scorri figli
                    R = Me.ControllaPresenzaQtaFigliInCommessa(DBData, DBDataTran, Commessa, R2("CHIAVE"))

                    'Verifica se errore
                    If R = TelnoVan.TelnoVan.stResult.Errore Then Throw New Exception("er_ControllaPresenzaQtaFigliInCommessa_" & R2("CHIAVE"))

                    'Verifica se trovato
                    If R = TelnoVan.TelnoVan.stResult.Trovato Then Exit For

                Else

                    'Trovato
                    R = TelnoVan.TelnoVan.stResult.Trovato
                    ' A single non-zero column on a direct child is enough, so the remaining
                    ' siblings are not read.
                    Exit For

                End If

            Next

            'Ritorno
            ControllaPresenzaQtaFigliInCommessa = R

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try

    End Function

#End Region

End Class
