' Moves Richiesta links and quantities between a Prg sales order row and an ordinary sales order
' row, in either direction, and finds which Prg row a sales row could be tied to. The linking
' method works inside a connection and transaction that the caller passes in. It throws on every
' failed read or write, so the caller can roll back all steps together. The lookup and
' presence-check functions each have overloads: one opens its own connection, one reuses a
' connection with no transaction, and one takes both. The wrappers forward with Nothing as the
' transaction and turn any exception into a logged -1.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Math
Partial Public Class FunzioniOrdiniVendita
    ''' <summary>
    ''' With Scollega False, finds an unlinked Richiesta on ObjRigaOrdVen and moves up to that row's
    ''' Quantita of link competenza onto it from the Richieste of ObjRigaPrg. With Scollega True,
    ''' merges the sales Richieste links back into matching Prg links and returns the quantities.
    ''' The caller must supply an open connection and transaction, because any failure throws and
    ''' leaves the rollback to the caller.
    ''' </summary>
    Public Sub SpostaRichiesteProgrammiOrdini(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjRigaPrg As RigaOrdine, ByVal ObjRigaOrdVen As RigaOrdine, Optional ByVal Scollega As Boolean = False)
        Dim Richieste As New FunzioniRichieste(Login)
        Dim ListaRichieste As ArrayList = Richieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBData, DBDataTran, TelnoVan.TelnoVan.TipoOrdine.Vendita, ObjRigaOrdVen.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
        ' A Nothing result means the read failed, which is not the same as an empty list. Throwing
        ' here aborts the caller's transaction before anything is written.
        If ListaRichieste Is Nothing Then Throw New Exception("er_RecuperaRichiesteDaChiaveRigaOrdineRichiesta_ODV_" & ObjRigaOrdVen.Chiave)

        If Not Scollega Then 'Cerco richiesta
            'Se Programma non aveva un aaccantonamento di ordine vendita allo preleva
            Dim RichiestaAccantMancante As New FunzioniRichieste.Richiesta
            For Each ObjRichiesta As FunzioniRichieste.Richiesta In ListaRichieste
                ' A Richiesta stays a candidate if its Quantita equals the sales row quantity or
                ' it has nothing received, ordered or in transit. For example, with a row of 10, a
                ' Richiesta of 8 with 2 received is skipped.
                If ObjRichiesta.Quantita <> ObjRigaOrdVen.Quantita AndAlso (ObjRichiesta.QuantitaRicevuta + ObjRichiesta.QuantitaInOrdine + ObjRichiesta.QuantitaInOrdineInTransito) <> 0 Then Continue For

                Dim ListaRchiesteRigheLegami As ArrayList = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave)
                If ListaRchiesteRigheLegami Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & ObjRichiesta.Chiave)
                ' The first candidate with no links becomes the target, and the search stops
                ' there.
                If ListaRchiesteRigheLegami.Count = 0 Then
                    RichiestaAccantMancante = ObjRichiesta
                    Exit For
                End If
            Next
            If RichiestaAccantMancante.Chiave > 0 Then
                Dim ListaRichiestePrg As ArrayList = Richieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBData, DBDataTran, TelnoVan.TelnoVan.TipoOrdine.Vendita, ObjRigaPrg.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If ListaRichiestePrg Is Nothing Then Throw New Exception("er_RecuperaRichiesteDaChiaveRigaOrdineRichiesta_PRG_" & ObjRigaPrg.Chiave)

                ' QuantitaDaLeggere counts down the sales row quantity still to move, summed over
                ' all Prg Richieste. QuantitaRichiestaCorrente becomes the new Quantita of the Prg
                ' Richiesta being processed.
                Dim QuantitaDaLeggere As Decimal = ObjRigaOrdVen.Quantita
                Dim QuantitaRichiestaCorrente As Decimal = 0
                For Each ObjRichiesta As FunzioniRichieste.Richiesta In ListaRichiestePrg
                    Dim ListaRchiesteRigheLegami As ArrayList = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave)
                    If ListaRchiesteRigheLegami Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & ObjRichiesta.Chiave)

                    QuantitaRichiestaCorrente = ObjRichiesta.Quantita

                    For Each ObjLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRchiesteRigheLegami
                        ' Each link gives up at most what is still needed. For example, with a row
                        ' of 10 and links of 6 and 8, the first link moves 6 (4 left) and the
                        ' second moves 4 (0 left).
                        Dim QuantitaDaSpostare As Decimal = System.Math.Min(ObjLegame.Competenza, QuantitaDaLeggere)

                        If QuantitaDaSpostare = 0 Then Continue For

                        ' The link is split. The original is deleted, the moved part is inserted
                        ' on the target, and the remainder is reinserted on the source. Both
                        ' copies keep the same order, DDT and invoice keys.
                        If Not Richieste.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, ObjRichiesta.Chiave, ObjLegame.ChiaveRigaOrdine, ObjLegame.ChiaveOrdine, ObjLegame.TipoOrdine, ObjLegame.Competenza, True) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & ObjRichiesta.Chiave & " " & ObjLegame.ChiaveRigaOrdine & " " & ObjLegame.ChiaveOrdine)
                        If Not Richieste.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, RichiestaAccantMancante.Chiave, ObjLegame.ChiaveOrdine, ObjLegame.TipoOrdine, ObjLegame.ChiaveRigaOrdine, QuantitaDaSpostare, RichiestaAccantMancante.LineaProduzione, , ObjLegame.ChiaveDDT, ObjLegame.TipoDDT, ObjLegame.ChiaveRigaDDT, ObjLegame.ChiaveFattura, ObjLegame.TipoFattura, ObjLegame.ChiaveRigaFattura) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & RichiestaAccantMancante.Chiave & " " & ObjLegame.ChiaveRigaOrdine & " " & ObjLegame.ChiaveOrdine)
                        ' The remainder is reinserted even when it is zero. In the example above,
                        ' the link of 6 returns to the source with competenza 0 and the link of 8
                        ' returns with 4.
                        If Not Richieste.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, ObjRichiesta.Chiave, ObjLegame.ChiaveOrdine, ObjLegame.TipoOrdine, ObjLegame.ChiaveRigaOrdine, ObjLegame.Competenza - QuantitaDaSpostare, ObjRichiesta.LineaProduzione, , ObjLegame.ChiaveDDT, ObjLegame.TipoDDT, ObjLegame.ChiaveRigaDDT, ObjLegame.ChiaveFattura, ObjLegame.TipoFattura, ObjLegame.ChiaveRigaFattura) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & ObjRichiesta.Chiave & " " & ObjLegame.ChiaveRigaOrdine & " " & ObjLegame.ChiaveOrdine)


                        QuantitaDaLeggere = QuantitaDaLeggere - QuantitaDaSpostare
                        QuantitaRichiestaCorrente = QuantitaRichiestaCorrente - QuantitaDaSpostare
                        If QuantitaDaLeggere <= 0 Then Exit For
                    Next

                    'Se ho assegnamenti sulla richiesta di prg> di qta preso dall'ordine correggo e sposto ad accantonamento
                    If ObjRichiesta.QuantitaRicevuta > 0 Then
                        ' The received quantity that follows the move is capped by the total moved
                        ' so far across all Prg Richieste. For example, with 5 received and 4
                        ' moved, 4 is transferred.
                        Dim QtaDaAccantonamento As Decimal = Math.Min(ObjRichiesta.QuantitaRicevuta, ObjRigaOrdVen.Quantita - QuantitaDaLeggere)

                        If QtaDaAccantonamento > 0 Then
                            ' Stato is 0 only when the whole received quantity leaves this
                            ' Richiesta. Otherwise ObjRichiesta.DataArrivoEffettivo is passed on.
                            Dim Stato As Integer = If(QtaDaAccantonamento = ObjRichiesta.QuantitaRicevuta, 0, ObjRichiesta.DataArrivoEffettivo)
                            ' The same quantity is subtracted here and added on the target in the
                            ' next call, so the received total across both Richieste is unchanged.
                            If Not Richieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave, -QtaDaAccantonamento, Stato) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_STORNA_" & ObjRichiesta.Chiave)
                            If Not Richieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, RichiestaAccantMancante.Chiave, QtaDaAccantonamento, ObjRichiesta.DataArrivoEffettivo) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_VENDITA_" & RichiestaAccantMancante.Chiave)
                        End If
                    End If


                    ' When links were consumed, the Prg Richiesta shrinks by what was moved. When
                    ' it had no links, the sales row quantity is taken straight off its Quantita
                    ' (for example 12 - 10 = 2) and the loop ends.
                    If ObjRichiesta.Quantita <> QuantitaRichiestaCorrente Then
                        If Not Richieste.ModificaRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave, ObjRichiesta.UnitaMisura, QuantitaRichiestaCorrente, , ObjRichiesta.LineaProduzione, ObjRichiesta.DataEvasione) Then Throw New Exception("er_ModificaRichiesta " & ObjRichiesta.Chiave)
                    ElseIf ListaRchiesteRigheLegami.Count = 0 Then
                        Dim QtaDaSpostare As Decimal = ObjRichiesta.Quantita - ObjRigaOrdVen.Quantita
                        If Not Richieste.ModificaRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave, ObjRichiesta.UnitaMisura, QtaDaSpostare, , ObjRichiesta.LineaProduzione, ObjRichiesta.DataEvasione) Then Throw New Exception("er_ModificaRichiesta " & ObjRichiesta.Chiave)
                        Exit For
                    End If

                    ' Stops once the whole sales row quantity has been moved.
                    If QuantitaDaLeggere <= 0 Then Exit For
                Next
            End If
        Else
            'Recupero le richieste coinvolte 
            Dim ListaRichiestePrg As ArrayList = Richieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBData, DBDataTran, TelnoVan.TelnoVan.TipoOrdine.Vendita, ObjRigaPrg.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ListaRichiestePrg Is Nothing Then Throw New Exception("er_RecuperaRichiesteDaChiaveRigaOrdineRichiesta_PRG_" & ObjRigaPrg.Chiave)


            'Scollego lrighe
            Dim DatiRicLegPrgAccantMancante As Dictionary(Of Integer, List(Of FunzioniRichieste.RichiestaRigaOrdineLegame)) = New Dictionary(Of Integer, List(Of FunzioniRichieste.RichiestaRigaOrdineLegame))
            For Each ObjRichiesta As FunzioniRichieste.Richiesta In ListaRichiestePrg
                Dim ListaLegami As ArrayList = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave)
                If ListaLegami Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & ObjRichiesta.Chiave)

                DatiRicLegPrgAccantMancante.Add(ObjRichiesta.Chiave, ListaLegami.Cast(Of FunzioniRichieste.RichiestaRigaOrdineLegame).ToList)
            Next

            ' DatiSpostamento sums the competenza returned to each Prg Richiesta.
            ' DatiSpostamentoQtaDAAccantOrd sums the part of that which was already received. Both
            ' are applied only after every sales Richiesta is processed.
            Dim DatiSpostamento As New Dictionary(Of Integer, Decimal)
            Dim DatiSpostamentoQtaDAAccantOrd As New Dictionary(Of Integer, Decimal)
            For Each ObjRichiesta As FunzioniRichieste.Richiesta In ListaRichieste
                ' Sales Richieste that already have QuantitaEvasa keep their links and quantities.
                If ObjRichiesta.QuantitaEvasa > 0 Then Continue For

                Dim ListaRchiesteRigheLegami As ArrayList = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave)
                If ListaRchiesteRigheLegami Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & ObjRichiesta.Chiave)

                Dim QtaDaSottrarreAPrg As Decimal = 0
                ' Starts at the sales Richiesta's received quantity and is handed out link by link
                ' until used up.
                Dim QtaDaAccantonaAPrg As Decimal = ObjRichiesta.QuantitaRicevuta
                Dim Trovato As Boolean = False
                For Each ObjLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRchiesteRigheLegami
                    Trovato = False
                    For Each ObjRicPrg As FunzioniRichieste.Richiesta In ListaRichiestePrg
                        Dim ListaLegamiRichPrg As List(Of FunzioniRichieste.RichiestaRigaOrdineLegame) = DatiRicLegPrgAccantMancante.Item(ObjRicPrg.Chiave)

                        ' A Prg link matches when it has QuantitaSpostam above zero and the same
                        ' order type, order, order row and positive competenza as the sales link.
                        For Each LegamePrg As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaLegamiRichPrg.Where(Function(x) x.QuantitaSpostam > 0 AndAlso x.Competenza = ObjLegame.Competenza AndAlso x.TipoOrdine = ObjLegame.TipoOrdine AndAlso x.ChiaveOrdine = ObjLegame.ChiaveOrdine AndAlso x.ChiaveRigaOrdine = ObjLegame.ChiaveRigaOrdine AndAlso x.Competenza > 0)
                            'non sposto la riga dell'ordine del programma ricevuta sulla richiesta di accantonamento
                            If Not Richieste.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, ObjRicPrg.Chiave, LegamePrg.ChiaveRigaOrdine, LegamePrg.ChiaveOrdine, LegamePrg.TipoOrdine, LegamePrg.Competenza, True) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & ObjRicPrg.Chiave & " " & LegamePrg.ChiaveRigaOrdine & " " & LegamePrg.ChiaveOrdine)
                            ' The Prg link is rewritten with the sales link's competenza added.
                            ' For example, 4 plus 4 gives 8.
                            If Not Richieste.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, ObjRicPrg.Chiave, LegamePrg.ChiaveOrdine, LegamePrg.TipoOrdine, LegamePrg.ChiaveRigaOrdine, LegamePrg.Competenza + ObjLegame.Competenza, ObjRicPrg.LineaProduzione, , LegamePrg.ChiaveDDT, LegamePrg.TipoDDT, LegamePrg.ChiaveRigaDDT, LegamePrg.ChiaveFattura, LegamePrg.TipoFattura, LegamePrg.ChiaveRigaFattura) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & ObjRicPrg.Chiave & " " & LegamePrg.ChiaveRigaOrdine & " " & LegamePrg.ChiaveOrdine)

                            If Not DatiSpostamento.ContainsKey(ObjRicPrg.Chiave) Then DatiSpostamento.Add(ObjRicPrg.Chiave, 0)
                            DatiSpostamento(ObjRicPrg.Chiave) += ObjLegame.Competenza

                            ' Each matched link takes back as much of the received quantity as its
                            ' competenza allows. For example, with 3 received and a competenza of
                            ' 5, Qta is 3 and nothing is left for later links.
                            If QtaDaAccantonaAPrg > 0 Then
                                Dim Qta As Decimal = Math.Min(ObjLegame.Competenza, QtaDaAccantonaAPrg)
                                QtaDaSottrarreAPrg += Qta
                                QtaDaAccantonaAPrg -= Qta
                                If Not DatiSpostamentoQtaDAAccantOrd.ContainsKey(ObjRicPrg.Chiave) Then DatiSpostamentoQtaDAAccantOrd.Add(ObjRicPrg.Chiave, 0)
                                DatiSpostamentoQtaDAAccantOrd(ObjRicPrg.Chiave) += Qta
                            End If

                            Trovato = True
                            ' Only the first matching Prg link absorbs a sales link. Trovato then
                            ' also breaks the loop over Prg Richieste.
                            Exit For
                        Next
                        If Trovato Then Exit For
                    Next
                    ' The sales link is deleted only when a match took its competenza. Unmatched
                    ' links stay on the sales Richiesta.
                    If Trovato Then If Not Richieste.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, ObjRichiesta.Chiave, ObjLegame.ChiaveRigaOrdine, ObjLegame.ChiaveOrdine, ObjLegame.TipoOrdine, ObjLegame.Competenza) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & ObjRichiesta.Chiave & " " & ObjLegame.ChiaveRigaOrdine & " " & ObjLegame.ChiaveOrdine)
                Next

                ' Removes from the sales Richiesta's progress the received quantity that went back
                ' to the Prg side.
                If QtaDaSottrarreAPrg > 0 Then
                    If Not Richieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, ObjRichiesta.Chiave, -QtaDaSottrarreAPrg) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_" & ObjRichiesta.Chiave)
                End If

            Next
            ' Applies the totals once per Prg Richiesta, using the Quantita read at the start. For
            ' example, 6 plus 4 returned gives 10.
            For Each ObjRicPrg As FunzioniRichieste.Richiesta In ListaRichiestePrg
                If Not DatiSpostamento.ContainsKey(ObjRicPrg.Chiave) Then Continue For

                Dim QtaDaSpostare As Decimal = DatiSpostamento.Item(ObjRicPrg.Chiave)
                If Not Richieste.ModificaRichiesta(DBData, DBDataTran, ObjRicPrg.Chiave, ObjRicPrg.UnitaMisura, ObjRicPrg.Quantita + QtaDaSpostare, , ObjRicPrg.LineaProduzione, ObjRicPrg.DataEvasione) Then Throw New Exception("er_ModificaRichiesta " & ObjRicPrg.Chiave)

                If DatiSpostamentoQtaDAAccantOrd.ContainsKey(ObjRicPrg.Chiave) Then
                    If Not Richieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, ObjRicPrg.Chiave, DatiSpostamentoQtaDAAccantOrd.Item(ObjRicPrg.Chiave)) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta_" & ObjRicPrg.Chiave)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString with no transaction. Finally closes the
    ''' connection if an exception left it open. Any error is logged and returns -1.
    ''' </summary>
    Public Function RecuperaProgrammaDaCollegare(ByVal ObjRiga As RigaOrdine, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi, Optional ByVal FiltraQtaAvanz As Boolean = True) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As Integer = RecuperaProgrammaDaCollegare(DBData, Nothing, ObjRiga, ObjElemento, FiltraQtaAvanz)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction. The caller keeps ownership of the
    ''' connection.
    ''' </summary>
    Public Function RecuperaProgrammaDaCollegare(ByRef DBData As OdbcConnection, ByVal ObjRiga As RigaOrdine, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi, Optional ByVal FiltraQtaAvanz As Boolean = True) As Integer
        Try
            Return RecuperaProgrammaDaCollegare(DBData, Nothing, ObjRiga, ObjElemento, FiltraQtaAvanz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the Chiave of the single Prg row that ObjRiga can be tied to. Returns 0 when the row
    ''' does not qualify, when there are no causali, or when the query finds zero or several rows.
    ''' Returns -1, logged, on any error.
    ''' </summary>
    Public Function RecuperaProgrammaDaCollegare(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjRiga As RigaOrdine, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi, Optional ByVal FiltraQtaAvanz As Boolean = True) As Integer
        Try
            Dim ChiaveProgramma As Integer = 0
            ' Only article rows qualify, and only if they are not already tied (ChiaveOrdPrgOri
            ' 0), still have quantity outside bollettazione, and have progress that is not
            ' Completata.
            If ObjRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo AndAlso ObjRiga.ChiaveOrdPrgOri = 0 AndAlso ObjRiga.Quantita > ObjRiga.QuantitaBollettazione AndAlso ObjRiga.AvanzamentoBollettazione <> Avanzamento.Completata Then
                Dim Anagrafiche As New FunzioniAnagrafiche(Login)
                Dim Causali As String = Anagrafiche.RecuperaCausaliVenditaDaTipo(DBData, DBDataTran, FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite)
                ' With no causali of the ProgrammaVendite type, there is nothing to search and the
                ' result stays 0.
                If Trim(Causali) <> "" Then
                    Dim Sql As String = GeneraSqlProgrammiDaCollegare(False, ObjElemento, Causali)
                    If Trim(Sql) = "" Then Throw New Exception("er_GeneraSqlProgrammiDaCollegare_" & ObjRiga.Chiave & "_" & ObjElemento.Codice)
                    ' The product code goes through Utility.ValidateString before it is
                    ' concatenated into the SQL text.
                    Sql = Sql & " AND CODICEARTICOLO='" & Utility.ValidateString(ObjRiga.Prodotto, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
                    If FiltraQtaAvanz Then
                        ' The Prg row must have at least the open remainder. For example, 10 - 3.5
                        ' gives ">=6.5". Rounding to 6 places and replacing the comma keep a dot
                        ' decimal separator whatever the culture.
                        Sql = Sql & " AND (QUANTITA-AVANQTACONFPRG)>=" & Round(ObjRiga.Quantita - ObjRiga.QuantitaBollettazione, 6).ToString.Replace(",", ".")
                    Else
                        ' Without the filter, any Prg row with some quantity still open is
                        ' accepted.
                        Sql &= " AND (QUANTITA-AVANQTACONFPRG)>0"
                    End If
                    Dim Comando As OdbcCommand = Nothing
                    ' The command must join the active transaction when there is one. ADO.NET
                    ' refuses a command on a connection with a pending transaction unless the
                    ' command is enlisted in it.
                    If DBDataTran IsNot Nothing Then
                        Comando = New OdbcCommand(Sql, DBData, DBDataTran)
                    Else
                        Comando = New OdbcCommand(Sql, DBData)
                    End If
                    Dim Adattatore As New OdbcDataAdapter(Comando)
                    Dim Tabella As New DataTable
                    Adattatore.Fill(Tabella)
                    ' Several matches are treated like none, so an ambiguous choice never links a
                    ' row.
                    If Tabella.Rows.Count = 1 Then
                        For Each Riga As Object In Tabella.Rows
                            ChiaveProgramma = CInt(Riga("CHIAVE"))
                        Next
                    End If
                End If
            End If
            Return ChiaveProgramma
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and forwards with no transaction. The connection is closed in
    ''' Finally, and errors are logged and return -1.
    ''' </summary>
    Public Function ControllaPresenzaProgrammiDaCollegare(ByVal ChiaveOrdine As Integer, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As Integer = ControllaPresenzaProgrammiDaCollegare(DBData, Nothing, ChiaveOrdine, ObjElemento)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's connection and passes Nothing as the transaction. Errors are logged and
    ''' return -1.
    ''' </summary>
    Public Function ControllaPresenzaProgrammiDaCollegare(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As Integer
        Try
            Return ControllaPresenzaProgrammiDaCollegare(DBData, Nothing, ChiaveOrdine, ObjElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
End Class
