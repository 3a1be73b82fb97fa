' Deletes or recalculates production hour records and the rows that depend on them, all inside
' database transactions. The public overloads without connection parameters open a transactional
' connection and a second read connection on the same company database. They delegate to the
' overloads that take connections, commit when those return True, and roll back otherwise. The
' connection-taking overloads first read the record, then remove or recompute its dependent data,
' and finally, on request, refresh progress of the program, phase and order. The CYVINOR variant
' also removes the phase and the order once nothing else references them, or else reprices the
' order's warehouse movements.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

#Region "Rilevazione ore CYVINOR"
    ''' <summary>
    ''' The caller owns both transactions and must roll them back when this returns False, because
    ''' the catch only logs.
    ''' </summary>
    Public Function EliminaRilevazioneOreCYVINOR(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer, ByVal AggiornaGiacenzaInOrdine As Boolean) As Boolean
        Try

            ' The record is read before it is deleted because its phase key, order key and
            ' quantity are still needed after the row is gone.
            Dim Rilevazione As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione)
            ' A key of zero or less means the record was not found.
            If Rilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & ChiaveRilevazione)

            ' The record must be deleted before the two lookups below; otherwise it would still be
            ' counted and the phase or order would never be seen as unused.
            If Not EliminaRilevazioneOre_Dati(DBdata, DBdataTran, ChiaveRilevazione) Then Throw New Exception("er_EliminaRilevazioneOre_Dati_" & ChiaveRilevazione)

            'qui recupero tutte le rilevazioni che hanno fatto uso della fase
            Dim ElencoRilevazioni As List(Of RilevazioneOre) = RecuperaRilevazioniDaChiaveFase(DBdata, DBdataTran, Rilevazione.ChiaveFase)
            If ElencoRilevazioni.Count < 0 Then Throw New Exception("er_RecuperaRilevazioniDaChiaveFase_" & Rilevazione.ChiaveFase)
            'se non ce ne sono piu allora elimino la fase di produzione
            If ElencoRilevazioni.Count = 0 Then
                ' The phase is removed only when no remaining hour record points to it.
                If Not EliminaFaseDiProduzione(dbDataRead, DBdata, DBdataTran, Rilevazione.ChiaveFase, False) Then Throw New Exception("er_EliminaFaseDiProduzione_" & Rilevazione.ChiaveFase)
            End If

            'qui recupero tutte le rilevazioni che hanno fatto uso della riga dell'ordine
            ElencoRilevazioni = RecuperaRilevazioniDaChiaveOrdine(DBdata, DBdataTran, Rilevazione.ChiaveOrdine)
            If ElencoRilevazioni.Count < 0 Then Throw New Exception("er_RecuperaRilevazioniDaChiaveRigaOrdine_" & Rilevazione.ChiaveOrdine)

            'se non ce ne sono piu prima di eliminare la riga dell'ordine devo modificare il prezzo di ogni movimento magazzino collegato alla riga
            'come media dei costi dei componenti che fanno uso del prodotto finito

            If ElencoRilevazioni.Count = 0 Then
                ' With no remaining records on the order, the whole production order goes, using
                ' the archive connection and transaction as well.
                If Not EliminaOrdineProduzione(dbDataRead, DBdata, DBdataTran, DBArchivio, DBArchivioTran, Rilevazione.ChiaveOrdine) Then Throw New Exception("er_EliminaRigaOrdineProduzione_" & Rilevazione.ChiaveOrdine)
            Else
                ' Other records still use the order, so instead of deleting it, the order's
                ' warehouse movements are repriced through each request linked to the order row.
                Dim FunzioniRichieste As New FunzioniRichieste(Login)
                Dim ArrayListRiferimentiRichiesta As ArrayList = FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, Rilevazione.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione)
                For Each Curr_RichiestaRigaOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ArrayListRiferimentiRichiesta
                    Dim Richiesta As FunzioniRichieste.Richiesta = FunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, Curr_RichiestaRigaOrdineLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ' A linked request that cannot be read aborts the whole operation rather than
                    ' being skipped.
                    If Richiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta_" & Curr_RichiestaRigaOrdineLegame.ChiaveRichiesta)
                    ' The quantity check also guards the division below against a zero divisor.
                    If Richiesta.ChiaveDettaglioRigaCommessa > 0 AndAlso Rilevazione.Quantita <> 0 Then
                        'se il componente è legato all'ordine di acquisto per fornire componenti e c'è un prezzo totale di componente allora modifico il prezzo del
                        'movimento di magazzino relativo al componente e quindi al lavoro
                        Dim PrezzoTotaleRilevazioni As Double = CalcolaPrezzoTotaleRilevazioniSuComponente(DBdata, DBdataTran, Richiesta.CodiceCommessa, Richiesta.ChiaveDettaglioRigaCommessa)
                        ' -1.0 is the error value returned by the price total calculation.
                        If PrezzoTotaleRilevazioni = -1.0 Then Throw New Exception("er_CalcolaPrezzoTotaleRilevazioniSuComponente_" & Richiesta.ChiaveDettaglioRigaCommessa)
                        ' Unit price is total over the record's quantity. For example, a total of
                        ' 120.0 and a quantity of 40 gives 3.0 per movement.
                        Dim PrezzoRilevazione As Double = PrezzoTotaleRilevazioni / Rilevazione.Quantita
                        Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                        Dim WhereLavoro As ArrayList = FunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveRigaOrdine(DBdata, DBdataTran, Rilevazione.ChiaveOrdine, Rilevazione.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione)
                        For Each Curr_MovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino In WhereLavoro
                            ' Every movement of the order gets the same price. When several
                            ' requests qualify, each pass overwrites the previous one, so the last
                            ' qualifying request's price is what remains.
                            If Not FunzioniMagazzino.ModificaPrezzoMovimentoMagazzino(DBdata, DBdataTran, Curr_MovimentoMagazzino.Chiave, PrezzoRilevazione) Then Throw New Exception("er_ModificaPrezzoMovimentoMagazzino_" & Curr_MovimentoMagazzino.Chiave)
                        Next
                    End If
                Next
            End If

            Return True

        Catch ex As Exception

            ' The error is logged with the current user and reported as False; no rollback happens
            ' here.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function
#End Region

    ''' <summary>
    ''' Runs the transactional delete on its own connections. DBData carries the transaction and
    ''' DBData1 is an independent connection passed as the read connection.
    ''' </summary>
    Public Function EliminaRilevazioneOre(ByVal ChiaveRilevazione As Integer, ByVal AggProgrammaProduzione As Boolean, ByVal AggFasediProduzione As Boolean, ByVal AggOrdine As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBData1 As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction is begun before the read connection is opened, so a failure opening
            ' DBData1 still reaches the rollback in the catch.
            DBDataTran = DBData.BeginTransaction

            DBData1.ConnectionString = Login.DBAziendaString
            DBData1.Open()

            ' The inner overload reports failure as False, so it is turned into an exception to
            ' reach the rollback.
            If Not EliminaRilevazioneOre(DBData1, DBData, DBDataTran, ChiaveRilevazione, AggProgrammaProduzione, AggFasediProduzione, AggOrdine) Then Throw New Exception("er_EliminaRilevazioneOre")

            DBDataTran.Commit()

            DBData.Close()
            DBData1.Close()

            Return True

        Catch ex As Exception

            ' DBDataTran is still Nothing when opening DBData failed before BeginTransaction, and
            ' there is then nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            ' A State of 0 is ConnectionState.Closed, so only connections still open are closed.
            ' After the explicit closes on the success path, both tests are false.
            If DBData.State <> 0 Then DBData.Close()
            If DBData1.State <> 0 Then DBData1.Close()

        End Try

    End Function
    ''' <summary>
    ''' Deletion order is production deposits, then the record row, then defects, pauses,
    ''' reservations and lot changes, and last the optional progress updates. Because the updates
    ''' run last, they are computed without this record.
    ''' </summary>
    Public Function EliminaRilevazioneOre(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer, ByVal AggProgrammaProduzione As Boolean, ByVal AggFasediProduzione As Boolean, ByVal AggOrdine As Boolean) As Boolean

        Try

            Dim Rilevazione As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione)

            If Rilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & ChiaveRilevazione)

            ' Deposits are removed before the record row, and any single failure aborts the whole
            ' deletion.
            For Each VersamentoProduzione As VersamentoProduzione In RecuperaVersamentiRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione)
                'se non si riesce a eliminare un versamento di produzione allora si deve dare errore altrimenti si lascerebbero dati sporchi
                If Not EliminaVersamentoProduzione(dbDataRead, DBdata, DBdataTran, VersamentoProduzione.Chiave, False, False, False) Then Throw New Exception("er_RecuperaVersamentiRilevazioneOre_" & VersamentoProduzione.Chiave)
            Next

            ' Unlike the CYVINOR variant, this path never deletes the phase or the order; it can
            ' only refresh their progress at the end.
            If Not EliminaRilevazioneOre_Dati(DBdata, DBdataTran, ChiaveRilevazione) Then Throw New Exception("er_EliminaRilevazioneOre_Dati_" & ChiaveRilevazione)

            'elimino se ci sono le rilevazioni dei difetti
            'non importa quello che si fa coi prodotti difettosi. Quindi quelli recuperati così come quelli non recuperati
            For Each Difettosita As Difettosita In RecuperaDifettositaRilevazione(DBdata, DBdataTran, ChiaveRilevazione)
                ' Defects are deleted whatever their recovered or unrecovered quantities are.
                If Not EliminaDifettosita(DBdata, DBdataTran, Difettosita.Chiave, False) Then Throw New Exception("er_EliminaDifettosita_" & Difettosita.Chiave)
            Next

            'elimino se ci sono le pause collegate alla rilevazione
            For Each Pausa As PausaRilevazioneOre In RecuperaPauseRilevazioniDaChiaveRilevazione(DBdata, DBdataTran, ChiaveRilevazione)
                If Not EliminaPausaRilevazioneOre(DBdata, DBdataTran, Pausa.Chiave) Then Throw New Exception("er_EliminaPausaRilevazioneOre_" & Pausa.Chiave)
            Next

            'se c'è il magazzino transito produzione allora bisogna verificare se ci sono o meno protocollizzazioni sospese o prenotazioni relative a questa rilevazione
            'eventualmente se ci sono prenotazioni allora devono essere eliminate prima di eliminare la rilevazione
            Dim MagazzinoTransitoProduzione As String = ""
            ' Appending "" turns a missing value into an empty string before Trim. Reservations
            ' are deleted only when the transit warehouse parameter exists and is not blank.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").Trim <> "" Then
                MagazzinoTransitoProduzione = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
                Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
                For Each Prenotazione As PrenotazioneRilevazione In RecuperaPrenotazioniRilevazione(DBdata, DBdataTran, ChiaveRilevazione, TipoPrenotazione.NonImpostato, 0)
                    'se non riesco a eliminare la prenotazione allora non posso proseguire
                    'vado in errore
                    If Not EliminaPrenotazioneRilevazione(DBdata, DBdataTran, Prenotazione.Chiave) Then Throw New Exception("er_EliminaPrenotazioneRilevazione_" & Prenotazione.Chiave)
                Next
            End If

            ' The table check uses the read connection; databases without this table skip the step
            ' instead of failing on a missing table.
            If Utility.DoesTableExists(dbDataRead, "galdanex_ordprz_rilottoc", False) Then
                'elimino la lista dei codici lotto cambiati su lavorazioni a fornitura
                For Each RilevazioneCambioLotto As FunzioniOrdiniProduzione.RilevazioneCambioLottoComponenteGALDANEX In RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre(DBdata, DBdataTran, Rilevazione.Chiave)
                    If Not EliminaRilevazioneCambioLottoComponenteGALDANEX(DBdata, DBdataTran, RilevazioneCambioLotto.Chiave) Then Throw New Exception("er_EliminaRilevazioneCambioLottoComponenteGALDANEX_" & RilevazioneCambioLotto.Chiave)
                Next
            End If

            ' Each flag triggers a recalculation that uses the keys captured from the record read
            ' before it was deleted.
            If AggProgrammaProduzione Then If Not AggiornaAvanzamentoProgrammaProduzione(DBdata, DBdataTran, Rilevazione.ChiaveProgramma) Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_" & Rilevazione.ChiaveProgramma)

            If AggFasediProduzione Then If Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, Rilevazione.ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_" & Rilevazione.ChiaveFase)

            If AggOrdine Then If Not AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, Rilevazione.ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_" & Rilevazione.ChiaveOrdine)

            Return True

        Catch ex As Exception

            ' Failures are logged and returned as False; the transaction is left for the caller to
            ' roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes the record row by key within the caller's transaction.
    ''' </summary>
    Private Function EliminaRilevazioneOre_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer) As Boolean

        Try

            Dim WhereCondition As New System.Collections.Specialized.StringCollection

            WhereCondition.Add("CHIAVE=" & ChiaveRilevazione)

            ' Anything other than exactly one affected row is a failure: zero means the row was
            ' not there, and more means the key matched several rows.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_ril", WhereCondition, True) <> 1 Then Throw New Exception("er_EliminaRilevazioneOre_Dati_" & ChiaveRilevazione)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


#Region "Modifica di una rilevazione ore"
    ''' <summary>
    ''' Same wrapper pattern as the delete: one transactional connection, one separate read
    ''' connection, commit only on True and roll back otherwise.
    ''' </summary>
    Public Function AggiornaRilevazioneOre(ByVal ChiaveRilevazione As Integer, ByVal AggProgrammaProduzione As Boolean, ByVal AggFasediProduzione As Boolean, ByVal AggOrdineProduzione As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBData1 As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            DBData1.ConnectionString = Login.DBAziendaString
            DBData1.Open()

            If Not AggiornaRilevazioneOre(DBData1, DBData, DBDataTran, ChiaveRilevazione, AggProgrammaProduzione, AggFasediProduzione, AggOrdineProduzione) Then Throw New Exception("er_AggiornaRilevazioneOre")

            DBDataTran.Commit()

            DBData.Close()
            DBData1.Close()

            Return True

        Catch ex As Exception

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBData.State <> 0 Then DBData.Close()
            If DBData1.State <> 0 Then DBData1.Close()

        End Try

    End Function
    ''' <summary>
    ''' Rebuilds the record's derived totals from its current pauses, defects and deposits, writes
    ''' them back, then optionally refreshes program, phase and order progress.
    ''' </summary>
    Public Function AggiornaRilevazioneOre(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer, ByVal AggProgrammaProduzione As Boolean, ByVal AggFasediProduzione As Boolean, ByVal AggOrdineProduzione As Boolean) As Boolean

        Try

            Dim Rilevazione As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione)

            If Rilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & ChiaveRilevazione)

            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The plant is read through the read connection; an empty plant code is treated as not
            ' found.
            Dim Impianto As FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(dbDataRead, Rilevazione.CentroDiLavoro)

            If (Impianto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & Rilevazione.CentroDiLavoro & "_" & Rilevazione.Chiave)

            'rileggo e ricalcolo la durata effettiva della rilevazione considerando il tempo dedicato a pause
            Dim TempoPauseProgrammate As Decimal = 0
            Dim TempoPauseNonProgrammate As Decimal = 0
            ' Pause reasons are loaded once and looked up by the pause's motivation code.
            Dim HashTableMotivazioni As SortedList = FunzioniAnagrafiche.RecuperaHashPauseProduzione(DBdata, DBdataTran)
            For Each PausaRilevazione As PausaRilevazioneOre In RecuperaPauseRilevazioniDaChiaveRilevazione(DBdata, DBdataTran, Rilevazione.Chiave)
                If HashTableMotivazioni.ContainsKey(PausaRilevazione.Motivazione) Then
                    ' Ordinaria pauses count as programmed and Straordinaria pauses as
                    ' unprogrammed. A known reason of any other type is not counted at all.
                    If HashTableMotivazioni(PausaRilevazione.Motivazione).TipoPausa = FunzioniAnagrafiche.TipoPausaProduzione.Ordinaria Then
                        TempoPauseProgrammate += PausaRilevazione.TotaleOre
                    ElseIf HashTableMotivazioni(PausaRilevazione.Motivazione).TipoPausa = FunzioniAnagrafiche.TipoPausaProduzione.Straordinaria Then
                        TempoPauseNonProgrammate += PausaRilevazione.TotaleOre
                    End If
                Else
                    'se la motivazione della pausa non è stata trovata comunque la conto
                    'come pausa non programmata
                    TempoPauseNonProgrammate += PausaRilevazione.TotaleOre
                End If
            Next

            'la differenza in ore
            Dim DurataEffettivaRilevazione As Decimal = 0
            ' A year of 1 means the end time is unset (DateTime.MinValue), so an open record keeps
            ' a duration of 0.
            If Utility.IsDate(Rilevazione.DataOraFine.ToString("yyyyMMdd")) AndAlso Rilevazione.DataOraFine.Year > 1 Then
                ' Only programmed pauses are subtracted. For example, 08:00 to 12:30 is 4.5 hours,
                ' and a 0.5 hour Ordinaria pause leaves 4.0, while Straordinaria time stays
                ' included.
                DurataEffettivaRilevazione = Rilevazione.DataOraFine.Subtract(Rilevazione.DataOraInizio).TotalHours
                DurataEffettivaRilevazione -= TempoPauseProgrammate
            End If

            'ricalcolo del costo degli operatori presenti sulla rilevazione
            Dim CostoOrarioManOpera As Decimal = 0
            ' The hourly labour cost is returned through the CostoOrarioManOpera argument, and a
            ' False result aborts.
            If Not CalcolaCostoOrarioManodoperaRilevazione(DBdata, DBdataTran, dbDataRead, Rilevazione.NumDipendenti, Rilevazione.CodiceDipendente, Impianto, CostoOrarioManOpera) Then Throw New Exception("er_CalcolaCostoOrarioManodoperaRilevazione_" & Rilevazione.Chiave)

            'ricalcola costi sulla base dei dati inseriti
            Dim Costo As Decimal = CalcolaCostiRilevazione(DurataEffettivaRilevazione, Impianto.CostoOrarioMacchina,
                                                         Rilevazione.NumeroMacchine, CostoOrarioManOpera, Rilevazione.NumDipendenti)
            ' -1 is the error value of the cost calculation.
            If Costo = -1D Then Throw New Exception("er_CalcolaCostiRilevazione_" & ChiaveRilevazione)

            'ricalcolo le quantità difettose, recuperate e non recuperabili
            Dim NumeroDifettosita As Decimal = 0
            Dim NumeroPezziRecuperati As Decimal = 0
            Dim NumeroPezziNonRecuperabili As Decimal = 0
            ' Defect, recovered and unrecoverable counts are summed over all defect rows of the
            ' record.
            For Each Difettosita As Difettosita In RecuperaDifettositaRilevazione(DBdata, DBdataTran, Rilevazione.Chiave)
                NumeroDifettosita += Difettosita.NumeroDifettosita
                NumeroPezziRecuperati += Difettosita.QtaRecuperata
                NumeroPezziNonRecuperabili += Difettosita.NumeroNonRecuperate
            Next

            'punto la quantita versata in produzione nel caso di avanzamento parziale
            'questi verranno versati in magazzino alla chiusura della rilevazione
            Dim QuantitaVersamento As Decimal = 0
            ' Both the deposited and the recovered quantity of each deposit count toward the
            ' total. For example, 10 plus 2 recovered gives 12.
            For Each VersamentoProduzione As VersamentoProduzione In RecuperaVersamentiRilevazioneOre(DBdata, DBdataTran, Rilevazione.Chiave)
                QuantitaVersamento += VersamentoProduzione.Quantita
                QuantitaVersamento += VersamentoProduzione.QuantitaRecuperata
            Next

            'in primis modifico la rilevazione ore
            'modifiche standard
            If Not ModificaRilevazioneOre_Dati(DBdata, DBdataTran, ChiaveRilevazione, Rilevazione.DataOraInizio, Rilevazione.DataOraFine, _
                                               DurataEffettivaRilevazione, Costo, Rilevazione.NumDipendenti, Rilevazione.CodiceDipendente, _
                                               NumeroDifettosita, NumeroPezziRecuperati, NumeroPezziNonRecuperabili, _
                                               TempoPauseProgrammate, TempoPauseNonProgrammate, Rilevazione.Quantita, _
                                               Rilevazione.QuantitaSpecifica, Rilevazione.QuantitaControllata, QuantitaVersamento, Rilevazione.Nota, Rilevazione.NumeroMacchine, Rilevazione.Peso, Impianto.CostoOrarioMacchina, CostoOrarioManOpera) Then Throw New Exception("er_ModificaRilevazioneOre_Dati")

            'se devo aggiornare l'avanzamento del programma allora recupero il programma coinvolto e ne aggiorno lo stato
            If AggProgrammaProduzione Then If Not AggiornaAvanzamentoProgrammaProduzione(DBdata, DBdataTran, Rilevazione.ChiaveProgramma) Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_" & Rilevazione.ChiaveProgramma)

            ' Phase progress is refreshed only after the record row has been rewritten, so it
            ' reads the new totals.
            If AggFasediProduzione Then If Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, Rilevazione.ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_" & Rilevazione.ChiaveFase)

            'infine aggiorno lo stato dell'ordine padre
            If AggOrdineProduzione Then If Not AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, Rilevazione.ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_" & Rilevazione.ChiaveOrdine)


            ' Reaching here means the rewrite and every requested progress update succeeded;
            ' committing is left to the caller.
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region


End Class
