' Deletes one production deposit record and reverses what it had changed, inside a transaction
' supplied by the caller, and also maps or loads single variant rows tied to deposits. The
' deletion routine reads the deposit, its time record and its order, then in a fixed sequence
' releases bookings, deletes variants and the deposit row, gives recovered and unrecovered
' quantities back to the defect rows, reverses job-order quantities and stock movements,
' recomputes the time-record totals and, for storage phases, rewinds the linked material requests
' and reprices their movements. Every step raises an exception on failure; the single catch logs
' it and returns False, and nothing here commits or rolls back, so the owner of the transaction
' must undo the partial work. The single-variant loader opens and closes its own connection
' instead of taking the caller's.
Imports TelnoVan.Extensions

Partial Public Class FunzioniOrdiniProduzione

#Region " Versamento Produzione "

    ''' <summary>
    ''' Elimina un versamento di produzione dal db e annulla gli effetti collegati
    ''' (prenotazioni, varianti, difettosità, commessa, movimenti di magazzino e richieste)
    ''' </summary>
    ''' <param name="dbDataRead">Riferimento alla connessione di lettura</param>
    ''' <param name="DBdata">Riferimento alla connessione dell'applicazione</param>
    ''' <param name="DBdataTran">Riferimento alla transazione dell'applicazione</param>
    ''' <param name="ChiaveVersamento">Chiave record dt_ordprz_vers da eliminare</param>
    ''' <param name="AggiornaProgramma">Se impostato a vero verifica la conclusione del programma produttivo, false altrimenti</param>
    ''' <param name="AggiornaFase">Se impostato a vero verifica la conclusione della fase, false altrimenti</param>
    ''' <param name="AggiornaOrdine">Se impostato a vero verifica la conclusione dell'ordine, false altrimenti</param>
    ''' <returns>Vero se otteniamo la cancellazione corretta del versamento, falso altrimenti</returns>
    Public Function EliminaVersamentoProduzione(ByRef dbDataRead As Odbc.OdbcConnection, _
                                                ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                ByVal ChiaveVersamento As Integer, ByVal AggiornaProgramma As Boolean, _
                                                ByVal AggiornaFase As Boolean, ByVal AggiornaOrdine As Boolean) As Boolean
        ' All writes go through DBdata and DBdataTran, while master data (quality parameters,
        ' phase registry, default warehouse, movement reason) is read through dbDataRead, outside
        ' the transaction.
        Try
            Dim RecordVersamento As VersamentoProduzione = RecuperaVersamentoProduzione(DBdata, DBdataTran, _
                                                                                        ChiaveVersamento)
            ' A key of zero or less is how the lookup reports a missing record; the same test
            ' guards the time record and the order below.
            If RecordVersamento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaVersamentoProduzione_" & ChiaveVersamento)
            End If

            Dim RecordRilevazione As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, RecordVersamento.ChiaveRilevazione)

            If RecordRilevazione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre_" & RecordVersamento.ChiaveRilevazione)
            End If

            Dim RecuperaRecordOrdineProduzione As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, RecordVersamento.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If RecuperaRecordOrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre_" & RecordVersamento.ChiaveOrdine)
            End If

            Dim FunzioniP As New FunzioniProdotti(Login)

            Dim ParametriCQ As FunzioniProdotti.ParametriControlloQualita = FunzioniP.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, RecordRilevazione.CodiceProdotto)

            ' Every booking tied to this deposit is fetched whatever its type, because each one
            ' must be released before the deposit disappears.
            Dim Prenotazioni As List(Of PrenotazioneRilevazione) = _
                RecuperaPrenotazioniRilevazioneDaVersamento(DBdata, DBdataTran, ChiaveVersamento, TipoPrenotazione.NonImpostato)

            For Each Prenotazioneriga As PrenotazioneRilevazione In Prenotazioni
                ' Each booking is passed 0 and -1 through ImpostaPrenotazioneUtilizzata; a False
                ' result stops the whole deletion.
                If Not Me.ImpostaPrenotazioneUtilizzata(DBdata, DBdataTran, Prenotazioneriga.Chiave, 0, -1) Then
                    Throw New Exception("er_ImpostaPrenotazioneUtilizzata_" & Prenotazioneriga.Chiave)
                End If
                ' Only scrap bookings that came from a lot pick get their quantity added back to
                ' that dt_lotti_prel row; other bookings are only released above.
                If Prenotazioneriga.TipoPrenotazione = TipoPrenotazione.Scarto Then
                    If Prenotazioneriga.ChiavePrelievoOrigine > 0 Then
                        Dim SqlUpdate As String = "UPDATE dt_lotti_prel SET QUANTITA = QUANTITA + " & Prenotazioneriga.Quantita.ToSql & " WHERE CHIAVE = " & Prenotazioneriga.ChiavePrelievoOrigine
                        ' Exactly one row must change; zero rows means the pick no longer exists
                        ' and the deletion is aborted.
                        If New Odbc.OdbcCommand(SqlUpdate, DBdata, DBdataTran).ExecuteNonQuery <> 1 Then
                            Throw New Exception("er UPDATE  dt_lotti_prel " & Prenotazioneriga.ChiavePrelievoOrigine)
                        End If
                    End If

                End If

            Next

            'varianti
            Dim DatiVari As ArrayList = RecuperaVariantiVersProd(DBdata, DBdataTran, ChiaveVersamento)
            ' A Nothing or empty list simply skips the variant step.
            If (DatiVari IsNot Nothing) AndAlso (DatiVari.Count > 0) Then
                For Each RecordVariantiVersProd As VarianteVersProduzione In DatiVari
                    If Not EliminaVarianteVersDiProduzione(DBdata, DBdataTran, RecordVariantiVersProd.Chiave) Then
                        Throw New Exception("er_EliminaVarianteVersDiProduzione_" & RecordVariantiVersProd.Chiave)
                    End If
                Next
            End If


            'eliminazione record versamento in db
            Dim condWhere As New Specialized.StringCollection
            condWhere.Add("CHIAVE=" & ChiaveVersamento)
            ' The deposit row is removed before the defect and job-order corrections, so a later
            ' failure leaves it deleted only until the caller rolls back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_vers", condWhere, True) <> 1 Then
                Throw New Exception("er_EliminaVersamentoProduzione")
            End If


            ' The recovered quantity of the deposit is taken back from the defect rows of the time
            ' record in the order they are returned. Example: recovered 5, rows holding 3 and 4:
            ' the first row is set to 0 leaving 2, the second becomes 4 - 2 = 2 and the loop ends.
            ' Rows holding 0 are skipped; if the rows hold less than the deposit, the rest is
            ' dropped without error.
            If RecordVersamento.QuantitaRecuperata > 0 Then
                Dim QuantitaDaEliminare As Decimal = RecordVersamento.QuantitaRecuperata
                Dim Dati As ArrayList = RecuperaDifettositaRilevazione(DBdata, DBdataTran, RecordRilevazione.Chiave)
                For Each RigaDifettosita As Difettosita In Dati
                    If RigaDifettosita.QtaRecuperata > 0 Then
                        Dim NumeroEliminate As Decimal = RigaDifettosita.QtaRecuperata
                        If QuantitaDaEliminare > RigaDifettosita.QtaRecuperata Then
                            ' NumeroEliminate is the new value written to the row, not the amount
                            ' removed: the row is emptied when it cannot cover all that remains.
                            NumeroEliminate = 0
                            QuantitaDaEliminare -= RigaDifettosita.QtaRecuperata
                        Else
                            NumeroEliminate = RigaDifettosita.QtaRecuperata - QuantitaDaEliminare
                            QuantitaDaEliminare = 0
                        End If

                        Dim sWhere As New Specialized.StringCollection
                        sWhere.Add("CHIAVE=" & RigaDifettosita.Chiave)
                        ' SetFlag writes NumeroEliminate into QTARECUPERATA of that single defect
                        ' row and must touch exactly one row.
                        If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dif", NumeroEliminate, "QTARECUPERATA", sWhere) <> 1 Then
                            Throw New Exception("er_NUMERONONRECUPERATE")
                        End If

                        If QuantitaDaEliminare = 0 Then
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Same spreading as above for the unrecovered quantity, this time against
            ' NUMERONONRECUPERATE; the defect rows are fetched again so this pass is independent
            ' of the first.
            If RecordVersamento.QuantitaNonRecuperata > 0 Then
                Dim QuantitaDaEliminare As Decimal = RecordVersamento.QuantitaNonRecuperata
                Dim Dati As ArrayList = RecuperaDifettositaRilevazione(DBdata, DBdataTran, RecordRilevazione.Chiave)
                For Each RigaDifettosita As Difettosita In Dati
                    If RigaDifettosita.NumeroNonRecuperate > 0 Then
                        Dim NumeroEliminate As Decimal = RigaDifettosita.NumeroNonRecuperate
                        If QuantitaDaEliminare > RigaDifettosita.NumeroNonRecuperate Then
                            NumeroEliminate = 0
                            QuantitaDaEliminare -= RigaDifettosita.NumeroNonRecuperate
                        Else
                            NumeroEliminate = RigaDifettosita.NumeroNonRecuperate - QuantitaDaEliminare
                            QuantitaDaEliminare = 0
                        End If

                        Dim sWhere As New Specialized.StringCollection
                        sWhere.Add("CHIAVE=" & RigaDifettosita.Chiave)
                        If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dif", NumeroEliminate, "NUMERONONRECUPERATE", sWhere) <> 1 Then
                            Throw New Exception("er_NUMERONONRECUPERATE")
                        End If

                        If QuantitaDaEliminare = 0 Then
                            Exit For
                        End If
                    End If
                Next
            End If

            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)

            Dim RecordFase As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, RecordRilevazione.ChiaveFase)

            ' Unlike the other lookups only zero is treated as missing here.
            If RecordFase.Chiave = 0 Then
                Throw New Exception("er_RecuperaFasediProduzione_" & RecordRilevazione.ChiaveFase)
            End If

            Dim FunzioniA As New FunzioniAnagrafiche(Login)
            Dim FunzioniCommessa As New FunzioniCommessa(Login)

            Dim AnagraficaFase As FunzioniAnagrafiche.AnagraficaFasediProduzione = _
                    FunzioniA.RecuperaAnagraficaFasediProduzione(dbDataRead, RecordFase.CodiceFase)

            ' The phase registry is read by phase code; an empty code means it was not found, and
            ' its NoMovMaga and isStoccaggio flags drive the next steps.
            If (AnagraficaFase.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & RecordFase.CodiceFase)
            End If

            'La distinta docrebbe essere sull'ordine di produzione corrente e non sulla rilevazione, ma proviene dal client
            Dim Dati2 As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, RecuperaRecordOrdineProduzione.Chiave, "")

            If Dati2 Is Nothing Then
                Throw New Exception("er_RecuperaDistinteOrdine_" & RecuperaRecordOrdineProduzione.Chiave)
            End If

            ' Only bill-of-material lines linked to a job-order detail are reversed. Example:
            ' coefficient 2.5 and deposit quantity 4 give 10, passed as -10 to the inherited
            ' quantity (station details only) and to the used quantity, and as +10 to the quantity
            ' committed for production.
            For Each RecordDistintaOrdine As DistintaOrdine In Dati2
                If RecordDistintaOrdine.ChiaveDettaglioRigaCommessa > 0 Then

                    Dim RecordDettaglioCommessa As FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, _
                                                                                                                                            RecordDistintaOrdine.ChiaveDettaglioRigaCommessa)

                    If RecordDettaglioCommessa.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & RecordDistintaOrdine.ChiaveDettaglioRigaCommessa)
                    End If

                    Dim QuantitaOrdineTotaleImpegnata As Decimal = RecordDistintaOrdine.Coefficiente * RecordVersamento.Quantita

                    If RecordDettaglioCommessa.Stazione AndAlso _
                      Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RecordDistintaOrdine.ChiaveDettaglioRigaCommessa, _
                                                                                 FunzioniCommessa.TipoQuantitaInCommessa.Ereditata, -QuantitaOrdineTotaleImpegnata) Then
                        Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                    End If

                    If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RecordDistintaOrdine.ChiaveDettaglioRigaCommessa, _
                                                                                   FunzioniCommessa.TipoQuantitaInCommessa.Utilizzata, -QuantitaOrdineTotaleImpegnata) Then
                        Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                    End If

                    If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RecordDistintaOrdine.ChiaveDettaglioRigaCommessa, _
                                                                                   FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerProduzione, QuantitaOrdineTotaleImpegnata) Then
                        Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                    End If

                End If
            Next


            ' Phases flagged NoMovMaga produced no stock movements, so there is nothing to delete
            ' for them.
            If Not AnagraficaFase.NoMovMaga Then

                Dim FunzioniQ As New FunzioniControlloQualita(Login)
                ' The reason code for picking from a job order is needed to recognise which
                ' deleted movements had taken stock out of a job order.
                Dim RecordCausale As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(dbDataRead, FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa)
                If (RecordCausale.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa)
                End If

                ' Movements belong to this deposit when they carry order type 'P', this order's
                ' key and the deposit key as link key; the company is the only bound parameter.
                Dim Sql As String = "SELECT * FROM dt_maga_mov WHERE DITTA=?"
                Sql &= " AND TIPOORDINE='P' AND CHIAVEORDINE=" & RecordVersamento.ChiaveOrdine
                Sql &= " AND CHIAVECOLLEGAMENTOMOVIMENTI=" & ChiaveVersamento
                Sql &= " ORDER BY CHIAVE"
                Dim MyCmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                MyCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Dim myDA As New Odbc.OdbcDataAdapter(MyCmd)
                Dim MyTable As New DataTable
                ' The rows are loaded into memory first, so their values are still readable after
                ' each movement has been deleted in the loop.
                myDA.Fill(MyTable)

                For Each MRow As DataRow In MyTable.Rows
                    ' A movement created by a quality-control pick is removed through
                    ' EliminaPrelievo; any other is deleted directly as a stock movement.
                    If MRow("CHIAVEPRELIEVO") > 0 Then
                        If Not FunzioniQ.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, MRow("CHIAVEPRELIEVO"), True) Then
                            Throw New Exception("er_EliminaPrelievo")
                        End If
                    Else
                        If Not FunzioniMagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MRow("CHIAVE"), True, False, "") Then
                            Throw New Exception("er_EliminaMovimentoMagazzino")
                        End If
                    End If

                    ' For a job-order pick movement whose detail key is positive and, compared as
                    ' text, differs from the product code, the moved QUANTITA is passed back to
                    ' the detail's in-order quantity.
                    If (MRow("CAUSALE") & "").Trim = (RecordCausale.Codice & "").Trim AndAlso
                        (MRow("CHIAVEDETTAGLIORIGACOMMESSA") & "").Trim <> (MRow("PRODOTTO") & "").Trim AndAlso _
                        MRow("CHIAVEDETTAGLIORIGACOMMESSA") > 0 Then
                        If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, MRow("CHIAVEDETTAGLIORIGACOMMESSA"), FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, MRow("QUANTITA")) Then
                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                        End If
                    End If
                Next

            End If

            'aggiorno i totali della rilevazione
            If Not AggiornaRilevazioneOre(dbDataRead, DBdata, DBdataTran, RecordVersamento.ChiaveRilevazione, AggiornaProgramma, AggiornaFase, AggiornaOrdine) Then
                Throw New Exception("er_AggiornaRilevazioneOre_" & RecordVersamento.ChiaveRilevazione)
            End If

            ' in funzione di definire lo stato
            RecuperaRecordOrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, RecordRilevazione.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RecuperaRecordOrdineProduzione.Chiave = 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & RecordRilevazione.ChiaveOrdine)
            End If
            AnagraficaFase = FunzioniA.RecuperaAnagraficaFasediProduzione(dbDataRead, RecordFase.CodiceFase)

            If (AnagraficaFase.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & RecordFase.CodiceFase)
            End If

            ' Only storage phases have material requests that this deposit advanced, so only they
            ' need them rewound.
            If AnagraficaFase.isStoccaggio Then

                Dim FunzioniRichieste As New FunzioniRichieste(Login)
                Dim Dati3 As ArrayList = FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, RecordVersamento.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.RichiestaMateriali)
                Dim RecordDettaglioCommessa As New FunzioniCommessa.DettaglioRigaCommessa
                Dim RecordRichiesta As New FunzioniRichieste.Richiesta
                Dim RecuperaRecordGiacenzaProdottoAMagazzino As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
                Dim RecuperaRecordMagazzinoDefault As FunzioniMagazzino.Magazzino
                RecuperaRecordMagazzinoDefault = FunzioniMagazzino.RecuperaInformazioniMazzinoDefault(dbDataRead)
                ' When the load mode books the ordered or remaining quantity, the check below
                ' looks at the booked quantity of the detail; otherwise it looks at its in-order
                ' quantity.
                Dim tipocaricamento As FunzioniCommessa.ModalitaCaricoInCommessa = FunzioniCommessa.CalcolaModalitaCaricamentoQtaInCommessa(TelnoVan.TelnoVan.TipoOrdine.RichiestaMateriali)
                Dim flagprenotaqtadedotta As Boolean
                flagprenotaqtadedotta = (tipocaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.PrenotaOrdinato _
                Or tipocaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.PrenotaResiduo)
                For Each RecordSuCommessa As FunzioniRichieste.RichiestaRigaOrdineLegame In Dati3
                    RecordRichiesta = FunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RecordSuCommessa.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RecordRichiesta.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRichiesta_" & RecordSuCommessa.ChiaveRichiesta)
                    End If
                    If RecordRichiesta.ChiaveDettaglioRigaCommessa > 0 Then
                        RecordDettaglioCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, RecordRichiesta.ChiaveDettaglioRigaCommessa)
                        If RecordDettaglioCommessa.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & RecordRichiesta.ChiaveDettaglioRigaCommessa)
                        End If
                        ' A request is rewound only when the job-order detail still holds quantity
                        ' of the kind the load mode uses.
                        If (Not (flagprenotaqtadedotta) AndAlso RecordDettaglioCommessa.QuantitaInCommessa > 0) OrElse _
                            (flagprenotaqtadedotta AndAlso RecordDettaglioCommessa.QtaPrenotata > 0) Then ' posso scalare...
                            'scalo dalla richiesta e dal record dettaglio commessa: ultimo  (saldato)
                            Dim winum As Decimal = 0

                            Dim flaginc As Boolean = True
                            If flagprenotaqtadedotta AndAlso RecordDettaglioCommessa.QtaPrenotata > 0 Then flaginc = False

                            Dim qtadistinta As Decimal = RecordVersamento.Quantita

                            ' The room left on the order is its quantity minus what is deposited,
                            ' plus this deposit when AggiornaOrdine is False. Example: order 100,
                            ' deposited 95, deposit 10: with AggiornaOrdine True the room is 5, so
                            ' winum is 5 and qtadistinta 5; with False the room is 15 and the
                            ' whole 10 goes to qtadistinta.
                            Dim qtadascalare2 As Decimal = (RecuperaRecordOrdineProduzione.Quantita - RecuperaRecordOrdineProduzione.QuantitaVersata) + If(AggiornaOrdine, 0D, qtadistinta)

                            If RecordVersamento.Quantita > qtadascalare2 Then
                                winum = RecordVersamento.Quantita - qtadascalare2
                                qtadistinta = qtadascalare2
                            End If
                            ' The part beyond the order's room is taken off the request with no
                            ' order type, separately from the part that counts as deposited.
                            If winum > 0 Then
                                If Not FunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, RecordRichiesta.Chiave, _
                                                                                                     -winum, Now.ToString("yyyyMMdd"),
                                                                                                     TelnoVan.TelnoVan.TipoOrdine.NessunOrdine, False, -1D, False, False, True) Then
                                    Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                End If
                            End If

                            ' aggiorna le quantità versate sulla richiesta
                            If Not FunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, RecordRichiesta.Chiave, _
                                                                                                     -qtadistinta, Now.ToString("yyyyMMdd"),
                                                                                                     TelnoVan.TelnoVan.TipoOrdine.RichiestaMateriali, False, -1D, False, False, True) Then
                                Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                            End If

                        End If
                        ' The descriptive fields of the job-order detail are refreshed whether or
                        ' not quantities were rewound above.
                        If Not FunzioniCommessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True, RecordRichiesta.ChiaveDettaglioRigaCommessa, _
                                                                                              RecordVersamento.ChiaveOrdine, RecordVersamento.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.RichiestaMateriali) Then
                            Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                        End If


                        Dim costo As Double = CalcolaPrezzoTotaleRilevazioniSuComponente(DBdata, DBdataTran, RecordRichiesta.CodiceCommessa, RecordRichiesta.ChiaveDettaglioRigaCommessa)
                        ' A return of -1 means the cost could not be computed.
                        If costo = -1 Then
                            Throw New Exception("er_CalcolaPrezzoTotaleRilevazioniSuComponente_" & RecordRichiesta.ChiaveDettaglioRigaCommessa)
                        End If

                        ' The total cost of the component is turned into a unit cost by dividing
                        ' by the quantity of the time record.
                        costo = costo / RecordRilevazione.Quantita

                        ' Every stock movement of this order recorded as material request gets
                        ' that unit cost as its new price.
                        Dim righeM As ArrayList = FunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveRigaOrdine(DBdata, DBdataTran, RecordRilevazione.ChiaveOrdine,
                                                                                                                 RecordRilevazione.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.RichiestaMateriali)
                        For Each RMov As FunzioniMagazzino.MovimentoMagazzino In righeM
                            If Not FunzioniMagazzino.ModificaPrezzoMovimentoMagazzino(DBdata, DBdataTran, RMov.Chiave, costo) Then
                                Throw New Exception("er_ModificaPrezzoMovimentoMagazzino_" & RMov.Chiave)
                            End If

                        Next

                    End If

                Next

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of the enumerator into a variant structure, reading CHIAVE, KVERS,
    ''' KORDINE, VARIANTE, QUANTITA and QUANTITASCARTI. The caller must already have moved the
    ''' enumerator onto a row; a missing column or a value that does not convert ends in the catch,
    ''' which logs and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaVarianteVersProduzione(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of DataRow)) As FunzioniOrdiniProduzione.VarianteVersProduzione
        Try
            Return New FunzioniOrdiniProduzione.VarianteVersProduzione With _
            {.Chiave = RigheDati.Current("CHIAVE"), .KVersamento = RigheDati.Current("KVERS"), .KOrdine = RigheDati.Current("KORDINE"), _
              .Variante = RigheDati.Current("VARIANTE"), .QuantitaVersata = RigheDati.Current("QUANTITA"), .QuantitaScarti = RigheDati.Current("QUANTITASCARTI")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads one variant by key through the overload that takes a connection, opening a connection
    ''' of its own from the company connection string, so it runs outside any caller's transaction.
    ''' </summary>
    Public Function RecuperaVarianteVersProduzione(ByVal Chiave As Integer) As FunzioniOrdiniProduzione.VarianteVersProduzione
        Dim RecordVariante As FunzioniOrdiniProduzione.VarianteVersProduzione

        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The overload's result is returned as is, so a record it did not find comes back
            ' however that overload reports it.
            RecordVariante = RecuperaVarianteVersProduzione(DBdata, Chiave)

            DBdata.Close()

            Return RecordVariante

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Any failure, including a failed open, is logged and yields Nothing rather than an
            ' exception.
            Return Nothing

        Finally

            ' The Finally block closes the connection on the error path too; on success it is
            ' already closed, and the state test prevents a second Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function



#End Region


End Class
