Imports System.Data.Odbc
Imports System.Data.OleDb
Imports TelnoVan
Imports PWConvalidate

Partial Public Class FunzioniOrdiniProduzione

#Region "Funzioni generiche"

    ''' <summary>
    ''' Funzione che controlla le condizioni in cui è possibile inserire un versamento.
    '''  - se la fase è la prima soggetta a rilevazione verifica che le quantità in distinta siano state impegnate a sufficienza
    '''  - se il magazzino di prelievo è selezionato allora deve esistere almeno una giacenza positiva per il prodotto sul magazzino di prelievo (anche tracciato)
    '''  - se la fase non è la prima soggetta a rilevazione verifica che prima di questa fase sia presente almeno una fase che ha versato una certa quantità e che questa quantità non sia inferiore a quella già versata per la fase in corso
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveFase"></param>
    ''' <param name="TolleranzaPrelieviProduzione"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaPrelieviPerVersamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveFase As Integer, TolleranzaPrelieviProduzione As Decimal, QtaVer As Decimal, Optional ByVal ListaQtaAggiuntive As Dictionary(Of Integer, Decimal) = Nothing) As String
        ' Returns an empty string when the output may be recorded, an "at_" code when a check
        ' fails, and an "er_" code when data is missing or an exception occurs. Master data is
        ' read through this separate connection, while order and phase data are read through the
        ' caller's connection and transaction.
        Dim DB As New OdbcConnection
        Try
            Dim DBString As String = Login.DBAziendaString
            DB.ConnectionString = DBString
            ' Apertura connesioni DB
            DB.Open()

            '--------------------------------------------------'
            '-              DICHIARAZIONE VARIABILI           -'
            '--------------------------------------------------'

            ' Inizializzazzione variabili per il controllo
            Dim FunzMagaz As New FunzioniMagazzino(Login)
            Dim FunzProd As New FunzioniProdotti(Login)
            Dim FunzCtrlGen As New FunzioniControlloQualita(Login)
            Dim FunzAnag As New FunzioniAnagrafiche(Login)
            Dim DatiProdotto As New FunzioniProdotti.Prodotto

            ' recupero le famiglie e i sottogruppi esclusi dal ciclo produttivo
            Dim ListaFamiglieEscluse As Hashtable = FunzProd.RecuperaListaFamiglie(DB, TelnoVan.TelnoVan.BooleanFilter.SoloVero)
            ' Nothing means the lookup failed; an empty table means nothing is excluded.
            If ListaFamiglieEscluse Is Nothing Then Throw New Exception("er_RecuperaListaFamiglie")

            Dim ListaSottogruppiEsclusi As Hashtable = FunzProd.RecuperaListaSottogruppi(DB, TelnoVan.TelnoVan.BooleanFilter.SoloVero)
            If ListaSottogruppiEsclusi Is Nothing Then Throw New Exception("er_RecuperaListaSottogruppi")


            ' recupero la causale magazzino di carico per trasferimento produzione da considerare per l'elaborazione delle giacenze
            If (FunzMagaz.RecuperaCausaleMovimentoDaComportamentoCausale(DBdata, DBdataTran, FunzioniMagazzino.ComportamentoCausale.CaricoPerTrasferimentoProd).Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale")

            ' Recupero il magazzino di transito produzione
            Dim CodMagTransito As String = ""
            ' A missing or blank production transit warehouse parameter aborts the whole check
            ' with an error code.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOTRANSITOPRODUZIONE") & "").trim() <> "" Then CodMagTransito = Login.ParametriAziendali.Item("MAGAZZINOTRANSITOPRODUZIONE") Else Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")

            '--------------------------------------------------'
            '-           RECUPERO DATI NECESSARI              -'
            '--------------------------------------------------'

            ' Recupero dati FASE
            Dim FaseGlobale As FunzioniOrdiniProduzione.FasediProduzione = Me.RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
            ' A key of zero or less means the phase was not found.
            If FaseGlobale.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")


            ' Recupero Dati Ordine
            Dim DatiRigaOrd As FunzioniOrdiniProduzione.OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, FaseGlobale.ChiaveOrdine, False)
            If DatiRigaOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & FaseGlobale.ChiaveOrdine)

            ' Recupero i dati della linea produzione
            Dim DatiLineaProd As FunzioniAnagrafiche.LineaProduzione = FunzAnag.RecuperaLineaProduzione(DatiRigaOrd.LineaProduzione)
            If (DatiLineaProd.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaLineaProduzione_" & DatiRigaOrd.LineaProduzione)

            'Recupero tutte le fasi produttive della riga ordine corrente senza restrizioni 
            Dim ListaFasi As List(Of FunzioniOrdiniProduzione.FasediProduzione) = Me.RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, FaseGlobale.ChiaveOrdine)

            '--------------------------------------------------'
            '-           CONTROLLO DISTINTA                   -'
            '--------------------------------------------------'

            ' Controllo se la chiave fase è equivalente a quella della prima fase produzione soggetta a rilevazione
            If FaseGlobale.Chiave = Me.RecuperaPrimaFasediProdSoggettaARilevazioni(DBdata, DBdataTran, FaseGlobale.ChiaveOrdine).Chiave Then
                'Se è la prima fase soggetta a rilevazioni faccio il controllo sulla distinta
                'Recupero la distinta dell'ordine
                Dim ListaDist As ArrayList
                If DatiLineaProd.PrelieviAutomaticiProduzione Then

                    ' Prelievi automatici ordini Produzione
                    ListaDist = RecuperaDistinteOrdine(DBdata, DBdataTran, FaseGlobale.ChiaveOrdine)

                    For Each TmpDistinta As DistintaOrdine In ListaDist
                        DatiProdotto = FunzProd.PrelevaProdotto(DB, TmpDistinta.CodiceProdotto)
                        ' A BOM product missing from the product master aborts the check instead
                        ' of being skipped.
                        If (DatiProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & TmpDistinta.CodiceProdotto)

                        ' Rows that settle the BOM line and recovery rows are skipped in this
                        ' branch too. Excluded families and subgroups are not applied here.
                        If Not TmpDistinta.SaldaRigaDistinta AndAlso Not TmpDistinta.Recupero Then

                            Dim OkControllaCodProd As Boolean = True
                            If (TmpDistinta.FaseProduzioneAssociata & "").Trim <> "" Then
                                ' A BOM row tied to an outsourced phase, matched by phase code,
                                ' disables the product check for that row.
                                For Each tmpFase As FunzioniOrdiniProduzione.FasediProduzione In ListaFasi
                                    'se trovo che per quella fase sto versando solo un terzista evito i controlli
                                    If tmpFase.CodiceFase = TmpDistinta.FaseProduzioneAssociata AndAlso tmpFase.OperazioneEsterna = True Then OkControllaCodProd = False
                                Next
                            End If
                            If OkControllaCodProd Then
                            End If
                        End If

                    Next
                Else
                    'se non è presente la pianificazione automatica dei prelievi nella linea produzione controllo solo che abbia inserito tutte le quantita in distinta
                    ' Cerco la distinta dell'ordine senza filtri sugli impianti
                    ListaDist = RecuperaDistinteOrdine(DBdata, DBdataTran, FaseGlobale.ChiaveOrdine)

                    For Each TmpDistinta As DistintaOrdine In ListaDist

                        ' Cerco i dati del prodotto in distinta
                        DatiProdotto = FunzProd.PrelevaProdotto(DB, TmpDistinta.CodiceProdotto)

                        If (DatiProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & TmpDistinta.CodiceProdotto)

                        ' Rows that settle the BOM line, recovery rows, and products in excluded
                        ' families or subgroups are not checked.
                        If Not TmpDistinta.SaldaRigaDistinta AndAlso Not TmpDistinta.Recupero AndAlso Not ListaFamiglieEscluse.ContainsKey(DatiProdotto.Famiglia) AndAlso Not ListaSottogruppiEsclusi.ContainsKey(DatiProdotto.SottoGruppo) Then

                            Dim QtaAggiuntivaTotale As Decimal = 0.0

                            ' recupero eventuali quantità movimentate che richiedono la movimentazione in quella fase
                            If Not ListaQtaAggiuntive Is Nothing Then Call ListaQtaAggiuntive.TryGetValue(TmpDistinta.Chiave, QtaAggiuntivaTotale)

                            ' conversione quantità totale impegnata
                            Dim QtaImpConv As Decimal = TmpDistinta.Quantita * QtaVer / DatiRigaOrd.Quantita + QtaAggiuntivaTotale

                            ' Required quantity is the BOM quantity scaled to the output being
                            ' recorded, plus any extra quantity for this BOM row. For example, BOM
                            ' 200, QtaVer 50, order quantity 100 and extra 10 give 200 * 50 / 100
                            ' + 10 = 110, so 105 committed fails. If the order quantity is zero,
                            ' the division throws and the result becomes
                            ' "er_ControllaPrelieviPerVersamento".
                            If QtaImpConv > TmpDistinta.QuantitaImpegnata Then Return "at_quantitaprelevatanonsufficiente"

                        End If
                    Next
                End If
            Else

                '--------------------------------------------------------------'
                '- SE NON E' LA PRIMA FASE SOGGETTA A RILEVAZIONE CONTROLLO: -'
                '--------------------------------------------------------------'
                ' 1 - se c'è Magazzino Prelievo verifico che esista una giacenza altrimenti non so da dove prelevare 
                ' 2 - le fasi precedenti devono aver versato una quantità non inferiore a quella versata dalla fase corrente

                ' Controllo di avere una giacenza nel magazzino di prelievo
                If (FaseGlobale.MagazzinoPrelievo & "").Trim <> "" Then
                    ' Traced products are checked against the stock of the order's lot in the pick
                    ' warehouse; other products are checked against plain product stock.
                    If FunzProd.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, FaseGlobale.CodiceProdotto).Tracciabilita Then


                        ' Recupero Dati Ordine
                        Dim DatiRigaOrdNoTrack As FunzioniOrdiniProduzione.OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, FaseGlobale.ChiaveOrdine, False)
                        If DatiRigaOrdNoTrack.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                        ' Recupero testata lotto da lotto Interno
                        Dim TestataLotto As FunzioniControlloQualita.TestataLotto = FunzCtrlGen.RecuperaTestataLottoDaLottoInterno(DBdata, DBdataTran, DatiRigaOrdNoTrack.NumeroOrdine)
                        ' The order number is used as the internal lot number. A missing lot
                        ' header aborts with an error code, not an "at_" result.
                        If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoDaLottoInterno")

                        ' Recupero giacenza relativa alla riga lotto 
                        Dim DatiGiacRigaLotto As FunzioniControlloQualita.GiacenzaLotto = FunzCtrlGen.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, TestataLotto.Chiave, FaseGlobale.MagazzinoPrelievo)

                        ' CONTROLLO SU GIACENZA ESISTENTE E NON NEGATIVA
                        If DatiGiacRigaLotto.Chiave <= 0 Then Return "at_giacenzamagazzinoprelievo"
                        ' Zero stock passes; only a missing lot stock row or a negative available
                        ' quantity is rejected.
                        If DatiGiacRigaLotto.QuantitaDisponibile < 0 Then Return "at_giacenzamagazzinoprelievo"

                    Else
                        Dim GiacenzaProdotto As FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzMagaz.RecuperaGiacenzaProdotto(DBdata, DBdataTran, FaseGlobale.MagazzinoPrelievo, FaseGlobale.CodiceProdotto)
                        If (GiacenzaProdotto.Prodotto & "").Trim = "" Then Return "at_giacenzamagazzinoprelievo"
                        ' As with traced products, zero stock passes and only a missing or
                        ' negative stock record fails.
                        If GiacenzaProdotto.Quantita < 0 Then Return "at_giacenzamagazzinoprelievo"
                    End If
                End If

                '---------------------------------------------------------------------------------------------------'
                '- CONTROLLO DELLE QUANTITA' VERSATE DALLE FASI PRECEDENTI RISPETTO ALLA FASE CORRENTE            -'
                '---------------------------------------------------------------------------------------------------'

                Dim FaseOrd As Integer = 0

                ' variabili per gestione quantitativo totale versato fasi precedenti
                Dim TmpQuantitaVersataPrec As Decimal = 0.0

                ' quantità totale versata dalle fasi con la stessa sequenza della fase corrente
                Dim QtaTotVersFasiProd As Decimal = 0

                ' The early exit and the per-sequence reset both rely on the phases being returned
                ' in ascending Sequenza order.
                For Each TmpFase As FunzioniOrdiniProduzione.FasediProduzione In Me.RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, FaseGlobale.ChiaveOrdine)

                    ' superata la fase corrente esco mantenendo i dati dell'ultima fase precedente soggetta a rilevazione o con magazzino di versamento

                    If TmpFase.Sequenza > FaseGlobale.Sequenza Then
                        Exit For
                    End If

                    ' Only phases that are subject to recording or have an output warehouse count.
                    ' Phases that share a Sequenza run in parallel, so their output is added
                    ' together.
                    If (TmpFase.SoggettaRilevazione OrElse (TmpFase.MagazzinoVersamento & "").Trim <> "") AndAlso TmpFase.Sequenza < FaseGlobale.Sequenza Then

                        ' On each new earlier Sequenza the total restarts, so only the last
                        ' qualifying sequence before the current one is kept. For example, seq 10
                        ' outputs 80, then seq 20 outputs 30 and 40: the result is 70, not 150.
                        If FaseOrd <> TmpFase.Sequenza Then
                            ' prendo le qta di partenza considerando
                            FaseOrd = TmpFase.Sequenza
                            TmpQuantitaVersataPrec = TmpFase.QuantitaVersata
                        Else
                            TmpQuantitaVersataPrec += TmpFase.QuantitaVersata
                        End If
                    ElseIf (TmpFase.SoggettaRilevazione OrElse (TmpFase.MagazzinoVersamento & "").Trim <> "") AndAlso TmpFase.Sequenza = FaseGlobale.Sequenza Then

                        ' This total includes the current phase itself and any parallel phases
                        ' with the same Sequenza.
                        QtaTotVersFasiProd += TmpFase.QuantitaVersata

                    End If

                Next

                ' 1  - CONTROLLO SE E' PRESENTE ALMENO UNA FASE PRECEDENTE CHE HA VERSATO

                ' SE LA QTA VERSATA DELLE FASI PRECEDENTI E' MINORE O UGUALE A ZERO ESCO CON ERRORE
                If TmpQuantitaVersataPrec <= 0 Then Return "at_quantitaversataprecedente"

                ' 2 - CONTROLLO CHE LA QUANTITA' VERSATA DALLE FASI PRECEDENTI NON SIA INFERIORE A QUELLA VERSATA DALLA FASE CORRENTE

                If TmpQuantitaVersataPrec < QtaTotVersFasiProd Then Return "at_quantitaversataprecedente"

            End If
            DB.Close()
            Return ""
        Catch ex As Exception
            ' Every exception, including the lookup failures thrown above, is logged and reported
            ' as one generic error code.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPrelieviPerVersamento"
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function


#End Region

#Region "Inserimento versamento manuale"

    ''' <summary>
    ''' Funzione che inserisce un versamento manuale di una fase produttiva
    ''' </summary>
    ''' <param name="ListaParametri"></param>
    ''' <param name="KOrdine"></param>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="CodiceImpianto"></param>
    ''' <param name="LineaProduzione"></param>
    ''' <param name="DataOraInizioOrigine"></param>
    ''' <param name="DataOraFineOrigine"></param>
    ''' <param name="QuantitaTotDaDistribuire"></param>
    ''' <param name="QuantitaTotScartiDaDistribuire"></param>
    ''' <param name="QuantitaTotControllatiDaDistribuire"></param>
    ''' <param name="ListaPauseOrigine"></param>
    ''' <param name="NumeroDipendenti"></param>
    ''' <param name="Dipendenti"></param>
    ''' <param name="NumeroMacchine"></param>
    ''' <param name="DifettiOrigineDaInserire"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciVersamentoManualeProduzione(ListaParametri As Dictionary(Of String, String), KOrdine As Integer, CodiceProdotto As String, CodiceImpianto As String,
                                                         LineaProduzione As String, DataOraInizioOrigine As Date, DataOraFineOrigine As Date,
                                                         QuantitaTotDaDistribuire As Decimal, QuantitaTotScartiDaDistribuire As Decimal,
                                                         QuantitaTotControllatiDaDistribuire As Decimal, ListaPauseOrigine As ArrayList,
                                                         NumeroDipendenti As Decimal, Dipendenti As String, NumeroMacchine As Decimal,
                                                         DifettiOrigineDaInserire As ArrayList, ByRef ErroriConfermaVersamenti As String, Peso As Decimal) As Boolean
        ' Owns the connection and transaction: the overload does all the writes within them, so
        ' the whole output is committed or rolled back as one unit.
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DB.ConnectionString = Login.DBAziendaString

            ' Apertura connessione al DB
            DB.Open()

            'inizio transazione 
            DBTran = DB.BeginTransaction

            If Not InserisciVersamentoManualeProduzione(DB, DBTran, ListaParametri, KOrdine, CodiceProdotto, CodiceImpianto, LineaProduzione, DataOraInizioOrigine, DataOraFineOrigine, _
                                                        QuantitaTotDaDistribuire, QuantitaTotScartiDaDistribuire, QuantitaTotControllatiDaDistribuire, ListaPauseOrigine, _
                                                        NumeroDipendenti, Dipendenti, NumeroMacchine, DifettiOrigineDaInserire, ErroriConfermaVersamenti, Peso) Then
                ' A False result is turned into an exception so that rollback happens only in the
                ' Catch block.
                Throw New Exception("er_InserisciVersamentoManualeProduzione")
            End If

            'se arrivo qua commit!
            DBTran.Commit()

            DB.Close()

            Return True

        Catch ex As Exception
            ' DBTran is still Nothing if Open or BeginTransaction failed, so there is nothing to
            ' roll back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' The caller only receives False; details can come back through
            ' ErroriConfermaVersamenti filled by the overload.
            Return False
        Finally
            ' Runs on every path, so the connection is closed even after a rollback or a failed
            ' commit.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

#End Region

End Class
