' Deletes one row of a supplier delivery note (DDT) and unwinds every record that was derived from
' it: notes, arrival warehouse movements, subcontract order rows, pickings, location movements,
' lots, request links and progress, purchase or subcontract order progress, ticket activities,
' labels, customer return links, complaint rows and an optional import table. Every write goes
' through DBdata inside the caller's DBdataTran, while dbDataRead serves a few lookups and is
' passed to some helpers. Each step throws on failure, so the first error stops the sequence, gets
' logged, and turns into a False result that the caller must answer with a rollback.
' ListaKTicketPerNotifiche is shared with the caller and collects the ticket keys already written
' to, so repeated calls with the same list add at most one activity per ticket. The row itself is
' deleted early, before the later steps that reread the remaining rows of the same header.
Imports System.Collections.Generic
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniDocumenti

Partial Public Class FunzioniDDTFornitore

#Region "Eliminazione Righe Documento"

  ''' <summary>
  ''' Elimina la singola riga del documento e, se necessario, aggiorna la testata.
  ''' </summary>
  ''' <param name="dbDataRead">Connessione in lettura con db</param>
  ''' <param name="DBdata">Oggetto di connessione al database</param>
  ''' <param name="DBdataTran">Oggetto Transaction restituito dalla Procedura BeginTransaction</param>
  ''' <param name="RigaOrigine">Riga da eliminare</param>
  ''' <param name="AggiornaTestataDDT">Se True aggiorna anche l'avanzamento della testata del DDT</param>
  ''' <param name="AggiornaAvanzamentoTestataOrdine">Se True aggiorna anche l'avanzamento della testata dell'ordine originante</param>
  ''' <param name="objTestata">Testata del documento da aggiornare (può essere Nothing)</param>
  ''' <param name="ListaKTicketPerNotifiche">Lista delle chiavi dei ticket su cui è stata inserita la registrazione di tracciatura dell’operazione.</param>
  ''' <returns>Esito della Procedura.</returns>
  ''' <remarks>In caso di Transaction, la gestione (Begin, Commit e Rollback) è delegata al chiamante.
  ''' In caso di aggiornamento della testata, non aggiorna il lordo merce</remarks>
  Public Function EliminaRigaDDTFornitore(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal RigaOrigine As RigaDDT, ByVal AggiornaTestataDDT As Boolean,
      ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal objTestata As TestataDDTFornitore, ByRef ListaKTicketPerNotifiche As ArrayList) As Boolean

    ' Every failure is reported by throwing an exception whose message joins an error code with
    ' the key involved. The single Catch below logs it and returns False. Writes already made are
    ' not undone here, so they remain pending in the caller's transaction.
    Try
      'elimino le note che può aver inserito
      If RigaOrigine.ListaNote IsNot Nothing Then
        ' Notes are deleted one at a time, and the first one that fails aborts the whole deletion.
        ' When ListaNote is Nothing, this step is skipped.
        For Each x As FunzioniCommenti.Nota In RigaOrigine.ListaNote
          If Not EliminaNotaRigaDDT(DBdata, DBdataTran, x.Chiave) Then
            Throw New Exception("er_EliminaNotaRigaDDT_" & x.Chiave)
          End If
        Next
      End If

      Dim objAnagra As New FunzioniAnagrafiche(Login)
      ' The purchase reason is read through the read connection. An empty Codice is treated as
      ' "not found". Its TipoCausale later selects the supplier-return branch.
      Dim objCausaleAcquisto As CausaleAcquisto = objAnagra.RecuperaCausaleAcquisto(dbDataRead, RigaOrigine.Causale)
      If objCausaleAcquisto.Codice = "" Then
        Throw New Exception("ER_RecuperaCausaleAcquisto_" & RigaOrigine.Causale)
      End If

      'aggiorno i dati su entrata in ubicazione se il documento arriva gia confermato
      If objTestata.MaterialeInEntrata = MaterialeInEntrata.ArrivoConfermato AndAlso (Not objTestata.magaArrivoMerce Is Nothing AndAlso objTestata.magaArrivoMerce.Trim <> "") Then
        Dim sSql As String

        sSql = "UPDATE dt_maga_mov"
        sSql += " SET PWDATA=CURRENT_TIMESTAMP,"
        sSql += " PWUTENTE=?,"             'pongo il valore dell'utente
        sSql += " PWPROGRAMMA=?,"
        sSql += " CHIAVEORDINE=0,"
        sSql += " CHIAVERIGAORDINE=0"
        ' Restricts the update to movements with no company or the login company, with an empty or
        ' null STATO, and belonging to this header and row of a type 'F' document in the arrival
        ' warehouse. The numeric keys are concatenated into the text; the strings go in as
        ' parameters.
        sSql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
        sSql += " AND CHIAVEDDT=" & objTestata.Chiave
        sSql += " AND TIPODDT='F'"
        sSql += " AND CHIAVERIGADDT=" & RigaOrigine.Chiave
        sSql += " AND MAGAZZINO=?"

        ' ODBC placeholders are positional, so the parameter names are ignored and the order of
        ' the AddWithValue calls must match the order of the question marks: user, program,
        ' company, warehouse. Prefixing with "" turns a Nothing value into an empty string.
        Dim Comando As New Odbc.OdbcCommand(sSql, DBdata, DBdataTran)
        Comando.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
        Comando.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
        Comando.Parameters.AddWithValue("DITTA", "" & Login.Azienda)
        Comando.Parameters.AddWithValue("MAGAZZINO", "" & objTestata.magaArrivoMerce)
        ' Zero matched movements is accepted; only a negative result counts as failure.
        If Comando.ExecuteNonQuery() < 0 Then
          Throw New Exception("er_dt_maga_mov_ord_" & RigaOrigine.Chiave)
        End If
      End If

      'delete della riga dalla tabella delle righe del documento fornitore
      Dim arraySql As New System.Collections.Specialized.StringCollection
      ' The row is removed by its key, and exactly one record must go. A result of 0, as for a row
      ' that is already gone, or of more than one aborts everything.
      arraySql.Add("CHIAVE=" & RigaOrigine.Chiave)
      Dim returnValue As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtfor_rows", arraySql, True)
      If returnValue <> 1 Then
        Throw New Exception("er_EliminaRigaDDTFornitore_" & RigaOrigine.Chiave)
      End If

      ' All helper objects are built from the same Login, so they share user, company and
      ' language.
      Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
      Dim objFunzioniControlloQualita = New FunzioniControlloQualita(Login)
      Dim objOrdAcq As New FunzioniOrdiniAcquisto(Login)
      Dim objOrdCL As New FunzioniOrdiniContoLavoro(Login)
      Dim objCommessa As New FunzioniCommessa(Login)

      '***  elimino la riga di ordine conto lavoro generata dalla ricezione della riga DDT di triangolazione 
      If Not objOrdCL.EliminaRigaOrdineContoLavoroInTransitoDaChiaveRigaDDTTriangolazione(DBdata, DBdataTran, RigaOrigine.Chiave) Then
        Throw New Exception("er_EliminaRigaOrdineContoLavoroInTransitoDaChiaveRigaDDTTriangolazione_" & RigaOrigine.Chiave)
      End If

      '***  elimino i prelievi fatti dal terzista
      If RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro AndAlso RigaOrigine.ChiaveOrdine > 0 AndAlso RigaOrigine.ChiaveRigaOrdine > 0 Then
        Dim listaDistinte = objOrdCL.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, "")
        Dim objRigaOrdCL = objOrdCL.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, True, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
        ' Throughout the method, a key of zero or less on a loaded object is the convention for
        ' "record not found".
        If objRigaOrdCL.Chiave <= 0 Then
          Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & RigaOrigine.ChiaveRigaOrdine)
        End If
        If listaDistinte IsNot Nothing AndAlso listaDistinte.Count > 0 Then
          For Each objDistinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In listaDistinte
            ' For each bill-of-materials line, pickings of components used by the subcontractor
            ' are fetched, filtered by the row's origin warehouse and by this DDT row. Each one is
            ' then deleted.
            Dim listaPrelievi As ArrayList = objFunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista, objDistinta.Chiave, RigaOrigine.MagazzinoOrigine, RigaOrigine.Chiave)
            For Each objPrelievo As FunzioniControlloQualita.Prelievo In listaPrelievi
              If Not objFunzioniControlloQualita.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, objPrelievo.Chiave, True) Then
                Throw New Exception("er_EliminaPrelievo_" & objPrelievo.Chiave)
              End If
            Next
            '***  aggiorno quantita impegnata del dettaglio riga commessa
            If objDistinta.ChiaveDettaglioRigaCommessa > 0 AndAlso objRigaOrdCL.TipoOrdine <> FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then
              ' Gives the components needed per ordered piece. For example, QuantitaNecessaria 20
              ' on an order row of 10 gives 2 per piece, and a DDT row of 5 then moves 10 units.
              Dim quantitaDaImpegnare As Decimal = (objDistinta.QuantitaNecessaria / objRigaOrdCL.Quantita)  'calcolo quanti pezzi necessari per la quantità ricevuta
              If Not objCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objDistinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, quantitaDaImpegnare * RigaOrigine.Quantita) Then
                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & objDistinta.ChiaveDettaglioRigaCommessa)
              End If
              'elimino la quantita utilizzata della commessa
              If Not objCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objDistinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.Utilizzata, -quantitaDaImpegnare * RigaOrigine.Quantita) Then
                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_UTILIZZATA_" & objDistinta.ChiaveDettaglioRigaCommessa)
              End If
            End If
          Next
        End If

      ElseIf objCausaleAcquisto.TipoCausale = TipoCausaleAcquisto.RicezioneResoFornitore OrElse objCausaleAcquisto.TipoCausale = TipoCausaleAcquisto.RicezioneResoForFatt Then
        For Each objPrelievo As FunzioniControlloQualita.Prelievo In objFunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzista, RigaOrigine.Chiave, RigaOrigine.MagazzinoOrigine, RigaOrigine.Chiave)
          If Not objFunzioniControlloQualita.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, objPrelievo.Chiave, True) Then
            Throw New Exception("er_EliminaPrelievo_" & objPrelievo.Chiave)
          End If
        Next
      End If
      '***  elimino i movimenti tra ubicazioni generati nel caso di magazzino con ingresso e prelievo (materiali in consegna)
      If Not objFunzioniMagazzino.EliminaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, RigaOrigine.ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.DocumentoFornitore, RigaOrigine.Chiave, False) Then
        Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaDDT")
      End If

      '***  controllo se ho inserito dei dati negli LOTTI fornitore e capisco da dove provengono (Entrata Manuale - Arrivo Merce)
      If RigaOrigine.ChiaveTestataLotto > 0 AndAlso objFunzioniControlloQualita.ControllaPossibilitaEliminazioneTestataLotto(DBdata, DBdataTran, RigaOrigine.ChiaveTestataLotto) Then
        Dim objTestataLottoLinked = objFunzioniControlloQualita.RecuperaTestataLotto(DBdata, DBdataTran, RigaOrigine.ChiaveTestataLotto)
        If objTestataLottoLinked.Chiave <= 0 Then
          Throw New Exception("er_RecuperaTestataLotto_" & RigaOrigine.ChiaveTestataLotto)
        End If
        'se l'entrata viene dal DDT lo elimino anche dagli Lotti Fornitori e di conseguenza anche dai movimenti
        If objTestataLottoLinked.TipoRiferimentoOrigine = FunzioniControlloQualita.TipoRiferimentoOrigineLotto.DDTFornitore AndAlso objTestataLottoLinked.ChiaveTestataRiferimentoOrigine = objTestata.Chiave Then
          '--- recupero chiave testata documento di carico/movimenti di lotti fornitori (tabella .dt_maga_mov_ubica)
          Dim ListaMovimentiUbicazioni As ArrayList = objFunzioniMagazzino.RecuperaMovimentiUbicazioniDaChiaveTestataLotto(DBdata, DBdataTran, RigaOrigine.ChiaveTestataLotto)
          ' Nothing means the lookup failed. An empty list is fine and simply deletes no
          ' movements.
          If ListaMovimentiUbicazioni Is Nothing Then
            Throw New Exception("ER_RecuperaMovimentiUbicazioniDaChiaveTestataLotto_" & RigaOrigine.ChiaveTestataLotto)
          End If
          ' Location movements are deleted before the lot header, so the header is removed last.
          For Each objMovUbicazioni As FunzioniMagazzino.MovimentoUbicazioni In ListaMovimentiUbicazioni
            If Not objFunzioniMagazzino.EliminaMovimentoUbicazioni(DBdata, DBdataTran, objMovUbicazioni.Chiave, False, -1) Then
              Throw New Exception("er_EliminaMovimentoUbi_K_" & objMovUbicazioni.Chiave)
            End If
          Next
          If Not objFunzioniControlloQualita.EliminaTestataLotto(DBdata, DBdataTran, RigaOrigine.ChiaveTestataLotto) Then
            Throw New Exception("er_EliminaTestataLotto_" & RigaOrigine.ChiaveTestataLotto)
          End If
        End If
      End If

      ' Residual quantity still to be given back to the linked requests. Each link consumes part
      ' of it in the loop below.
      Dim Quantita As Double = RigaOrigine.Quantita

      'riapro eventuale richiesta
      Dim objRic As New FunzioniRichieste(Login)
      Dim listaRichOrdL As ArrayList = Nothing
      ' Rows that came from an order find their request links through the order row. Other rows
      ' find them through the DDT row itself. A Nothing result is a failure, while an empty list
      ' is fine.
      If RigaOrigine.ChiaveRigaOrdine > 0 AndAlso RigaOrigine.TipoOrdine <> TelnoVan.TelnoVan.TipoOrdine.NessunOrdine Then
        listaRichOrdL = objRic.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, RigaOrigine.ChiaveOrdine, RigaOrigine.TipoOrdine)
        If listaRichOrdL Is Nothing Then
          Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine_" & RigaOrigine.Chiave)
        End If
      Else
        listaRichOrdL = objRic.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(DBdata, DBdataTran, RigaOrigine.Chiave, RigaOrigine.ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.DocumentoFornitore)
        If listaRichOrdL Is Nothing Then
          Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT_" & RigaOrigine.Chiave)
        End If
      End If
      ' Once the residual quantity reaches zero, the loop stops. Later links are then neither
      ' reduced nor deleted.
      For Each rLink As FunzioniRichieste.RichiestaRigaOrdineLegame In listaRichOrdL
        If Quantita <= 0 Then
          Exit For
        End If

        Dim objRichiesta As FunzioniRichieste.Richiesta = objRic.RecuperaRichiesta(DBdata, DBdataTran, rLink.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
        If objRichiesta.Chiave <= 0 Then
          Throw New Exception("er_RecuperaRichiesta_" & rLink.ChiaveRichiesta)
        End If
        'calcolo aggiornamento automatico avanzamento richiesta/commessa
        Dim QtaDaSotrarreSudIstanza As Double = 0
        ' The amount removed is the smallest of the quantity received on the request, the link's
        ' Competenza and the residual. For example, received 8, Competenza 5 and residual 3 gives
        ' 3. The residual then drops to 0 and the next link ends the loop.
        If objRichiesta.QuantitaRicevuta > rLink.Competenza Then
          QtaDaSotrarreSudIstanza = rLink.Competenza
        Else
          QtaDaSotrarreSudIstanza = objRichiesta.QuantitaRicevuta
        End If
        QtaDaSotrarreSudIstanza = Math.Min(QtaDaSotrarreSudIstanza, Quantita)

        If QtaDaSotrarreSudIstanza > 0 Then
          'cambio di segno in quanto sto eliminando, la funzione aggiorna nel modo appropriato in base al segno
          If Not objRic.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, -QtaDaSotrarreSudIstanza, objRichiesta.DataArrivoEffettivo, RigaOrigine.TipoOrdine, False, -1D, False, False, False) Then
            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
          End If
          'aggiorno il dettaglio della relativa riga di commessa, se la richiesta è stata prodotta in automatico da essa
          If objRichiesta.TipoRichiesta = TipoRichiesta.Interna AndAlso objRichiesta.ChiaveDettaglioRigaCommessa > 0 Then
            If Not objCommessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, False, objRichiesta.ChiaveDettaglioRigaCommessa, RigaOrigine.ChiaveRigaOrdine, RigaOrigine.ChiaveOrdine, RigaOrigine.TipoOrdine) Then
              Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
            End If
          End If
        End If
        ' Subtracted even when zero, so the residual never goes negative, because the amount was
        ' capped at the residual.
        Quantita -= QtaDaSotrarreSudIstanza

        ' Only links without an order, which are direct links to the DDT, are deleted. Links
        ' through an order are kept, since the order row still exists.
        If rLink.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.NessunOrdine Then
          'elimino il collegamento
          If Not objRic.EliminaRichiestaRigaDDTLegame(DBdata, DBdataTran, rLink.ChiaveRichiesta, RigaOrigine.Chiave, rLink.ChiaveDDT, rLink.TipoDDT, rLink.Competenza, True) Then
            Throw New Exception("er_EliminaRichiestaRigaDDTLegame")
          End If

          'Se non era legata ad alcuna commessa, verifico se è legata ad un ordine, se non esiste nessun legame, elimino la richiesta
          Dim listaRichOrdC As ArrayList = objRic.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBdata, DBdataTran, rLink.ChiaveRichiesta)
          If listaRichOrdC Is Nothing Then
            Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & rLink.ChiaveRichiesta)
          End If
          ' The request itself is deleted only when no order link remains for it either.
          If listaRichOrdC.Count = 0 Then
            If Not objRic.EliminaRichiesta(DBdata, DBdataTran, rLink.ChiaveRichiesta, True) Then
              Throw New Exception("er_EliminaRichiesta_" & rLink.ChiaveRichiesta)
            End If
          End If
        End If
      Next

      ' Company separation for asset management defaults to True. A non-empty USADITTA value is
      ' parsed with Boolean.Parse, and an unparseable value throws and makes the whole deletion
      ' return False.
      Dim UsaDitta As Boolean = True
      Dim ParameterList = Utility.GetParameters("GestioneCespiti", "", True)
      If ParameterList.ContainsKey("USADITTA") AndAlso ParameterList("USADITTA") <> "" Then
        UsaDitta = Boolean.Parse(ParameterList("USADITTA"))
      End If

      'aggiorno eventuale avanzamento fatturazione
      If RigaOrigine.ChiaveRigaPrebolla > 0 Then  '*** se la chiave è maggiore di 0 vuol dire che è collegata ad una prebolla fornitore
        If Not aggAvanzFattRigaDDT(DBdata, DBdataTran, RigaOrigine.ChiaveRigaPrebolla, True) Then
          Throw New Exception("er_aggAvanzFattRigaDDT_Prebolla_" & RigaOrigine.ChiaveRigaPrebolla)
        End If
      Else
        'aggiorno avanzamento riga ordine acquisto
        If RigaOrigine.ChiaveRigaOrdine > 0 AndAlso RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineFornitore Then
          ' Recomputes the delivery progress of the purchase order row.
          ' AggiornaAvanzamentoTestataOrdine decides whether the order header is refreshed too.
          If Not objOrdAcq.aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then
            Throw New Exception("aggAvanzBolleRigaOrdAcq_" & RigaOrigine.ChiaveRigaOrdine)
          End If

          ' The order header and row must both still exist; a missing one aborts the deletion.
          Dim objTestataOrdineAcquisto = objOrdAcq.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine)
          If objTestataOrdineAcquisto.Chiave <= 0 Then
            Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & RigaOrigine.ChiaveOrdine)
          End If

          Dim objRigaOrd As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = objOrdAcq.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
          If objRigaOrd.Chiave <= 0 Then
            Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & RigaOrigine.ChiaveRigaOrdine)
          End If

          ' Only processing rows lead to ticket activities. Goods rows stop after the progress
          ' update.
          If objRigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lavorazione OrElse objRigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.LavorazioneNonGestita Then
            Dim objCespiti As New FunzioniCespiti(Login)
            Dim listaAttivita = objCespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.Acquisto, objRigaOrd.ChiaveOrdine, "", UsaDitta)
            ' Activities are looked up by the order key, not by the row, so every practice tied to
            ' the order can receive a ticket registration.
            For Each objAttivita As FunzioniCespiti.AttivitaOrdine In listaAttivita
              Dim riga_ParametersList = Utility.GetParameters("GestioneOrdiniAcquisto", "", True)

              'verifico se la gestione ticket è multipla
              Dim UsaDittaTkt As Boolean = True
              ' Ticket parameters are read again on each iteration. USADITTA here controls how the
              ' ticket helper is built, and a non-boolean value throws just as above.
              Dim paramsTkt = Utility.GetParameters("GestioneTicket", "", True)
              If paramsTkt.ContainsKey("USADITTA") AndAlso paramsTkt("USADITTA") <> "" Then
                UsaDittaTkt = Boolean.Parse(paramsTkt("USADITTA"))
              End If

              ' The registration text uses the login language unless CODLINGUAATTIVITALINK names
              ' another one.
              Dim c_CodLinguaAttivitaLink As String = Login.Lingua
              If paramsTkt.ContainsKey("CODLINGUAATTIVITALINK") AndAlso Trim(paramsTkt("CODLINGUAATTIVITALINK")) <> "" Then
                c_CodLinguaAttivitaLink = paramsTkt("CODLINGUAATTIVITALINK")
              End If

              ' The translation dictionary is loaded from the ticket application's dictionary
              ' folder under Login.RootPath.
              Dim dictionaryResourceAtt As Dictionary(Of String, String) = Utility.GetDictionary(c_CodLinguaAttivitaLink, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

              Dim objPratica As FunzioniCespiti.Pratica = objCespiti.RecuperaPratica(DBdata, DBdataTran, objAttivita.ChiavePratica, UsaDitta)
              If objPratica.ChiaveTicket > 0 Then
                Dim ftkt As New FunzioniTicket(Login, UsaDittaTkt)
                Dim objTkt As FunzioniTicket.Ticket = ftkt.RecuperaTicket(DBdata, DBdataTran, objPratica.ChiaveTicket)
                If objTkt.Chiave <= 0 Then
                  Throw New Exception("Er_RecuperaTicket_" & objPratica.ChiaveTicket)
                End If
                'controllo se ho già inserito una registrazione su quel ticket in modo da non scrivere più volte
                If Not ListaKTicketPerNotifiche.Contains(objTkt.Chiave) Then
                  'controllo associazione della pratica al ticket
                  Dim c_DescrizioneRegistrazione As String = ""

                  ' Each text piece falls back to its own key when the dictionary lacks it. The
                  ' result reads: translated text, DDT number, translated text, translated text,
                  ' then today's date as dd/MM/yyyy.
                  If dictionaryResourceAtt.ContainsKey("eliminatarigainddtfornitore") Then c_DescrizioneRegistrazione += dictionaryResourceAtt("eliminatarigainddtfornitore") Else c_DescrizioneRegistrazione += "eliminatarigainddtfornitore"
                  c_DescrizioneRegistrazione += " " & RigaOrigine.NumeroDDT & " "
                  If dictionaryResourceAtt.ContainsKey("legataallapratica") Then c_DescrizioneRegistrazione += dictionaryResourceAtt("legataallapratica") Else c_DescrizioneRegistrazione += "legataallapratica"
                  c_DescrizioneRegistrazione += " "
                  If dictionaryResourceAtt.ContainsKey("indata") Then c_DescrizioneRegistrazione += dictionaryResourceAtt("indata") Else c_DescrizioneRegistrazione += "indata"
                  c_DescrizioneRegistrazione += " " & System.DateTime.Now.ToString("dd/MM/yyyy")

                  ' State, progress and priority are passed unchanged as both old and new values,
                  ' so the activity records the event without changing the ticket. A returned key
                  ' of zero or less is a failure.
                  If ftkt.InserisciAttivitaTicket(DBdata, DBdataTran, objTkt.Chiave, Login.Utente, Date.Now, c_DescrizioneRegistrazione,
                                  FunzioniTicket.TipoAttivita.VariazioneDDTFornitore, "", "", "", objTkt.StatoTicket, objTkt.StatoTicket, objTkt.Avanzamento, FunzioniTicket.Esito.NessunEsito, dictionaryResourceAtt,
                                  FunzioniTicket.TipoRiferimentoAttivita.BollaFornitore, RigaOrigine.ChiaveDDT, RigaOrigine.Chiave, 0, objTkt.Priorita, objTkt.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then
                    Throw New Exception("er_InserisciAttivitaTicket")
                  End If

                  'aggiungo il ticket a quelli per cui andrà inviata la notifica
                  ListaKTicketPerNotifiche.Add(objTkt.Chiave)
                End If
              End If
            Next
          End If

          'aggiorno avanzamento riga ordine conto lavoro
        ElseIf RigaOrigine.ChiaveRigaOrdine > 0 AndAlso RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then

          'aggiorno avanzamento riga ordine conto lavoro
          If Not objOrdCL.aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then
            Throw New Exception("aggAvanzBolleRigaOrdTer_" & RigaOrigine.ChiaveRigaOrdine)
          End If

          Dim objRigaCL As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = objOrdCL.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
          If objRigaCL.Chiave <= 0 Then
            Throw New Exception("er_RecuperaRigaOrdineContoLavoro")
          End If

          'se ordinato da Ordine di Produzione
          If objRigaCL.ChiaveOrdineProduzione > 0 AndAlso objRigaCL.ChiaveFaseProduzione > 0 Then
            Dim objFunzioniProduzione As New FunzioniOrdiniProduzione(Login)
            If Not objFunzioniProduzione.AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, objRigaCL.ChiaveFaseProduzione) Then
              Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
            End If
          End If

          '#################################################################################################################################################
          '####      g e s t i o n e   L a v o r a z i o m i  per conto terzi (Ordini Conto Lavoro)
          '#################################################################################################################################################
          Dim objTestataOrdCL As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = objOrdCL.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine)
          If objTestataOrdCL.Chiave <= 0 Then
            Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & RigaOrigine.ChiaveOrdine)
          End If
          Dim objRigaOrdCL As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = objOrdCL.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
          If objRigaOrdCL.Chiave <= 0 Then
            Throw New Exception("er_RecuperaRigaOrdineContoLavoro" & RigaOrigine.ChiaveRigaOrdine)
          End If
          ' Same ticket logic as the purchase branch, but with activities of cost type
          ' ContoLavoro.
          If objRigaOrdCL.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lavorazione OrElse objRigaOrdCL.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.LavorazioneNonGestita Then
            Dim objCespiti As New FunzioniCespiti(Login)
            Dim listaAttivita = objCespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, objRigaOrdCL.ChiaveOrdine, "", UsaDitta)
            For Each objAttivita As FunzioniCespiti.AttivitaOrdine In listaAttivita
              Dim riga_ParametersList = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

              'verifico se la gestione ticket è multipla
              Dim UsaDittaTkt As Boolean = True
              Dim paramsTkt = Utility.GetParameters("GestioneTicket", "", True)
              If paramsTkt.ContainsKey("USADITTA") AndAlso paramsTkt("USADITTA") <> "" Then
                UsaDittaTkt = Boolean.Parse(paramsTkt("USADITTA"))
              End If

              Dim c_CodLinguaAttivitaLink As String = Login.Lingua
              If paramsTkt.ContainsKey("CODLINGUAATTIVITALINK") AndAlso Trim(paramsTkt("CODLINGUAATTIVITALINK")) <> "" Then
                c_CodLinguaAttivitaLink = paramsTkt("CODLINGUAATTIVITALINK")
              End If

              Dim dictionaryResourceAtt As Dictionary(Of String, String) = Utility.GetDictionary(c_CodLinguaAttivitaLink, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

              Dim objPratica As FunzioniCespiti.Pratica = objCespiti.RecuperaPratica(DBdata, DBdataTran, objAttivita.ChiavePratica, UsaDitta)
              If objPratica.ChiaveTicket > 0 Then
                Dim ftkt As New FunzioniTicket(Login, UsaDittaTkt)
                Dim objTkt As FunzioniTicket.Ticket = ftkt.RecuperaTicket(DBdata, DBdataTran, objPratica.ChiaveTicket)
                If objTkt.Chiave <= 0 Then
                  Throw New Exception("Er_RecuperaTicket_" & objPratica.ChiaveTicket)
                End If
                'controllo se ho già inserito una registrazione su quel ticket in modo da non scrivere più volte
                If Not ListaKTicketPerNotifiche.Contains(objTkt.Chiave) Then
                  'controllo associazione della pratica al ticket
                  Dim c_DescrizioneRegistrazione As String = ""

                  If dictionaryResourceAtt.ContainsKey("eliminatarigainddtfornitore") Then c_DescrizioneRegistrazione += dictionaryResourceAtt("eliminatarigainddtfornitore") Else c_DescrizioneRegistrazione += "eliminatarigainddtfornitore"
                  c_DescrizioneRegistrazione += " " & RigaOrigine.NumeroDDT & " "
                  If dictionaryResourceAtt.ContainsKey("legataallapratica") Then c_DescrizioneRegistrazione += dictionaryResourceAtt("legataallapratica") Else c_DescrizioneRegistrazione += "legataallapratica"
                  c_DescrizioneRegistrazione += " "
                  If dictionaryResourceAtt.ContainsKey("indata") Then c_DescrizioneRegistrazione += dictionaryResourceAtt("indata") Else c_DescrizioneRegistrazione += "indata"
                  c_DescrizioneRegistrazione += " " & System.DateTime.Now.ToString("dd/MM/yyyy")

                  If ftkt.InserisciAttivitaTicket(DBdata, DBdataTran, objTkt.Chiave, Login.Utente, Date.Now, c_DescrizioneRegistrazione,
                                  FunzioniTicket.TipoAttivita.VariazioneDDTFornitore, "", "", "", objTkt.StatoTicket, objTkt.StatoTicket, objTkt.Avanzamento, FunzioniTicket.Esito.NessunEsito, dictionaryResourceAtt,
                                  FunzioniTicket.TipoRiferimentoAttivita.BollaFornitore, RigaOrigine.ChiaveDDT, RigaOrigine.Chiave, 0, objTkt.Priorita, objTkt.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then
                    Throw New Exception("er_InserisciAttivitaTicket")
                  End If

                  'aggiungo il ticket a quelli per cui andrà inviata la notifica
                  ListaKTicketPerNotifiche.Add(objTkt.Chiave)
                End If
              End If
            Next
          End If
        End If
      End If

      ' Labels that reference this DDT row are deleted.
      Dim objEtichette As New FunzioniEtichette(Login)
      '***  elimino le Etichette associate, se ce ne sono, al DDT Fornitore
      If Not objEtichette.EliminaEtichette_DaRiferimento(DBdata, DBdataTran, FunzioniEtichette.TipoRiferimento.DDTFornitore, RigaOrigine.Chiave) Then
        Throw New Exception("er_EliminaEtichette_DaRiferimento")
      End If

      '*** se la riga di documento è collegata una cosa del tipo RESO CLIENTE, verifico se serve slegare il DDT FORNITORE dal reso
      '*** (caso in cui non abbia nessun'altra riga collegata allo stesso reso)
      If RigaOrigine.ChiaveRigaReso > 0 Then
        Dim objResi As New FunzioniResiComm(Login)
        Dim RigaReso = objResi.RecuperaRigaReso(DBdata, DBdataTran, RigaOrigine.ChiaveRigaReso)
        If RigaReso.ChiaveRiga <= 0 Then
          Throw New Exception("er_RecuperaRigaReso_" & RigaOrigine.ChiaveRigaReso)
        End If
        'verifico se ci sono altre righe collegate allo stesso reso
        Dim SlegaReso As Boolean = True
        ' The current row is already deleted, so only the other rows of the same header are
        ' scanned. The first one that points to the same return keeps the link and ends the scan.
        For Each RigaDDT As FunzioniDDTFornitore.RigaDDT In RecuperaRigheDDTFornitore(DBdata, DBdataTran, objTestata.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, False, "", "", "", "")
          If RigaDDT.ChiaveRigaReso > 0 Then
            Dim objRigaReso = objResi.RecuperaRigaReso(DBdata, DBdataTran, RigaDDT.ChiaveRigaReso)
            If objRigaReso.ChiaveRiga <= 0 Then
              Throw New Exception("er_RecuperaRigaReso_" & RigaDDT.ChiaveRigaReso)
            End If
            If objRigaReso.ChiaveReso = RigaReso.ChiaveReso Then
              SlegaReso = False
              Exit For
            End If
          End If
        Next
        ' No other row refers to the same return, so the header is detached from it.
        If SlegaReso Then
          If Not objResi.SlegaDDT(DBdata, DBdataTran, objTestata.Chiave) Then
            Throw New Exception("er_SlegaDDT_" & objTestata.Chiave)
          End If
        End If
      End If

      '***  elimino eventuale riga di reclamo aperto in corrispondenza di una apertura di reclamo in seguito a variazione
      Dim objRec As New FunzioniReclami(Login, Nothing)
      ' Any return-DDT complaint row opened for this row is removed. The helper receives the whole
      ' row object.
      If Not objRec.EliminaRigaDDTRientrodaChiaveRigaDDT(dbDataRead, DBdata, DBdataTran, RigaOrigine) Then
        Throw New Exception("er_EliminaRigaDDTRientrodaChiaveRigaDDT_" & RigaOrigine.Chiave)
      End If

      ' The table is optional, and its presence is checked through the read connection. Here a
      ' delete of zero records is accepted, unlike the row delete above.
      If Utility.DoesTableExists(dbDataRead, "elrelin_imp_magamov", False) Then
        arraySql = New System.Collections.Specialized.StringCollection
        arraySql.Add("CHIAVERIGAACQ=" & RigaOrigine.Chiave)
        If Utility.DeleteRecord(DBdata, DBdataTran, "elrelin_imp_magamov", arraySql, False) < 0 Then
          Throw New Exception("er_elimina_tabella_mov_imp")
        End If
      End If

      ' The header is refreshed last, in the same transaction, so it reflects every change made
      ' above.
      If AggiornaTestataDDT Then
        If Not AggiornaTestataDDTFornitore(DBdata, DBdataTran, RigaOrigine.ChiaveDDT) Then
          Throw New Exception("er_AggiornaTestataDDTFornitore_" & RigaOrigine.ChiaveDDT)
        End If
      End If


      Return True
    Catch Err As Exception
      ' Failures are only logged with the user. The caller receives False and must roll back its
      ' transaction itself.
      Utility.LogRecord(Err, Login.Utente)
      Return False
    End Try

  End Function
#End Region

End Class
