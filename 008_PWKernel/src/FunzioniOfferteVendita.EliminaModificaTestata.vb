Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOfferteVendita

#Region "Cancellazione Offerta di Vendita"

    ''' <summary>
    ''' Cancella una offerta di vendita
    ''' </summary>
    ''' <param name="DBdata">oggetto connessione aperto da utilizzare</param>
    ''' <param name="DBdataTran">oggetto transazione da utilizzare</param>
    ''' <param name="DBArchivio">oggetto connessione aperto da utilizzare</param>
    ''' <param name="DBArchivioTran">oggetto transazione da utilizzare</param>
    ''' <param name="ChiaveOfferta">Chiave dell'offerta da eliminare</param>
    ''' <returns>True se ci sono riusciti</returns>
    Public Function EliminaOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer) As Boolean
        ' The header goes last, after rows, notes, attachments, documents and additional
        ' parameters, so nothing still points to it when it is removed. Nothing is rolled back
        ' here. On False, the changes already made stay pending in both caller transactions, and
        ' the caller must roll them back.
        Try

            'mi serve per eliminare i suoi parametri aggiuntivi.
            Dim fpa As New FunzioniParametriAggiuntivi(Login)

            'Prima sciolgo eventuali righe kit e poi elimino le righe
            Dim Righe As ArrayList = RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            ' Only two kinds of row are deleted directly: standalone rows (KKit = 0) and kit
            ' headers (KKit = own Chiave). Kit children are skipped because deleting their header
            ' removes them. For example, a header with key 10 and two children with KKit 10 leads
            ' to one call, for row 10.
            For Each rigaOfferta As RigaOfferta In Righe
                'Elimino solo in due casi: o la testata (e quindi anche tutte le righe della riga) oppure una singola riga senza figlie 
                If rigaOfferta.KKit = 0 OrElse rigaOfferta.KKit = rigaOfferta.Chiave Then
                    'se non riesco ad elimiare allora errore
                    If Not EliminaRigaOffertaVendita(DBdata, DBdataTran, rigaOfferta, False) Then Throw New Exception("er_EliminaRigaOffertaVendita_" & rigaOfferta.Chiave)
                End If
            Next

            'elimino le note di testata
            Dim NoteTestata As ArrayList = RecuperaNoteTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' A Nothing result is tolerated only for the notes. For rows, attachments and
            ' documents, a Nothing list makes the For Each throw, which ends in the Catch with
            ' False.
            If Not NoteTestata Is Nothing Then
                For Each n As FunzioniCommenti.Nota In NoteTestata
                    If Not EliminaNotaTestataOffertaVendita(DBdata, DBdataTran, n, False) Then Throw New Exception("er_EliminaNotaTestataOffertaVendita_" & n.Chiave)
                Next
            End If

            'Elimino gli allegati
            Dim Allegati As ArrayList = RecuperaAllegati(DBdata, DBdataTran, ChiaveOfferta, Nothing)
            For Each a As AllegatoOfferta In Allegati
                If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, a.Chiave) Then Throw New Exception("er_EliminaAllegato_" & a.Chiave)
            Next

            'slego eventuali documenti dall'offerta
            Dim fd As New FunzioniDocumentale(Login)
            Dim listaDoc As ArrayList = fd.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveOfferta, "OFFERTAVENDITA")
            ' A failure on any single document stops the whole deletion.
            For Each Doc As FunzioniDocumentale.DocumentProperty In listaDoc
                'Se è un ingresso elimino sia il documento che il file collegato.
                If Doc.Codice > 0 AndAlso Doc.Versione = -1 Then
                    If Not fd.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Doc.Codice) Then Throw New Exception("er_EliminaFile_" & Doc.Codice)
                Else 'Altrimenti sono una versione slego e basta.
                    If Not fd.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, Doc.Codice) Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc_" & Doc.Codice)
                End If
            Next

            'Elimino i parametri aggiuntivi dalla testata
            If Not fpa.EliminaParametriAgg(DBdata, DBdataTran, "dt_offven_head_pa", FunzioniParametriAggiuntivi.keyType.chiave, ChiaveOfferta, 1) Then Throw New Exception("er_EliminaParametriAgg_" & ChiaveOfferta)

            'Ci sono tutti i presupposti logici per eliminare la testata 
            'A questo punto elimino la testata
            Dim Ris As Integer
            Dim filtro As New Collections.Specialized.StringCollection
            filtro.Add("CHIAVE=" & ChiaveOfferta)
            Ris = Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_head", filtro, True)
            ' Exactly one header row must be deleted. Zero, for example a key already removed,
            ' counts as failure.
            If Ris <> 1 Then Throw New Exception("er_EliminaOrdineAcquisto_" & ChiaveOfferta)

            Return True
        Catch ex As Exception
            ' Every failure is logged and turned into False. The "er_" code with its key is the
            ' only detail of the failure, and it ends up in the log.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Modifica Testata Offerta vendita"

    ''' <summary>
    ''' Modifca una Offerta di vendita
    ''' </summary>    
    ''' <param name="ChiaveOfferta">Chiave Offerta</param>
    ''' <param name="NumeroProgetto">Numero Progetto</param>
    ''' <param name="DataOfferta">Data Offerta</param>
    ''' <param name="CodiceIntestatario">Codice Cliente</param>
    ''' <param name="Descrizione">Descrizione Offerta Vendita</param>
    ''' <param name="Causale">Causale Vendita</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="IndirizzoAlternativo">Indirizzo Alternativo</param>
    ''' <param name="ModalitaPagamento">Codice Pagamento</param>
    ''' <param name="ModalitaConsegna">Codice ModalitaConsegna</param>
    ''' <param name="ModalitaSpedizione">Codice ModalitaSpedizione</param>
    ''' <param name="Magazzino">Codice Magazzino</param>
    ''' <param name="TempiConsegna">Note sui tempi di consegna della merce riportate in intestazion</param>
    ''' <param name="Imballo">Codice Imballo</param>
    ''' <param name="PercentualeScarto">Percentuale scarto</param>
    ''' <param name="Vettore">Codice vettore</param>
    ''' <param name="Vettore2">Codice vettore 2</param>
    ''' <param name="ForzaTotaleOfferta">Decide se il totale inserito dall'utente deve sostituirsi al totale calcolato dal programma</param>
    ''' <param name="TotaleForzato">Totale deciso dall'utente</param>
    ''' <param name="ContattoRifFatturazione">Codice Contatto di riferimento per la Fatturazione</param>
    ''' <param name="ContattoRifSpedizione">Codice Contatto di riferimento per la spedizione</param>
    ''' <param name="BancaAppoggio">Codice Banca d'appoggio</param>
    ''' <param name="OrigineMerce">Codice Origine merce</param>
    ''' <param name="Consorzio">Codice Consorzio</param>
    ''' <param name="Associazione">Codice Associazione</param>
    ''' <param name="Capozona">Codice Capozona</param>
    ''' <param name="Agente">Codice Agente</param>
    ''' <param name="Negozio">Codice Negozio</param>
    ''' <param name="NumeroOfferta">Numero Offerta cliente</param>
    ''' <param name="AspettoEsterioreBeni">Campo di testo libero sull'aspetto dei beni</param>
    ''' <param name="PesoNetto">Peso netto</param>
    ''' <param name="PesoLordo">Peso lordo</param>
    ''' <param name="Colli">Numero di colli</param>
    ''' <param name="Pallet">Numero Pallet</param>
    ''' <param name="PesoPallet">Peso Pallet</param>
    ''' <param name="ScontoPagamento">Sconto da applicare al pagamento</param>
    ''' <param name="Caparra">Caparra</param>
    ''' <returns>True se l'ordine è stato modificato correttamente</returns>     
    Public Function ModificaTestataOffertaVendita(ByVal ChiaveOfferta As Integer, ByVal NumeroProgetto As String, ByVal DataOfferta As Integer, ByVal CodiceIntestatario As String, ByVal Descrizione As String, _
         ByVal Causale As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaPagamento As String, ByVal ModalitaConsegna As String, _
         ByVal ModalitaSpedizione As String, ByVal Magazzino As String, ByVal TempiConsegna As String, _
         ByVal Imballo As String, ByVal PercentualeScarto As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal SalvaDistinta As Boolean, ByVal ForzaTotaleOfferta As Boolean, _
         ByVal TotaleForzato As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, _
         ByVal Consorzio As String, ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String, ByVal Negozio As String, ByVal NumeroOfferta As String, ByVal AspettoEsterioreBeni As String, _
         ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal Ricorsiva As Ricorsiva, ByVal Validita As Integer, ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, ByVal Contratto As Integer, ByVal ChiaveListino As Integer) As Boolean
        

        ' The wrapper owns its connection and transaction. Every step of the update commits
        ' together or rolls back together.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apro la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'Modifico la testata
            If Not ModificaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, NumeroProgetto, DataOfferta, CodiceIntestatario, Descrizione, Causale, Valuta, IndirizzoAlternativo, ModalitaPagamento, ModalitaConsegna, ModalitaSpedizione, Magazzino, _
                                TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, SalvaDistinta, ForzaTotaleOfferta, TotaleForzato, ContattoRifFatturazione, _
                                ContattoRifSpedizione, BancaAppoggio, OrigineMerce, Consorzio, Associazione, Capozona, Agente, Negozio, NumeroOfferta, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, Ricorsiva, Validita, ScontoPagamento, Caparra, Contratto, ChiaveListino) Then
                Throw New Exception("er_ModificaTestataOffertaVendita")

            End If
            
            ' The commit happens only after the inner method returned True. Any False becomes an
            ' exception and leads to the rollback.
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes the connection on every path. After the Close in the
            ' success path, the state is already Closed and nothing more happens.
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifca un'offerta di vendita
    ''' </summary>
    ''' <param name="DBdata">oggetto connessione aperto da utilizzare</param>
    ''' <param name="DBdataTran">oggetto transazione da utilizzare</param>
    ''' <param name="ChiaveOfferta">Chiave Offerta</param>
    ''' <param name="NumeroProgetto">Numero Progetto</param>
    ''' <param name="DataOfferta">Data Offerta</param>
    ''' <param name="CodiceIntestatario">Codice Cliente</param>
    ''' <param name="Descrizione">Descrizione Offerta Vendita</param>
    ''' <param name="Causale">Causale Vendita</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="IndirizzoAlternativo">Indirizzo Alternativo</param>
    ''' <param name="ModalitaPagamento">Codice Pagamento</param>
    ''' <param name="ModalitaConsegna">Codice ModalitaConsegna</param>
    ''' <param name="ModalitaSpedizione">Codice ModalitaSpedizione</param>
    ''' <param name="Magazzino">Codice Magazzino</param>
    ''' <param name="TempiConsegna">Note sui tempi di consegna della merce riportate in intestazion</param>
    ''' <param name="Imballo">Codice Imballo</param>
    ''' <param name="PercentualeScarto">Percentuale scarto</param>
    ''' <param name="Vettore">Codice vettore</param>
    ''' <param name="Vettore2">Codice vettore 2</param>
    ''' <param name="ForzaTotaleOfferta">Decide se il totale inserito dall'utente deve sostituirsi al totale calcolato dal programma</param>
    ''' <param name="TotaleForzato">Totale deciso dall'utente</param>
    ''' <param name="ContattoRifFatturazione">Codice Contatto di riferimento per la Fatturazione</param>
    ''' <param name="ContattoRifSpedizione">Codice Contatto di riferimento per la spedizione</param>
    ''' <param name="BancaAppoggio">Codice Banca d'appoggio</param>
    ''' <param name="OrigineMerce">Codice Origine merce</param>
    ''' <param name="Consorzio">Codice Consorzio</param>
    ''' <param name="Associazione">Codice Associazione</param>
    ''' <param name="Capozona">Codice Capozona</param>
    ''' <param name="Agente">Codice Agente</param>
    ''' <param name="Negozio">Codice Negozio</param>
    ''' <param name="NumeroOfferta">Numero Offerta cliente</param>
    ''' <param name="AspettoEsterioreBeni">Campo di testo libero sull'aspetto dei beni</param>
    ''' <param name="PesoNetto">Peso netto</param>
    ''' <param name="PesoLordo">Peso lordo</param>
    ''' <param name="Colli">Numero di colli</param>
    ''' <param name="Pallet">Numero Pallet</param>
    ''' <param name="PesoPallet">Peso Pallet</param>
    ''' <param name="ScontoPagamento">Sconto da applicare al pagamento</param>
    ''' <param name="Caparra">Caparra</param>
    ''' <returns>True se l'ordine è stato modificato correttamente</returns>     
    Public Function ModificaTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal NumeroProgetto As String, ByVal DataOfferta As Integer, ByVal CodiceIntestatario As String, ByVal Descrizione As String, _
             ByVal Causale As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaPagamento As String, ByVal ModalitaConsegna As String, _
             ByVal ModalitaSpedizione As String, ByVal Magazzino As String, ByVal TempiConsegna As String, _
             ByVal Imballo As String, ByVal PercentualeScarto As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal SalvaDistinta As Boolean, ByVal ForzaTotaleOfferta As Boolean, _
             ByVal TotaleForzato As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, _
             ByVal Consorzio As String, ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String, ByVal Negozio As String, ByVal NumeroOfferta As String, ByVal AspettoEsterioreBeni As String, _
             ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal Ricorsiva As Ricorsiva, ByVal Validita As Integer, ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, ByVal Contratto As Integer, ByVal ChiaveListino As Integer) As Boolean

        Try
            'Devo recuperare l'ordine
            Dim ofv As TestataOffertaVendita = RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta)
            ' A key of 0 or below on the returned header is taken to mean the offer does not
            ' exist. In that case nothing is written.
            If ofv.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita")

            'Mi recupero le anagrafiche 
            Dim E As New FunzioniElementi(Login)
            Dim AnagraficaCliente As FunzioniElementi.AnagraficaElementi = E.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            ' A blank code means the customer was not found. The update stops before any write.
            If (AnagraficaCliente.Codice & "").Trim = "" Then Throw New Exception("er_Intestatario_" & CodiceIntestatario)

            'Controllo che all'indirizzo alternativo venga passato "" se torno quello di default.
            If Not AnagraficaCliente.Indirizzi Is Nothing AndAlso AnagraficaCliente.Indirizzi.Count > 0 AndAlso (IndirizzoAlternativo & "").Trim = (AnagraficaCliente.Indirizzi(0).Codice & "").trim Then
                IndirizzoAlternativo = ""
            End If

            'Se il cliente fatturazione di default non è compilato imposto come cliente fatturazione e spedizione l'intestatario

            Dim CodiceCFOrdine As String = AnagraficaCliente.ClienteFatturazione
            ' In VB, Nothing compares equal to "", so a missing billing customer also falls back
            ' to the holder. The same value goes to the header and to every recalculated row.
            If CodiceCFOrdine = "" Then
                CodiceCFOrdine = AnagraficaCliente.Codice
            End If

            'Se non devo forzare il totale allora lo prendo solamente
            If Not ForzaTotaleOfferta Then
                TotaleForzato = ofv.TotaleOfferta
            End If

            'Modifico il record dei dati
            If Not ModificaTestataOffertaVendita_Dati(DBdata, DBdataTran, ChiaveOfferta, NumeroProgetto, DataOfferta, CodiceIntestatario, CodiceCFOrdine, Descrizione, Causale, Valuta, IndirizzoAlternativo, ModalitaPagamento, ModalitaConsegna, ModalitaSpedizione, Magazzino, _
                                TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, ForzaTotaleOfferta, TotaleForzato, ContattoRifFatturazione, _
                                ContattoRifSpedizione, BancaAppoggio, OrigineMerce, Consorzio, Associazione, Capozona, Agente, Negozio, NumeroOfferta, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, Ricorsiva, Validita, ScontoPagamento, Caparra, Contratto, ChiaveListino) Then
                Throw New Exception("er_ModificaTestataOffertaVendita_Dati")
            End If

            'Eseguo l'aggiornamento della testata
            If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) Then
                Throw New Exception("er_AggiornaTestataOffertaVendita")
            End If

            'Se è cambiata la causale allora vado a vedere se riportare la nota in testata
            If Causale <> ofv.Causale Then
                Dim TipoDocumento As String = "OFFERTAVENDITA"
                Dim fact As New FunzioniAnagrafiche(Login)
                Dim causaleV As FunzioniAnagrafiche.CausaleVendita = fact.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
                If (causaleV.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Causale)

                'vado a verificare se è stata definita una nota da riportare in testata
                If (causaleV.Codice & "").Trim <> "" AndAlso (causaleV.Nota & "").Trim <> "" Then
                    'Se il tipo documento è presente nella stringa delle causali riporto la nota in testata
                    If (causaleV.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso causaleV.RiportaNotaSuTipiDoc.IndexOf(TipoDocumento) <> -1 Then
                        ' The note is added only when RiportaNotaSuTipiDoc contains the document
                        ' type as a substring.
                        If Not InserisciNotaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta,
                                                             causaleV.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, False) Then Throw New Exception("er_InserisciNotaTestataOffertaVendita")
                    End If
                End If

            End If

            'Se è cambiato il cliente o la valuta devo ricalcolare le righe
            If CodiceIntestatario <> ofv.IntestatarioOriginale OrElse Valuta <> ofv.Valuta Then

                'Recupero tutte le righe e le modifico
                Dim Righe As ArrayList = RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                For Each riga As RigaOfferta In Righe
                    If Not ModificaRigaOffertaVendita(DBdata, DBdataTran, riga.Chiave, CodiceIntestatario, CodiceCFOrdine,
                                        riga.Prodotto, riga.DataConsegnaRichiesta, riga.UnitaMisura, riga.Quantita, riga.Prezzo,
                                        riga.Sconto1, riga.Sconto2, riga.Sconto3, riga.Sconto4, riga.Sconto5, riga.Sconto6, riga.Sconto7, riga.Sconto8, riga.Sconto9, riga.ScontoNC, riga.CodiceIva, riga.Riferimenti, riga.DataRiferimenti, _
                                        riga.Capozona, riga.ProvvigioneCapozona, riga.Agente, riga.ProvvigioneAgente, riga.Negozio, riga.ProvvigioneNegozio, Magazzino, riga.Omaggio, SalvaDistinta, False, riga.DescrizioneProdotto, _
                                        riga.RicalcoloPrzNetto, riga.Promozione, riga.KKit, riga.dimensLun, _
                                        riga.dimensLar, riga.dimensAlt, riga.dimensioni, riga.volume, Valuta, riga.UMVendita, _
                                        riga.QuantitaVendita, riga.PrezzoVendita, riga.DataConsegnaPrevista, riga.Commessa, riga.PrezzoNettoListino) Then
                        Throw New Exception("er_ModificaRigaOffertaVendita")
                    End If
                Next

                ' ofv was read before the update, so this is the printed flag as it was before
                ' STAMPATO was reset. For a printed offer, the archived document's ELEINTESTATARIO
                ' is moved to the new customer. Exactly one archive row must change. This only
                ' happens when the customer or the currency changed.
                If ofv.Stampato Then
                    Dim fdoc = New FunzioniDocumentale(Login)
                    Dim OffertaVendita As FunzioniDocumentale.DocumentProperty = fdoc.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveOfferta, _
                       "OFFERTAVENDITA")
                    If OffertaVendita.Codice <= 0 Then Throw New Exception("er_PrelevaDocumentoDaChiaveDoc")
                    Dim fieldList As New Collections.Specialized.StringCollection
                    fieldList.Add("CODICE=" & OffertaVendita.Codice)
                    'Modifico il flag stampato
                    If Utility.SetFlag(DBdata, DBdataTran, "dt_arch", AnagraficaCliente.Codice, _
                     "ELEINTESTATARIO", fieldList) <> 1 Then Throw New Exception("er_modificadt_archiviodocumentale")
                End If

            End If

            'Aggiorno i riferimenti nella testata su tutte le righe
            If Not AggiornaRiferimentiTestataOffertaVenditaSuRigheOfferta(DBdata, DBdataTran, ChiaveOfferta, DataOfferta) Then Throw New Exception("er_AggiornaRiferimentiTestataOffertaVenditaSuRigheOfferta")

            'aggiorno il totale dell'ordine
            If Not (ScontoPagamento <= 0 OrElse ofv.ScontoPagamento = ScontoPagamento) OrElse Valuta <> ofv.Valuta Then
                If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) Then
                    Throw New Exception("er_AggiornaTestataOffertaVendita_" & ChiaveOfferta)
                End If
            End If

            Return True

        Catch ex As Exception            
            ' No rollback happens here. On False, the caller must roll back its transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifca una Offerta di Vendita
    ''' </summary>
    ''' <param name="DBdata">oggetto connessione aperto da utilizzare</param>
    ''' <param name="DBdataTran">oggetto transazione da utilizzare</param>
    ''' <param name="ChiaveOfferta">Chiave Offerta</param>
    ''' <param name="NumeroProgetto">Numero Progetto</param>
    ''' <param name="DataOfferta">Data Offerta</param>
    ''' <param name="Intestatario">Codice Cliente</param>
    ''' <param name="ClienteFatturazione">Codice Cliente Fatturazione</param>
    ''' <param name="Descrizione">Descrizione Offerta Vendita</param>
    ''' <param name="Causale">Causale Vendita</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="IndirizzoAlternativo">Indirizzo Alternativo</param>
    ''' <param name="ModalitaPagamento">Codice Pagamento</param>
    ''' <param name="ModalitaConsegna">Codice ModalitaConsegna</param>
    ''' <param name="ModalitaSpedizione">Codice ModalitaSpedizione</param>
    ''' <param name="Magazzino">Codice Magazzino</param>
    ''' <param name="TempiConsegna">Note sui tempi di consegna della merce riportate in intestazion</param>
    ''' <param name="Imballo">Codice Imballo</param>
    ''' <param name="PercentualeScarto">Percentuale scarto</param>
    ''' <param name="Vettore">Codice vettore</param>
    ''' <param name="Vettore2">Codice vettore 2</param>   
    ''' <param name="ForzaTotaleOfferta">Decide se il totale inserito dall'utente deve sostituirsi al totale calcolato dal programma</param>
    ''' <param name="TotaleForzato">Totale deciso dall'utente</param>
    ''' <param name="ContattoRifFatturazione">Codice Contatto di riferimento per la Fatturazione</param>
    ''' <param name="ContattoRifSpedizione">Codice Contatto di riferimento per la spedizione</param>
    ''' <param name="BancaAppoggio">Codice Banca d'appoggio</param>
    ''' <param name="OrigineMerce">Codice Origine merce</param>
    ''' <param name="Consorzio">Codice Consorzio</param>
    ''' <param name="Associazione">Codice Associazione</param>
    ''' <param name="Capozona">Codice Capozona</param>
    ''' <param name="Agente">Codice Agente</param>
    ''' <param name="Negozio">Codice Negozio</param>
    ''' <param name="NumeroOfferta">Numero Offerta cliente</param>
    ''' <param name="AspettoEsterioreBeni">Campo di testo libero sull'aspetto dei beni</param>
    ''' <param name="PesoNetto">Peso netto</param>
    ''' <param name="PesoLordo">Peso lordo</param>
    ''' <param name="Colli">Numero di colli</param>
    ''' <param name="Pallet">Numero Pallet</param>
    ''' <param name="PesoPallet">Peso Pallet</param>
    Private Function ModificaTestataOffertaVendita_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal NumeroProgetto As String,
                                        ByVal DataOfferta As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal Descrizione As String,
                                        ByVal Causale As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaPagamento As String,
                                        ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Magazzino As String, ByVal TempiConsegna As String, ByVal Imballo As String,
                                        ByVal PercentualeScarto As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ForzaTotaleOfferta As Boolean, ByVal TotaleForzato As Decimal,
                                        ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String,
                                        ByVal Consorzio As String, ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String, ByVal Negozio As String, ByVal NumeroOfferta As String,
                                        ByVal AspettoEsterioreBeni As String, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal Ricorsiva As Ricorsiva, ByVal Validita As Integer, ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, ByVal Contratto As Integer, ByVal ChiaveListino As Integer) As Boolean
        Try
            ' The command runs on the caller's connection and inside the caller's transaction. The
            ' caller decides whether to commit.
            Dim DbCommand As New Odbc.OdbcCommand(String.Empty, DBdata, DBdataTran)
            ' ODBC binds the "?" placeholders by position, and the "@" names are ignored. Each
            ' AddWithValue call must therefore stay in the same order as its placeholder in the
            ' SQL text. Moving, adding or removing one field means changing the SQL fragment and
            ' its parameter together.
            Dim Sql As String = "UPDATE dt_offven_head"
            ' PWDATA comes from the database clock, while user and program come from the login.
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            DbCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Sql = Sql & " PWPROGRAMMA=?,"
            DbCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Sql = Sql & " DATAOFFERTA=?,"
            DbCommand.Parameters.AddWithValue("@DATAOFFERTA", DataOfferta)
            Sql = Sql & " DESCRIZIONE=?,"
            ' Free-text and most code fields pass through ValidateString with AlfaNumericExtended.
            ' Magazzino, Causale, Valuta and the agent and zone codes are written as given.
            ' Appending "" turns Nothing into an empty string.
            DbCommand.Parameters.AddWithValue("@DESCRIZIONE", Utility.ValidateString((Descrizione & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " INTESTATARIO=?,"
            DbCommand.Parameters.AddWithValue("@INTESTATARIO", Utility.ValidateString((Intestatario & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " CLIENTEFATTURAZIONE=?,"
            DbCommand.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", Utility.ValidateString((ClienteFatturazione & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " INDIRIZZOALTERNATIVO=?,"
            DbCommand.Parameters.AddWithValue("@INDIRIZZOALTERNATIVO", Utility.ValidateString((IndirizzoAlternativo & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " MODALITAPAGAMENTO=?,"
            DbCommand.Parameters.AddWithValue("@MODALITAPAGAMENTO", Utility.ValidateString((ModalitaPagamento & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " MODALITACONSEGNA=?,"
            DbCommand.Parameters.AddWithValue("@MODALITACONSEGNA", Utility.ValidateString((ModalitaConsegna & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " MODALITASPEDIZIONE=?,"
            DbCommand.Parameters.AddWithValue("@MODALITASPEDIZIONE", Utility.ValidateString((ModalitaSpedizione & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " MAGAZZINO=?,"
            DbCommand.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            Sql = Sql & " CAUSALE=?,"
            DbCommand.Parameters.AddWithValue("@CAUSALE", Causale & "")
            Sql = Sql & " VALUTA=?,"
            DbCommand.Parameters.AddWithValue("@VALUTA", Valuta & "")
            Sql = Sql & " TEMPICONSEGNA=?,"
            DbCommand.Parameters.AddWithValue("@TEMPICONSEGNA", Utility.ValidateString((TempiConsegna & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " IMBALLO=?,"
            DbCommand.Parameters.AddWithValue("@IMBALLO", Utility.ValidateString((Imballo & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " PERCENTUALESCARTO=?,"
            DbCommand.Parameters.AddWithValue("@PERCENTUALESCARTO", Utility.ValidateString((PercentualeScarto & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " VETTORE=?,"
            DbCommand.Parameters.AddWithValue("@VETTORE", Utility.ValidateString((Vettore & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " VETTORE2=?,"
            DbCommand.Parameters.AddWithValue("@VETTORE2", Utility.ValidateString((Vettore2 & ""), MatchType.AlfaNumericExtended) & "")
            ' A forced total is written to both TOTALEOFFERTA and TOTALEOFFERTAVA, rounded to 6
            ' decimals (12.3456789 becomes 12.345679). When not forced, only TOTALEOFFERTA is
            ' written and TOTALEOFFERTAVA keeps its current value.
            If ForzaTotaleOfferta Then
                Sql = Sql & " TOTALEOFFERTAFORZATO='true',"
                Sql = Sql & " TOTALEOFFERTA=?,"
                DbCommand.Parameters.AddWithValue("@TOTALEOFFERTA", Round(TotaleForzato, 6))
                Sql = Sql & " TOTALEOFFERTAVA=?,"
                DbCommand.Parameters.AddWithValue("@TOTALEOFFERTAVA", Round(TotaleForzato, 6))
            Else
                Sql = Sql & " TOTALEOFFERTAFORZATO='false',"
                Sql = Sql & " TOTALEOFFERTA=?,"
                DbCommand.Parameters.AddWithValue("@TOTALEOFFERTA", Round(TotaleForzato, 6))
            End If
            Sql = Sql & " CONTATTORIFFATTURAZIONE=?,"
            DbCommand.Parameters.AddWithValue("@CONTATTORIFFATTURAZIONE", ContattoRifFatturazione)
            Sql = Sql & " CONTATTORIFSPEDIZIONE=?,"
            DbCommand.Parameters.AddWithValue("@CONTATTORIFSPEDIZIONE", ContattoRifSpedizione)
            Sql = Sql & " BANCAAPPOGGIO=?,"
            DbCommand.Parameters.AddWithValue("@BANCAAPPOGGIO", Utility.ValidateString((BancaAppoggio & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " ORIGINEMERCE=?,"
            DbCommand.Parameters.AddWithValue("@ORIGINEMERCE", Utility.ValidateString((OrigineMerce & ""), MatchType.AlfaNumericExtended) & "")
            ' Every header change clears the printed flag, so an edited offer counts as not
            ' printed.
            Sql = Sql & " STAMPATO='false',"

            Sql = Sql & " CONSORZIO=?,"
            DbCommand.Parameters.AddWithValue("@CONSORZIO", Consorzio & "")
            Sql = Sql & " ASSOCIAZIONE=?,"
            DbCommand.Parameters.AddWithValue("@ASSOCIAZIONE", Associazione & "")
            Sql = Sql & " CAPOZONA=?,"
            DbCommand.Parameters.AddWithValue("@CAPOZONA", Capozona & "")
            Sql = Sql & " AGENTE=?,"
            DbCommand.Parameters.AddWithValue("@AGENTE", Agente & "")
            Sql = Sql & " NEGOZIO=?,"
            DbCommand.Parameters.AddWithValue("@NEGOZIO", Negozio & "")
            Sql = Sql & " NUMEROOFFERTA=?,"
            DbCommand.Parameters.AddWithValue("@NUMEROOFFERTA", NumeroOfferta & "")
            Sql = Sql & " ASPETTOESTERIOREBENI=?,"
            DbCommand.Parameters.AddWithValue("@ASPETTOESTERIOREBENI", Utility.ValidateString((AspettoEsterioreBeni & ""), MatchType.AlfaNumericExtended) & "")
            Sql = Sql & " PESONETTO=?,"
            DbCommand.Parameters.AddWithValue("@PESONETTO", Round(PesoNetto, 6))
            Sql = Sql & " PESOLORDO=?,"
            DbCommand.Parameters.AddWithValue("@PESOLORDO", Round(PesoLordo, 6))
            Sql = Sql & " COLLI=?,"
            DbCommand.Parameters.AddWithValue("@COLLI", Colli)
            Sql = Sql & " PALLET=?,"
            DbCommand.Parameters.AddWithValue("@PALLET", Pallet)
            Sql = Sql & " PESOPALLET=?,"
            DbCommand.Parameters.AddWithValue("@PESOPALLET", Round(PesoPallet, 6))

            Sql = Sql & " RICORSIVA=?,"
            ' The Ricorsiva value is stored as its integer value.
            DbCommand.Parameters.AddWithValue("@RICORSIVA", CInt(Ricorsiva))
            Sql = Sql & " VALIDITA=?,"
            DbCommand.Parameters.AddWithValue("@VALIDITA", Validita)
            Sql = Sql & " SCONTOPAGAMENTO=?,"
            DbCommand.Parameters.AddWithValue("@SCONTOPAGAMENTO", Round(ScontoPagamento, 6))
            Sql = Sql & " CAPARRA=?,"
            DbCommand.Parameters.AddWithValue("@CAPARRA", Round(Caparra, 6))


            Sql = Sql & " NUMEROPROGETTO=?,"
            DbCommand.Parameters.AddWithValue("@NUMEROPROGETTO", Utility.ValidateString((NumeroProgetto & ""), MatchType.AlfaNumericExtended) & "")

            Sql = Sql & " CHIAVECONTRATTO = ?,"
            DbCommand.Parameters.AddWithValue("@CHIAVECONTRATTO", Contratto)
            ' This is the last SET item, with no trailing comma. A field appended after it needs a
            ' comma added here.
            Sql = Sql & " CHIAVELISTINO = ?"
            DbCommand.Parameters.AddWithValue("@CHIAVELISTINO", ChiaveListino)

            Sql = Sql & " WHERE CHIAVE=?"
            DbCommand.Parameters.AddWithValue("@CHIAVE", ChiaveOfferta)

            DbCommand.CommandText = Sql
            ' Exactly one header must match the key. A missing key gives zero and counts as
            ' failure.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataOffertaVendita")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna i riferimenti della testata sulle righe dell'offerta di vendita
    ''' </summary>
    ''' <param name="DBdata">oggetto connessione aperto da utilizzare</param>
    ''' <param name="DBdataTran">oggetto transazione da utilizzare</param>
    ''' <param name="ChiaveOfferta">Chiave Offerta</param>   
    ''' <param name="DataOfferta">Data Offerta</param>
    ''' <returns>True se l'aggiornamento è andato a buon fine</returns>
    Public Function AggiornaRiferimentiTestataOffertaVenditaSuRigheOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal DataOfferta As Integer) As Boolean
        Try
            Dim DbCommand As New Odbc.OdbcCommand(String.Empty, DBdata, DBdataTran)
            Dim Sql As String = "UPDATE dt_offven_rows"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            DbCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Sql = Sql & " PWPROGRAMMA=?,"
            DbCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' DATAOFFERTA is copied to the rows only when its string form passes Utility.IsDate.
            ' Otherwise only the audit fields change.
            If Utility.IsDate(CStr(DataOfferta)) Then
                Sql = Sql & " DATAOFFERTA=?,"
                DbCommand.Parameters.AddWithValue("@DATAOFFERTA", DataOfferta)
            End If

            ' The trailing comma is stripped because the optional DATAOFFERTA field may be
            ' missing. Without this, the SET list would end in a comma whichever field came last.
            If Sql.EndsWith(",") Then Sql = Sql.Remove(Sql.Length - 1, 1)
            Sql = Sql & " WHERE CHIAVEOFFERTA=?"
            DbCommand.Parameters.AddWithValue("@CHIAVEOFFERTA", ChiaveOfferta)

            DbCommand.CommandText = Sql
            ' The affected row count is not checked. An offer with no rows still returns True.
            DbCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
