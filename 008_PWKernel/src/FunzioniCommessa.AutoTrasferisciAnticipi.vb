' Moves the quantities held on a job order's advance ("ANTICIPI") detail rows onto the ordinary
' detail rows of the same job order that need the same product, inside one ODBC transaction. The
' wrapper opens a transactional connection and a second read connection on the company database,
' calls the worker overload, and commits only when it returns True; otherwise it logs and rolls
' back. The worker finds the advance root row and then walks every advance row below it. It skips
' rows that have open parent-reservation movement rows, rows tied to outgoing requests, and rows
' referenced in dt_ordter_rows_dis or dt_ordprz_dis, and hands each transferable quantity to
' TrasferisciDaAnticipi and TrasferisciAnticipi_AggiornaRichieste. Once an advance row is used up
' and has nothing in progress, the worker removes it, clearing the parent's children flag first
' when needed, and leaves commit and rollback to whoever owns the transaction.
Imports System.Collections.Generic
Imports TelnoVan

Imports System.Collections.Specialized

Partial Public Class FunzioniCommessa


    ''' <summary>
    ''' Trasferisce gli anticipi di una commessa su una commessa
    ''' </summary>
    Public Function AutoTrasferisciAnticipi(Commessa As String) As Boolean
        ' DBData carries the transaction; every write in the worker runs on it together with
        ' DBDataTran, so a single commit or rollback covers all of them.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        ' A second connection to the same database, opened without a transaction and passed to the
        ' worker for the helpers that also take a read connection, such as TrasferisciDaAnticipi
        ' and EliminaDettaglioRigaCommessa.
        Dim DBDataRead As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction has to exist before the worker runs, because ADO.NET requires every
            ' command on a connection with a pending local transaction to carry it, and the worker
            ' binds all its commands to DBDataTran.
            DBDataTran = DBData.BeginTransaction

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            ' The worker catches its own exceptions and returns False; raising an exception here
            ' sends that case into the Catch below so the transaction is rolled back, with the job
            ' order code in the message.
            If AutoTrasferisciAnticipi(DBDataRead, DBData, DBDataTran, Commessa) = False Then _
                Throw New Exception("er_AutoTrasferisciAnticipi_" & Commessa)

            ' Reached only when the worker succeeded, so the transfers, request updates, flag
            ' changes and deletions all become visible together.
            DBDataTran.Commit()

            DBData.Close()
            DBDataRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when the failure came before BeginTransaction, for
            ' example when Open fails, and then there is nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            ' Finally runs on success and failure alike; the state checks skip connections already
            ' closed on the success path and close those left open when an exception jumped past
            ' the Close calls.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Trasferisce gli anticipi della commessa sulle righe di destinazione
    ''' </summary>
    Public Function AutoTrasferisciAnticipi(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Commessa As String) As Boolean
        ' This overload neither commits nor rolls back, so it can run inside a caller's larger
        ' transaction. Any exception below, including the er_ ones raised when a helper fails, is
        ' logged and turned into False, leaving writes already made pending on the caller's
        ' transaction.
        Try
            Dim FunzioniRichiesteKernel As New FunzioniRichieste(Login)
            Dim FunzioniMagazzinoKernel As New FunzioniMagazzino(Login)


            ' Read once before the loop; the Prenota mode switches on both the reservation checks
            ' on advance rows and the extra NOT EXISTS filter on destination rows.
            Dim ModalitaPrelievoMagazzino As ModalitaPrelievoMagazzino = CalcolaModalitaPrelievoMagazzino()
            ' Computed for production orders and passed unchanged to every TrasferisciDaAnticipi
            ' call.
            Dim ModalitaImpegnoAcquisitoODL As ModalitaCaricoInCommessa = CalcolaModalitaCaricamentoQtaInCommessa(TelnoVan.TelnoVan.TipoOrdine.OrdineDiProduzione)

            Dim SQLQuery As String

            'controllo se č gią stato creato un anticipo
            SQLQuery = "SELECT COALESCE(CHIAVE, 0) FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' Looks for the advance root, the detail row of this job order whose product code is
            ' ANTICIPI; a null Commessa is searched as an empty string and COALESCE turns a null
            ' key into 0.
            SQLQuery &= " AND CODICECOMMESSA = '" & Utility.ValidateString(If(Commessa, "").Trim(), TelnoVan.TelnoVan.MatchType.Equal) & "' AND CODICEPRODOTTO = 'ANTICIPI'"
            SQLQuery &= " AND OBSOLETO = 'false'"


            Dim CMD As New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)

            Dim ChiaveAnticipo As Object = CMD.ExecuteScalar
            Dim IdAnticipo As Integer = 0
            ' ExecuteScalar yields Nothing when no row matches; then, or with a key of 0,
            ' IdAnticipo stays 0 and the function returns True without changing anything.
            If ChiaveAnticipo IsNot Nothing AndAlso ChiaveAnticipo IsNot DBNull.Value Then
                IdAnticipo = Integer.Parse(ChiaveAnticipo)
            End If

            If IdAnticipo > 0 Then
                'non č un padre creato per l'anticipo
                SQLQuery = "SELECT * FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                ' Takes every other advance row of the job order, recognised by -ANTICIPI- inside
                ' its full code, leaving out the root found above.
                SQLQuery &= " AND CODICECOMMESSA = '" & Utility.ValidateString(If(Commessa, "").Trim(), TelnoVan.TelnoVan.MatchType.Equal) & "' AND CODICECOMPLETO LIKE '%-ANTICIPI-%' AND CHIAVE <> " & IdAnticipo
                SQLQuery &= " AND OBSOLETO = 'false'"
                SQLQuery &= " ORDER BY LIVELLO DESC"

                CMD = New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)

                Dim DA As New System.Data.Odbc.OdbcDataAdapter(CMD)
                Dim PadriAnticipiDT As New DataTable
                ' The list is read once, before any change, so values taken from these rows later,
                ' such as PRESENZAFIGLI or the in-progress quantities, are the ones stored before
                ' this run's updates.
                DA.Fill(PadriAnticipiDT)

                Dim PadriAnticipiENum As IEnumerator(Of DataRow) = PadriAnticipiDT.Rows.GetEnumerator

                Dim TrovatoDT As New DataTable
                Dim TrovatoENum As IEnumerator(Of DataRow) = Nothing

                Dim NRiga As Integer = 0
                ' AnticipoEsaurito, Completato and Prenotato are reset for each advance row;
                ' together they decide at the end whether that row may be deleted.
                Dim AnticipoEsaurito As Boolean = False
                Dim Completato As Boolean = True

                Dim QuantitaAnticipoDisponibile As Decimal = 0
                Dim DettaglioQtaPadre As New DettaglioRigaCommessa
                Dim QuantitaInOrdineAcquistoPadre As Decimal = 0
                Dim QuantitaInOrdineContoLavoroPadre As Decimal = 0
                Dim QuantitaInLavorazionePadre As Decimal = 0

                Dim ElencoRichiestheAssociateDaAnticipo As ArrayList = Nothing
                Dim ElencoRighelisteRichiesta As ArrayList = Nothing

                Dim RichiestaDaAnticipo As FunzioniRichieste.Richiesta
                Dim RichiestaRigaOrdineLegameAssociata As FunzioniRichieste.RichiestaRigaOrdineLegame

                Dim GeneraNotaPerRichiesta As New Collections.Specialized.StringCollection
                ' Filled per advance row, with {0} as the movement row type and {1} as the advance
                ' row key. Wrapping the stored list in commas matches whole keys only: the list
                ' 5,12 becomes ,5,12, which matches %,12,% but not %,2,%.
                Dim CondizioneRiferimentiCodaDocumentale As String = "TIPO = {0} AND TIPOLISTACHIAVIORIGINE=" & TipoRichiesta.CaricoAnticipo & _
                                                                     " AND CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE '%,{1},%'"


                Dim ElencoRighelisteMovimentazioneAnticipo As ArrayList = Nothing
                Dim ElencoRighelisteMovimentazioneAnticipoPrenotatePadre As ArrayList = Nothing

                Dim Prenotato As Boolean = False

                While PadriAnticipiENum.MoveNext
                    ' What the advance row holds in the job order is the most that can be spread
                    ' over destination rows; each transfer below subtracts from it.
                    QuantitaAnticipoDisponibile = PadriAnticipiENum.Current.Item("QUANTITAINCOMMESSA")
                    Completato = True  'Compeltato mi dice se all'interno della riga anticipo posso impegnare ancora quantitā
                    'di anticipo disponibile. Se č falso significa che l'anticipo č esaurito.

                    Prenotato = False

                    QuantitaInOrdineAcquistoPadre = PadriAnticipiENum.Current.Item("QUANTITAINORDINEACQUISTO")
                    QuantitaInOrdineContoLavoroPadre = PadriAnticipiENum.Current.Item("QUANTITAINORDINECONTOLAVORO")
                    QuantitaInLavorazionePadre = PadriAnticipiENum.Current.Item("QUANTITAINLAVORAZIONE")

                    ' Completato starts False when any of these six quantities on the advance row
                    ' is positive, and only the check after the request update can set it back.
                    If PadriAnticipiENum.Current.Item("QUANTITAINORDINEACQUISTO") + PadriAnticipiENum.Current.Item("QUANTITAINORDINECONTOLAVORO") + _
                      PadriAnticipiENum.Current.Item("QUANTITAINALLESTIMENTO") + PadriAnticipiENum.Current.Item("QUANTITAINLAVORAZIONE") + _
                      PadriAnticipiENum.Current.Item("QUANTITAINORDINEACQUISTOINTRANSITO") + PadriAnticipiENum.Current.Item("QUANTITAINORDINECONTOLAVOROINTRANSITO") > 0 Then
                        Completato = False
                    End If


                    AnticipoEsaurito = False

                    ' The movement list checks run only in Prenota mode and only when nothing is
                    ' in progress; otherwise Prenotato stays False.
                    If Completato AndAlso ModalitaPrelievoMagazzino = ModalitaPrelievoMagazzino.Prenota Then
                        'Se sono in questa modalitā controllo che non é stato fatto prelievo forzato su anticipo
                        GeneraNotaPerRichiesta.Clear()

                        GeneraNotaPerRichiesta.Add(String.Format(CondizioneRiferimentiCodaDocumentale, Integer.Parse(TipoRiferimentoRigheListeMovimentazione.PrenotatoPadreRigaAllestimento), PadriAnticipiENum.Current.Item("CHIAVE")))
                        ElencoRighelisteMovimentazioneAnticipoPrenotatePadre = FunzioniMagazzinoKernel.RecuperaRigheListeMovimentazioneAperte(DBData, DBDataTran, False, "CHIAVE", GeneraNotaPerRichiesta)
                        If ElencoRighelisteMovimentazioneAnticipoPrenotatePadre Is Nothing Then _
                            Throw New Exception("er_RecuperaRigheListeMovimentazioneAperte_" & PadriAnticipiENum.Current.Item("CHIAVE"))

                        ' An open parent-reservation movement row pointing at this advance row
                        ' skips it entirely, with no transfer and no deletion.
                        If ElencoRighelisteMovimentazioneAnticipoPrenotatePadre.Count > 0 Then _
                            Continue While

                        'Potrebbe essere ridondante controllare sul padre.
                        'Se scaricato di lavorazione il figlio č anche scaricato di lavorazione il padre.
                        GeneraNotaPerRichiesta.Clear()
                        GeneraNotaPerRichiesta.Add(String.Format(CondizioneRiferimentiCodaDocumentale, Integer.Parse(TipoRiferimentoRigheListeMovimentazione.PrenotatoRigaAllestimento), PadriAnticipiENum.Current.Item("CHIAVE")))
                        ElencoRighelisteMovimentazioneAnticipo = FunzioniMagazzinoKernel.RecuperaRigheListeMovimentazioneAperte(DBData, DBDataTran, False, "CHIAVE", GeneraNotaPerRichiesta)
                        If ElencoRighelisteMovimentazioneAnticipo Is Nothing Then _
                            Throw New Exception("er_RecuperaRigheListeMovimentazioneAperte_" & PadriAnticipiENum.Current.Item("CHIAVE"))

                        ' An open reservation movement row does not stop the transfer, but it sets
                        ' Prenotato, which keeps the advance row from being deleted at the end.
                        If ElencoRighelisteMovimentazioneAnticipo.Count > 0 Then _
                            Prenotato = True
                    End If

                    'Recupero le richieste associate a quel dettaglio della riga commessa

                    ElencoRichiestheAssociateDaAnticipo = FunzioniRichiesteKernel.RecuperaRichiesteDaChiaveDettaglioRigaCommessa(DBData, DBDataTran, Commessa, PadriAnticipiENum.Current.Item("CHIAVE"), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ' Nothing means the lookup failed and aborts the run; an empty list simply
                    ' means no linked requests.
                    If ElencoRichiestheAssociateDaAnticipo Is Nothing Then _
                        Throw New Exception("er_RecuperaRichiesteDaChiaveDettaglioRigaCommessa_" & PadriAnticipiENum.Current.Item("CHIAVE"))


                    'Recupero la richiesta associata a quella commessa
                    For Each RichiestaDaAnticipo In ElencoRichiestheAssociateDaAnticipo

                        ElencoRighelisteRichiesta = FunzioniRichiesteKernel.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, RichiestaDaAnticipo.Chiave)
                        If ElencoRighelisteRichiesta Is Nothing Then _
                            Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & RichiestaDaAnticipo.Chiave)

                        For Each RichiestaRigaOrdineLegameAssociata In ElencoRighelisteRichiesta

                            If RichiestaRigaOrdineLegameAssociata.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.RichiestaAcquisto OrElse _
                              RichiestaRigaOrdineLegameAssociata.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.RichiestaProduzione Then

                                ' Continue While leaves both For Each loops and goes to the next
                                ' advance row, so one link of either of these two types on any
                                ' linked request is enough to skip the row.
                                Continue While  'Al momento non faccio trasferimento da anticipo se ne sta giā uscendo
                            End If

                        Next

                    Next


                    SQLQuery = "SELECT COUNT(*) FROM dt_ordter_rows_dis WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                    SQLQuery &= " AND CHIAVEDETTAGLIORIGACOMMESSA = " & PadriAnticipiENum.Current.Item("CHIAVE")

                    CMD = New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)

                    ' All the work sits in the Else, so an advance row referenced by at least one
                    ' dt_ordter_rows_dis row gets neither transfer nor deletion and the loop moves
                    ' on.
                    If CMD.ExecuteScalar > 0 Then
                    Else
                        SQLQuery = "SELECT COUNT(*) FROM dt_ordprz_dis WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                        SQLQuery &= " AND CHIAVEDETTAGLIORIGACOMMESSA = " & PadriAnticipiENum.Current.Item("CHIAVE")

                        CMD = New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)

                        ' Same outcome for dt_ordprz_dis; only advance rows referenced by neither
                        ' table reach the transfer.
                        If CMD.ExecuteScalar > 0 Then
                            Continue While
                        Else
                            SQLQuery = "SELECT CHIAVE FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                            ' Destinations are ordinary rows of the same job order with the
                            ' advance row's product. ODBC binds ? by position, so the single
                            ' parameter added below fills it whatever name it is given.
                            SQLQuery &= " AND CODICECOMMESSA = '" & Utility.ValidateString(If(Commessa, "").Trim(), TelnoVan.TelnoVan.MatchType.Equal) & "' AND CODICEPRODOTTO = ? "
                            SQLQuery &= " AND CODICECOMPLETO NOT LIKE '%-ANTICIPI-%' AND OBSOLETO = 'false'"
                            'MODIFICA forzo l'anticipo se ho scaricato di lavorazione il figlio potrei trovarmi il padre non modificabile perch sono su magazzino senza prenotazione
                            If ModalitaPrelievoMagazzino = ModalitaPrelievoMagazzino.Prenota Then
                                ' In Prenota mode, candidates already named by a reservation
                                ' movement row of a job order are excluded, using the same
                                ' comma-wrapped whole-key match correlated to each candidate's
                                ' CHIAVE.
                                SQLQuery &= " AND NOT EXISTS ("
                                SQLQuery &= " SELECT 1 FROM dt_maga_list_rows WHERE TIPO=" & TipoRiferimentoRigheListeMovimentazione.PrenotatoRigaAllestimento
                                SQLQuery &= " AND TIPOLISTACHIAVIORIGINE=" & TipoRiferimentoListeMovimentazione.Commessa
                                SQLQuery &= " AND CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE CONCAT('%,', dt_commes_detail.CHIAVE , ',%')"
                                SQLQuery &= " )"
                            End If


                            CMD = New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)
                            CMD.Parameters.AddWithValue("CODICEPRODOTTO", PadriAnticipiENum.Current.Item("CODICEPRODOTTO"))

                            DA = New System.Data.Odbc.OdbcDataAdapter(CMD)
                            ' TrovatoDT is reused for every advance row and Fill appends, so
                            ' clearing first keeps the previous row's destinations out of this
                            ' search.
                            TrovatoDT.Clear()
                            DA.Fill(TrovatoDT)
                            TrovatoENum = TrovatoDT.Rows.GetEnumerator

                            Dim QuantitaDaTrasferire As Decimal = 0
                            Dim QuantitaTrasferibile As Decimal = 0

                            While TrovatoENum.MoveNext
                                DettaglioQtaPadre = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, TrovatoENum.Current.Item("CHIAVE"))

                                ' A returned detail without a positive Chiave is treated as a
                                ' failed lookup.
                                If Not DettaglioQtaPadre.Chiave > 0 Then _
                                    Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & TrovatoENum.Current.Item("CHIAVE"))

                                'Verificare se c'č della quantitā da trasferire
                                QuantitaDaTrasferire = DettaglioQtaPadre.Quantita - DettaglioQtaPadre.QuantitaInCommessa - DettaglioQtaPadre.QuantitaInOrdineAcquisto - DettaglioQtaPadre.QuantitaInOrdineAcquistoInTransito - DettaglioQtaPadre.QuantitaInOrdineContoLavoro - DettaglioQtaPadre.QuantitaInOrdineContoLavoroInTransito _
                                    - DettaglioQtaPadre.QuantitaInLavorazione - DettaglioQtaPadre.QtaEreditata - DettaglioQtaPadre.QtaEreditataAcq
                                ' Takes the destination's uncovered quantity, Quantita less what
                                ' is already in the job order, on order or in transit, in
                                ' processing or inherited. Example: Quantita 10,
                                ' QuantitaInCommessa 3, QuantitaInOrdineAcquisto 2, the rest 0,
                                ' gives 5; with 4 available on the advance, 4 moves. A zero or
                                ' negative result moves nothing.
                                QuantitaTrasferibile = Math.Min(QuantitaDaTrasferire, QuantitaAnticipoDisponibile)

                                If QuantitaTrasferibile > 0 Then
                                    If Not TrasferisciDaAnticipi(DBDataRead, DBData, DBDataTran, PadriAnticipiENum.Current.Item("CHIAVE"), DettaglioQtaPadre.Chiave, QuantitaTrasferibile, ModalitaImpegnoAcquisitoODL) Then _
                                            Throw New Exception("er_TrasferisciDaAnticipi_ANTICIPO:" & PadriAnticipiENum.Current.Item("CHIAVE") & "_DESTINAZIONE:" & DettaglioQtaPadre.Chiave & "_QTA:" & QuantitaTrasferibile)

                                    ' Continuing the example, availability drops from 4 to 0,
                                    ' which ends the search over destinations below.
                                    QuantitaAnticipoDisponibile -= QuantitaTrasferibile
                                End If

                                ' Requests are updated even when nothing moved, as long as the
                                ' advance row itself had quantities on order or in processing; the
                                ' three values passed were read from the advance row before the
                                ' loop.
                                If QuantitaTrasferibile > 0 OrElse QuantitaInOrdineAcquistoPadre + QuantitaInOrdineContoLavoroPadre + QuantitaInLavorazionePadre > 0 Then
                                    'Mi aggiorno le richieste che hanno mosso il padre.
                                    If Not TrasferisciAnticipi_AggiornaRichieste(DBData, DBDataTran, Commessa, PadriAnticipiENum.Current.Item("CHIAVE"), DettaglioQtaPadre.Chiave, QuantitaTrasferibile, QuantitaInOrdineAcquistoPadre, QuantitaInOrdineContoLavoroPadre, QuantitaInLavorazionePadre) Then
                                        Throw New Exception("er_TrasferisciAnticipi_AggiornaRichieste_" & PadriAnticipiENum.Current.Item("CHIAVE") & "_" & DettaglioQtaPadre.Chiave & "_" & QuantitaTrasferibile)
                                    End If

                                    ' Completato can only turn True again here, when those
                                    ' quantities plus the in-preparation and both in-transit ones,
                                    ' read from the advance row, sum to zero.
                                    If QuantitaInOrdineAcquistoPadre + QuantitaInOrdineContoLavoroPadre + QuantitaInLavorazionePadre + PadriAnticipiENum.Current.Item("QUANTITAINALLESTIMENTO") + PadriAnticipiENum.Current.Item("QUANTITAINORDINEACQUISTOINTRANSITO") + PadriAnticipiENum.Current.Item("QUANTITAINORDINECONTOLAVOROINTRANSITO") = 0 Then
                                        Completato = True
                                    End If

                                End If

                                ' Reaching 0 marks the advance as used up and stops the search. If
                                ' QUANTITAINCOMMESSA was already 0, this happens after the first
                                ' destination even though nothing moved; with no destinations the
                                ' loop never runs and the row is not deleted.
                                If QuantitaAnticipoDisponibile = 0 Then
                                    AnticipoEsaurito = True
                                    Exit While
                                End If
                            End While

                            ' Deletion needs the advance row fully consumed, nothing in progress
                            ' on it and no reservation movement row found for it.
                            If Not Prenotato AndAlso Completato AndAlso AnticipoEsaurito Then
                                'Elimino la riga di commessa. se la quantitā da spostare era quella disponibile nella riga
                                Dim VerificaPossibilitaRimozioneDettaglioCommessa As Boolean = True
                                Dim PresenzaFigli As Boolean = False

                                ' Concatenating with an empty string lets a null PRESENZAFIGLI
                                ' compare as empty, so only the text true, in any case, counts as
                                ' having children.
                                If (PadriAnticipiENum.Current.Item("PRESENZAFIGLI") & "").Trim.ToLower() = "true" Then
                                    ' ok allows deletion of a row that has children, no keeps the
                                    ' row, and err aborts the whole run.
                                    Select Case ControllaPresenzaQtaFigliInCommessa(DBData, DBDataTran, Commessa, PadriAnticipiENum.Current.Item("CHIAVE"))
                                        Case TelnoVan.TelnoVan.stResult.ok
                                            VerificaPossibilitaRimozioneDettaglioCommessa = True
                                            PresenzaFigli = True
                                        Case TelnoVan.TelnoVan.stResult.no
                                            VerificaPossibilitaRimozioneDettaglioCommessa = False
                                            PresenzaFigli = False
                                        Case TelnoVan.TelnoVan.stResult.err
                                            Throw New Exception("er_ControllaPresenzaQtaFigliInCommessa_" & PadriAnticipiENum.Current.Item("CHIAVE"))
                                    End Select
                                Else
                                    'Se non č un padre verifico se č l'ultimo figlio dell'anticipo.
                                    If PadriAnticipiENum.Current.Item("CHIAVEPADRE") <> IdAnticipo Then
                                        ' For a leaf whose parent is not the advance root, counts
                                        ' the parent's other children in this job order.
                                        SQLQuery = "SELECT COUNT(*) FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                                        SQLQuery &= " AND CODICECOMMESSA = '" & Utility.ValidateString(If(Commessa, "").Trim(), TelnoVan.TelnoVan.MatchType.Equal) & "'"
                                        SQLQuery &= " AND CHIAVEPADRE = " & PadriAnticipiENum.Current.Item("CHIAVEPADRE") & " AND CHIAVE <> " & PadriAnticipiENum.Current.Item("CHIAVE")

                                        CMD = New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)

                                        If CMD.ExecuteScalar = 0 Then
                                            ' When the leaf is its parent's last child, the
                                            ' parent's PRESENZAFIGLI is set to false before the
                                            ' leaf goes; SetFlag must report exactly one row
                                            ' changed or the run fails.
                                            If Not Utility.SetFlag(DBData, DBDataTran, "dt_commes_detail", "false", "PRESENZAFIGLI", New Collections.Specialized.StringCollection From {"CHIAVE = " & PadriAnticipiENum.Current.Item("CHIAVEPADRE")}) = 1 Then
                                                Throw New Exception("er_PRESENZAFIGLI false " & PadriAnticipiENum.Current.Item("CHIAVEPADRE"))
                                            End If
                                        End If
                                    End If
                                End If

                                If VerificaPossibilitaRimozioneDettaglioCommessa Then
                                    ' PresenzaFigli is True only on the ok branch for a row with
                                    ' children; leaf rows pass False.
                                    If Not EliminaDettaglioRigaCommessa(DBDataRead, DBData, DBDataTran, PadriAnticipiENum.Current.Item("CHIAVE"), PresenzaFigli) Then _
                                            Throw New Exception("er_EliminaDettaglioRigaCommessa_" & PadriAnticipiENum.Current.Item("CHIAVE"))
                                End If
                            End If
                        End If

                        'Passo al figlio
                    End If
                End While
            End If

            ' True also covers a job order with no advance root and a run in which every advance
            ' row was skipped.
            Return True
        Catch ex As Exception
            ' No rollback happens here; a False result leaves the transaction to the caller, which
            ' in the wrapper above rolls it back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
