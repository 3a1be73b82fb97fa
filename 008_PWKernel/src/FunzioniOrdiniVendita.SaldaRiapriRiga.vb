' Deletes, copies, closes (salda) and reopens single sales order rows. Most public methods come as
' a pair: one overload opens its own connection on Login.DBAziendaString, starts a transaction,
' calls the overload that takes a connection and transaction, then commits or rolls back. The
' overloads that take a transaction never commit, so the caller decides the outcome. Every method
' catches its exceptions, logs them with Utility.LogRecord and the current user, and returns
' False. Internal failures are raised as exceptions whose message is an "er_" code followed by the
' key involved, so the log shows which step and which record failed.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan

Partial Public Class FunzioniOrdiniVendita
    ''' <summary>
    '''     Elimina una singola riga del documento.
    ''' </summary>
    ''' <param name="DBdata">La connessione da utilizzare.</param>
    ''' <param name="DBdataTran">La transazione da utilizzare.</param>
    ''' <param name="DBArchivio">La connessione all'archivio da utilizzare.</param>
    ''' <param name="DBArchivioTran">La transazione sull'archivio da utilizzare.</param>
    ''' <param name="RigaOrigine">
    '''     La riga da eliminare sotto forma di <see cref="RigaOrdine">RigaOrdine</see>. Le informazioni
    '''     riguardanti la riga devono essere presenti.
    ''' </param>
    ''' <param name="AggiornaTestata">
    '''     (Booleano) indica se eseguire anche l'aggiornamento della testata del documento.
    ''' </param>
    ''' <param name="AggiornaAvanzamentoTestataOfferta">
    '''     (Booleano) Se Vero aggiorna l'offerta padre
    ''' </param>
    ''' <returns>(Booleano) Vero se la cancellazione è avvenuta con successo, altrimenti falso.</returns>
    ''' <remarks>
    '''     La transazione non viene chiusa, lasciando facoltà al chiamante di stabilire il comportamento
    '''     finale.
    '''     Le verifiche specifiche dell'ordine non sono effettuate.
    ''' </remarks>
    Public Function EliminaRigaOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal RigaOrigine As RigaOrdine, ByVal AggiornaTestata As Boolean, ByVal AggiornaAvanzamentoTestataOfferta As Boolean) As Boolean
        ' Second connection to the same company database. It is never enlisted in DBdataTran and
        ' is used only for the production line lookup, production order deletion and capacity
        ' update. The Finally block closes it on every exit path.
        Dim DButil As New OdbcConnection
        Try
            Dim objFunzLogistica As New FunzioniLogistica(Login)
            Dim objFunzioniAnagrafica As New FunzioniAnagrafiche(Login)
            DButil.ConnectionString = Login.DBAziendaString
            ' Opened before the state check, so even a rejected row opens and then closes this
            ' connection.
            DButil.Open()
            ' Verifica lo stato della riga:
            ' solo se nulla e' stato allestito/fatturato/prodotto in produzione
            If RigaOrigine.AvanzamentoAllestimento <> 0 OrElse RigaOrigine.AvanQtaConfPrg > 0 OrElse RigaOrigine.QuantitaAllestimento > 0 OrElse RigaOrigine.AvanzamentoBollettazione <> 0 OrElse RigaOrigine.AvanzamentoFatturazione <> 0 Then Throw New Exception("er_avanzamento_riga_" & RigaOrigine.Chiave)
            ' ListaNote may be Nothing for a row loaded without notes, so that case is skipped.
            ' Each existing note is removed one by one.
            If RigaOrigine.ListaNote IsNot Nothing Then
                For Each objNota As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    If Not EliminaNotaRigaOrdine(DBdata, DBdataTran, objNota, False) Then Throw New Exception("er_EliminaNotaRigaOrdine_" & objNota.Chiave)
                Next
            End If
            'Elimino imballi.
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaMateriale Then
                ' Packaging components exist only for material rows. Each component is deleted by
                ' its own key, and the first failure aborts the whole deletion.
                Dim objListaImballi As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, RigaOrigine.Chiave)
                For Each objComponente As ImballoRigaOrdine In objListaImballi
                    If EliminaComponenteImballoRigaOrdine(DBdata, DBdataTran, objComponente.Chiave) = False Then Throw New Exception("er_EliminaComponenteImballoRigaOrdine_" & objComponente.Chiave)
                Next
            End If
            Dim objFunzioniCommessa As New FunzioniCommessa(Login)
            'Ripristino la commessa
            If RigaOrigine.Commessa <> "" Then
                ' The job record must exist. An empty or blank Codice in the returned record is
                ' treated as "not found" and aborts the deletion.
                Dim objCommessa As FunzioniCommessa.TestataCommessa = objFunzioniCommessa.RecuperaTestataCommessa(DBdata, DBdataTran, RigaOrigine.Commessa, False)
                If (objCommessa.Codice Is Nothing OrElse objCommessa.Codice.Trim = "") Then Throw New Exception("er_RecuperaTestataCommessa_" & RigaOrigine.Commessa)
                ' The row's value is removed from the job's expected profit. For example,
                ' GuadagnoPrevisto 1000 and VaTotVA 150 leave 850.
                If Not objFunzioniCommessa.ModificaGuadagnoPrevistoCommessa(DBdata, DBdataTran, objCommessa.Codice, objCommessa.GuadagnoPrevisto - RigaOrigine.VaTotVA) Then Throw New Exception("er_ModificaGuadagnoPrevistoCommessa_" & objCommessa.Codice)
            End If
            ' Key filter in the form expected by Utility.DeleteRecord. It is reused and then
            ' replaced when the row itself is deleted.
            Dim scArgKey As New StringCollection
            scArgKey.Add("CHIAVERIGAORD=" & RigaOrigine.Chiave)
            'cancello i costi della riga
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_rows_cost", scArgKey, True) < 0 Then Throw New Exception("er_EliminaRigaOrdineVendita_" & RigaOrigine.Chiave)
            ' The sales reason is required to decide below whether the row belongs to a sales
            ' program. A missing reason aborts the deletion.
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafica.RecuperaCausaleVendita(DBdata, DBdataTran, RigaOrigine.CausaleVendita)
            If (objCausaleVen.Codice Is Nothing OrElse objCausaleVen.Codice.Trim = "") Then Throw New Exception("er_objCausaleVen_" & RigaOrigine.CausaleVendita)
            ' The parent offer's outcome is recomputed only when the caller asks for it and the
            ' row actually came from an offer (ChiaveOfferta greater than 0).
            If AggiornaAvanzamentoTestataOfferta = True Then
                Dim objFunzioniOfferteVen As New FunzioniOfferteVendita(Login)
                If RigaOrigine.ChiaveOfferta > 0 Then
                    If Not objFunzioniOfferteVen.AggiornaEsitoOffertaVendita(DBdata, DBdataTran, RigaOrigine.ChiaveOfferta) Then
                        Throw New Exception("er_AggiornaEsitoOffertaVendita_" & RigaOrigine.ChiaveOfferta)
                    End If
                End If
            End If
            ' For program-type reasons, rows generated from this program row are not deleted.
            ' Their program keys are reset to 0, 0, which detaches them from the row being
            ' removed.
            If objCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                Dim objListaRigheProgrammati As ArrayList
                objListaRigheProgrammati = RecuperaRigheOrdineVenditaDaProgramma(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine, RigaOrigine.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                For Each objRigaProgramma As RigaOrdine In objListaRigheProgrammati
                    If (AggiornaRigaOrdineVenditaChiaviProgramma(DBdata, DBdataTran, objRigaProgramma.Chiave, 0, 0) = False) Then Throw New Exception("er_AggiornaRigaordineVenditaChiaviProgramma_" & objRigaProgramma.Chiave)
                Next
            End If
            If RigaOrigine.ChiaveRigaPrgOri > 0 Then
                ' Row generated from a program row: the program row must still exist (key greater
                ' than 0). Its quantity is then recomputed with this row's key, and
                ' SpostaRichiesteProgrammiOrdini is called with the program row first and this row
                ' second.
                Dim objRigaOrdinePrg As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, RigaOrigine.ChiaveRigaPrgOri, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If Not (objRigaOrdinePrg.Chiave > 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & RigaOrigine.ChiaveRigaPrgOri)
                If AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, objRigaOrdinePrg.Chiave, RigaOrigine.Chiave) = False Then
                    Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine_" & objRigaOrdinePrg.Chiave)
                End If
                SpostaRichiesteProgrammiOrdini(DBdata, DBdataTran, objRigaOrdinePrg, RigaOrigine, True)
            End If
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaMateriale Then
                Dim objFunzRichieste As New FunzioniRichieste(Login)
                Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                'ELiminazione richieste e ordini di produzione o impegni
                Dim objListaRichieste As ArrayList = objFunzRichieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBdata, DBdataTran, TelnoVan.TelnoVan.TipoOrdine.OrdineVendita, RigaOrigine.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If objListaRichieste Is Nothing Then Throw New Exception("er_RecuperaRichiesteDaChiaveRigaOrdine_" & RigaOrigine.Chiave)
                For Each objRichiesta As FunzioniRichieste.Richiesta In objListaRichieste
                    ' Links from the request to orders. Only links of type OrdineProduzione are
                    ' processed below; other link types are left alone, and the request is still
                    ' deleted afterwards.
                    Dim objListaLegami As ArrayList = objFunzRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBdata, DBdataTran, objRichiesta.Chiave)
                    If objListaLegami Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & objRichiesta.Chiave)
                    For Each objLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In objListaLegami
                        If objLegame.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione Then
                            Dim objOrdineProd As FunzioniOrdiniProduzione.OrdineProduzione = objFunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, CInt(objLegame.ChiaveOrdine), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If (objOrdineProd.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & objLegame.ChiaveOrdine)
                            ' The production line is read through DButil, outside the transaction.
                            ' A blank Codice means the line was not found.
                            Dim objLinea As FunzioniAnagrafiche.LineaProduzione = objFunzioniAnagrafica.RecuperaLineaProduzione(DButil, objOrdineProd.LineaProduzione)
                            If (objLinea.Codice Is Nothing OrElse objLinea.Codice.Trim = "") Then Throw New Exception("er_RecuperaLineaProduzione_" & objOrdineProd.LineaProduzione)
                            ' A production order is removed only if its line allows deletion from
                            ' sales and the order is not in the finished-and-confirmed state.
                            If (objLinea.EliminaOrdineDaVendita) AndAlso (objOrdineProd.StatoOrdine <> FunzioniOrdiniProduzione.StatoOrdineProduzione.FinitoConfermato) Then
                                Dim objListaPrgProd As ArrayList = objFunzioniOrdiniProduzione.RecuperaListaProgrammiDaChiaveOrdine(DBdata, DBdataTran, objOrdineProd.Chiave, 0)
                                If objListaPrgProd Is Nothing Then Throw New Exception("er_RecuperaProgrammaProduzioneApertoDaChiaveOrdine_" & objOrdineProd.Chiave)
                                ' Only an order with no production programs is deleted. Otherwise
                                ' it stays in place while its request is still removed.
                                If (objListaPrgProd.Count = 0) Then
                                    ' Production order deletion receives both the untransacted
                                    ' utility connection and the archive connection and
                                    ' transaction passed in by the caller.
                                    If Not objFunzioniOrdiniProduzione.EliminaOrdineProduzione(DButil, DBdata, DBdataTran, DBArchivio, DBArchivioTran, objOrdineProd.Chiave) Then Throw New Exception("er_EliminaOrdineProduzione_" & objOrdineProd.Chiave)

                                End If
                            End If

                        End If
                    Next
                    ' The request is deleted only after all of its links have been handled, so the
                    ' links are read while the request still exists.
                    If Not objFunzRichieste.EliminaRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, True) Then Throw New Exception("er_EliminaRichiesta_" & objRichiesta.Chiave)
                Next
                ' References are removed only for material rows, inside the same branch as the
                ' requests.
                If EliminaReferenzeRiga(DBdata, DBdataTran, RigaOrigine.Chiave) = False Then
                    Throw New Exception("Er_EliminaReferenzeRiga_" & RigaOrigine.Chiave)
                End If
            End If
            ' Line capacity is recomputed using the row's key while the row still exists, before
            ' the row is deleted.
            If Not objFunzLogistica.AggiornaCapacitaUtilizzataLineaComm(DButil, DBdata, DBdataTran, RigaOrigine.Chiave, False) Then
                Throw New Exception("er_AggiornaCapacitaUtilizzataLineaComm_eliminariga_" & RigaOrigine.Chiave)
            End If
            ' A fresh collection is needed because the filter column changes from CHIAVERIGAORD to
            ' CHIAVE.
            scArgKey = New StringCollection
            scArgKey.Add("CHIAVE=" & RigaOrigine.Chiave)
            ' Exactly one row must be deleted. Zero (row already gone) or more than one aborts the
            ' operation.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_rows", scArgKey, True) <> 1 Then Throw New Exception("er_EliminaRigaOrdineVendita_" & RigaOrigine.Chiave)
            ' Aggiorna anche la testata
            If AggiornaTestata Then
                ' The header is updated only after the row is removed, so the recomputed header no
                ' longer includes this row.
                If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine, True) Then Throw New Exception("er_AggiornaTestataOrdineVendita_" & RigaOrigine.ChiaveOrdine)
            End If
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaMateriale Then
                Dim objMagazzino As New FunzioniMagazzino(Login)
                ' Stock commitments for the product and warehouse are recalculated last, once the
                ' row no longer exists to be counted.
                If Not objMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, RigaOrigine.Prodotto, RigaOrigine.Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & RigaOrigine.Chiave)
            End If
            DButil.Close()
            Return True
        Catch ex As Exception
            ' The caller still holds DBdataTran with every write made before the failure, and must
            ' roll it back itself.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DButil.State <> ConnectionState.Closed Then DButil.Close()
        End Try
    End Function
    ''' <summary>
    '''     Copia una riga dell'ordine vendita.
    ''' </summary>
    ''' <param name="kRiga">La chiave della riga da copiare.</param>
    ''' <returns>(booleano)  Vero se la copia è avvenuta con successo, altrimenti falso.</returns>
    Public Function copiaRigaOrdine(ByVal kRiga As Integer) As Boolean
        ' Standalone overload: it owns the connection and transaction, and the inner overload does
        ' the work.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' DBdataTran stays Nothing if Open fails, which the rollback check in the Catch relies
            ' on.
            DBdataTran = DBdata.BeginTransaction
            If Not copiaRigaOrdine(DBdata, DBdataTran, kRiga) Then Throw New Exception("er_copiaRigaOrdine_" & kRiga)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback is attempted only when a transaction was actually started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    '''     Copia una riga dell'ordine vendita.
    ''' </summary>
    ''' <param name="kRigaOri">La chiave della riga da copiare.</param>
    Public Function copiaRigaOrdine(ByRef dbData As OdbcConnection, _
                                    ByRef dbDataTran As OdbcTransaction, _
                                    ByVal kRigaOri As Integer) As Boolean
        Try
            ' The source row is loaded with notes returned as Html. A key of 0 or less means it
            ' was not found.
            Dim objRigaOrdineVen As RigaOrdine = RecuperaRigaOrdineVendita(dbData, dbDataTran, kRigaOri, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not objRigaOrdineVen.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita_" & kRigaOri)
            ' The copy is inserted into the same order with the source row's values. Several
            ' arguments are fixed literals instead of source values (the False after NotaProposta,
            ' the True flags, the empty string, the 0D values), so those fields are not copied.
            ' The return value is the new row's key.
            Dim chiave As Integer = InserisciRigaOrdineVendita(dbData, dbDataTran, objRigaOrdineVen.ChiaveOrdine, _
                                       objRigaOrdineVen.NumeroOrdine, _
                                       objRigaOrdineVen.DataOrdine, _
                                       objRigaOrdineVen.CodiceCliente, _
                                       objRigaOrdineVen.ClienteFatturazione, _
                                       objRigaOrdineVen.DataConsegnaRichiesta, _
                                       objRigaOrdineVen.DataConsegnaConfermata, _
                                       objRigaOrdineVen.ChiaveRigaOfferta, _
                                       objRigaOrdineVen.ChiaveOfferta, _
                                       objRigaOrdineVen.CausaleVendita, _
                                       objRigaOrdineVen.Magazzino, _
                                       objRigaOrdineVen.Valuta, _
                                       objRigaOrdineVen.TipoProdotto, _
                                       objRigaOrdineVen.TipoRiga, _
                                       objRigaOrdineVen.Prodotto, _
                                       objRigaOrdineVen.UnitaMisura, _
                                       objRigaOrdineVen.Quantita, _
                                       objRigaOrdineVen.Prezzo, _
                                       objRigaOrdineVen.Sconto1, _
                                       objRigaOrdineVen.Sconto2, _
                                       objRigaOrdineVen.Sconto3, _
                                       objRigaOrdineVen.Sconto4, _
                                       objRigaOrdineVen.Sconto5, _
                                       objRigaOrdineVen.Sconto6, _
                                       objRigaOrdineVen.Sconto7, _
                                       objRigaOrdineVen.Sconto8, _
                                       objRigaOrdineVen.Sconto9, _
                                       objRigaOrdineVen.ScontoNC, _
                                       objRigaOrdineVen.Riferimenti, _
                                       objRigaOrdineVen.DataRiferimenti, _
                                       objRigaOrdineVen.NotaProposta, _
                                       False, _
                                       objRigaOrdineVen.CodiceIva, _
                                       objRigaOrdineVen.UtenteProprietario, _
                                       objRigaOrdineVen.Capozona, _
                                       objRigaOrdineVen.ProvvigioneCapozona, _
                                       objRigaOrdineVen.Agente, _
                                       objRigaOrdineVen.ProvvigioneAgente, _
                                       objRigaOrdineVen.Negozio, _
                                       objRigaOrdineVen.ProvvigioneNegozio, _
                                       objRigaOrdineVen.Promozione, _
                                       objRigaOrdineVen.DistintaBase, _
                                       objRigaOrdineVen.Coupon, _
                                       objRigaOrdineVen.Commessa, _
                                       objRigaOrdineVen.Omaggio, _
                                       True, _
                                        True, True, "", True, True, objRigaOrdineVen.ChiaveOrdPrgOri, _
                                        objRigaOrdineVen.ChiaveRigaPrgOri, objRigaOrdineVen.DescrizioneProdotto, objRigaOrdineVen.Consorzio, objRigaOrdineVen.Associazione, objRigaOrdineVen.AreaManager, objRigaOrdineVen.KKit, objRigaOrdineVen.MegaCons, _
                                        objRigaOrdineVen.UMVendita, objRigaOrdineVen.QuantitaVendita, objRigaOrdineVen.PrezzoVendita, False, 0D, False, _
                                        objRigaOrdineVen.PrezzoNettoListino, 0D)
            ' A non-positive key means the insert failed.
            If Not (chiave > 0) Then Throw New Exception("er_inserisciriga")

            'note
            For Each objNota As FunzioniCommenti.Nota In objRigaOrdineVen.ListaNote
                ' Each note of the source row is re-inserted against the new row key. Its type and
                ' carry-over flags are read from the note's CampiCodice entries by name.
                If Not InserisciNotaRigaOrdine(dbData, dbDataTran, chiave, objRigaOrdineVen.ChiaveOrdine, objNota.pa, _
                                               objNota.CampiCodice.Item("TIPONOTA"), _
                                               objNota.CampiCodice.Item("RIPORTASUORDINE"), _
                                               objNota.CampiCodice.Item("RIPORTASUALLESTIMENTO"), _
                                               objNota.CampiCodice.Item("RIPORTASUDDT"), _
                                               objNota.CampiCodice.Item("RIPORTASUFATTURA"), True, _
                                               objNota.CampiCodice.Item("RIPORTASUORDINEPRODUZIONE")) Then Throw New Exception("er_InserisciNotaRigaOrdine_" & objNota.Chiave)
            Next

            'referenza
            If objRigaOrdineVen.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaMateriale Then
                Dim objMagazzino As New FunzioniMagazzino(Login)

                ' The reference is read from the source row's key and written to the new row's
                ' key. A key of 0 means the source row has none, and nothing is inserted.
                Dim objReferenzaRiga As ReferenzaRiga = RecuperaReferenzaRiga(dbData, dbDataTran, objRigaOrdineVen.Chiave)
                If objReferenzaRiga.Chiave > 0 Then
                    If Not InserisciReferenzaRiga(dbData, dbDataTran, objRigaOrdineVen.ChiaveOrdine, chiave, objReferenzaRiga.CodiceReferenza, objReferenzaRiga.DescrizioneReferenza, objReferenzaRiga.Etichette, objReferenzaRiga.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & chiave)
                End If

                ' Stock commitments are recalculated after the copy so that the new row's quantity
                ' is included.
                If Not objMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(dbData, dbDataTran, objRigaOrdineVen.Prodotto, objRigaOrdineVen.Magazzino) Then
                    Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & objRigaOrdineVen.Prodotto & "_" & _
                                        objRigaOrdineVen.Magazzino)
                End If
            End If

            ' Nothing is committed here; the caller's transaction decides whether the copy is
            ' kept.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    '''     Salda una singola riga del ordine.
    ''' </summary>
    ''' <param name="Chiave">
    '''     La chiave della riga da saldare.
    ''' </param>
    ''' <param name="AggiornaTestata">
    '''     (Booleano) Vero se è richiesta la modifica della testata.
    ''' </param>
    ''' <returns>
    '''     (Booleano) Vero se il salda è avvenuto con successo, altrimenti falso.
    ''' </returns>
    Public Function SaldaRigaOrdineVendita(ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        ' Standalone overload: it opens a connection, runs the close operation in its own
        ' transaction, and commits only if the inner overload succeeds.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload logs its own failure. This exception only drives the rollback in
            ' the Catch below.
            If SaldaRigaOrdineVendita(DBdata, DBdataTran, Chiave, AggiornaTestata) = False Then Throw New Exception("er_SaldaRigaOrdineVendita_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback only if BeginTransaction was reached.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the row by key and delegates to the overload that takes a RigaOrdine, inside the
    ''' caller's transaction.
    ''' </summary>
    Public Function SaldaRigaOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            ' Recupera la riga da saldare
            Dim RigaOrigine As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' Key 0 or less means the row does not exist.
            If Not (RigaOrigine.Chiave > 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
            ' Evade la riga
            If Not SaldaRigaOrdineVendita(DBdata, DBdataTran, RigaOrigine, AggiornaTestata) Then Throw New Exception("Er_SaldaRigaOrdineVendita_" & ChiaveRiga)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the row as closed (SALDATO true) and sets all three progress fields to 'C', then
    ''' refreshes the header progress, the invoicing progress, stock commitments and packaging
    ''' components. The order of these steps follows the code and no commit is made here.
    ''' </summary>
    Public Function SaldaRigaOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As RigaOrdine, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_ordven_rows"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            ' User and program are bound as positional ODBC parameters. ODBC ignores the parameter
            ' names, so the AddWithValue calls must stay in the same order as the question marks.
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            strSQL = strSQL & " SALDATO='true',"
            strSQL = strSQL & " AVANZAMENTOFATTURAZIONE='C',"
            strSQL = strSQL & " AVANZAMENTOALLESTIMENTO='C',"
            strSQL = strSQL & " AVANZAMENTOBOLLETTAZIONE='C'"
            ' The key is an Integer from the loaded row and is concatenated directly into the
            ' WHERE clause.
            strSQL = strSQL & " WHERE CHIAVE=" & RigaOrigine.Chiave
            Dim dbCMD As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' A null user or program name is stored as an empty string.
            dbCMD.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            dbCMD.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must be updated. Zero means the key no longer matches any row.
            If dbCMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_SaldaRigaOrdineVendita")
            If AggiornaTestata Then
                ' Only delivery-note and preparation progress depend on AggiornaTestata. Invoicing
                ' progress is updated on the next step regardless of this flag.
                If Not AggiornaAvanzamentoBollettazioneTestataOrdineVendita(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita_" & RigaOrigine.ChiaveOrdine)
                If Not AggiornaAvanzamentoAllestimentoTestataOrdineVendita(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoAllestimentoTestataOrdineVendita_" & RigaOrigine.ChiaveOrdine)
            End If
            ' Called with True for the closed row, after the UPDATE, so it sees SALDATO set.
            If Not aggAvanzFattRigaOrdVen(DBdata, DBdataTran, RigaOrigine.Chiave, True) Then Throw New Exception("er_aggAvanzFattRigaOrdVen_" & RigaOrigine.Chiave)
            'Aggiorno le giacenze se necessario
            'a) elimino la prenotazione marcata
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaMateriale Then
                Dim objMagazzino As New FunzioniMagazzino(Login)
                ' Stock commitments are recalculated after the row is marked closed, so they can
                ' reflect the new state.
                If Not objMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, RigaOrigine.Prodotto, RigaOrigine.Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & RigaOrigine.Prodotto & "_" & RigaOrigine.Magazzino)
                'anche gli imballi.
                Dim objListaImballi As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, RigaOrigine.Chiave)
                For Each objComponente As ImballoRigaOrdine In objListaImballi
                    If Not SaldaComponenteImballoRigaOrdine(DBdata, DBdataTran, objComponente) Then Throw New Exception("er_SaldaComponenteImballoRigaOrdine")
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    '''     Riporta lo stato della riga allo stato precedente il processo del salda.
    ''' </summary>
    ''' <param name="Chiave">
    '''     La chiave della riga da riportare nella condizione INTATTO.
    ''' </param>
    ''' <param name="AggiornaTestata">
    '''     (Booleano) Vero se è richiesta la modifica della testata.
    ''' </param>
    ''' <returns>
    '''     (Booleano) Vero se il ripristino è avvenuto con successo, altrimenti Falso.
    ''' </returns>
    Public Function RiapriRigaOrdineVendita(ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        ' Standalone overload: the same open, begin, commit or roll back pattern as the other
        ' wrappers, delegating to the overload that takes a connection and transaction.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload does the actual reopening. Its failure is turned into an
            ' exception so the rollback below runs.
            If Not RiapriRigaOrdineVendita(DBdata, DBdataTran, Chiave, AggiornaTestata) Then Throw New Exception("er_RiapriRigaOrdineVendita_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing is written if the transaction never started, so rollback is skipped in that
            ' case.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
End Class
