Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Deletes the order and every dependent record inside the caller's transaction. It never
    ''' commits or rolls back. On the first failure it logs the error and returns False, and the
    ''' rows already deleted stay pending in DBdataTran. The caller must roll back both DBdataTran
    ''' and DBArchivioTran when False is returned.
    ''' </summary>
    Public Function EliminaOrdineProduzione(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Try

            '*****************************************************************************
            '*** si recupera l'ordine di produzione da cancellare
            '*****************************************************************************
            Dim OrdineProduzione As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the order was not found. The method stops before
            ' deleting anything.
            If OrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)
            End If

            '*****************************************************************************
            '*** si recuperano tutte le rilevazioni dell'ordine di produzione
            '*****************************************************************************
            Dim RilevazioniOre As List(Of RilevazioneOre) = RecuperaRilevazioniDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            ' Each loop below stops at the first child that fails to delete. The exception message
            ' carries that child's key.
            For Each RilevazioneOre In RilevazioniOre

                If Not EliminaRilevazioneOre(dbDataRead, DBdata, DBdataTran, RilevazioneOre.Chiave, False, False, False) Then
                    Throw New Exception("er_EliminaRilevazioneOre_" & RilevazioneOre.Chiave)
                End If

            Next

            '*****************************************************************************
            '*** si recupera il programma dell'ordine di produzione da cancellare
            '*****************************************************************************
            Dim ProgrammaProduzione As ProgrammaProduzione
            Dim ArrayListProgrammaProduzione As ArrayList = RecuperaProgrammaProduzioneDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each ProgrammaProduzione In ArrayListProgrammaProduzione

                If Not EliminaProgrammaProduzione(dbDataRead, DBdata, DBdataTran, ProgrammaProduzione.Chiave, False, False) Then
                    Throw New Exception("er_EliminaProgrammaProduzione_" & ProgrammaProduzione.Chiave)
                End If

            Next

            '*****************************************************************************
            '*** si recuperano tutte le fasi dell'ordine produzione da cancellare
            '*****************************************************************************
            Dim FasediProduzione As List(Of FasediProduzione) = RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each FaseProduzione In FasediProduzione

                If Not EliminaFaseDiProduzione(dbDataRead, DBdata, DBdataTran, FaseProduzione.Chiave, False) Then
                    Throw New Exception("er_EliminaFaseDiProduzione_" & FaseProduzione.Chiave)
                End If

            Next

            '*****************************************************************************
            '*** si recuperano tutti i componenti dell'ordine produzione da cancellare
            '*****************************************************************************
            Dim Distinta As DistintaOrdine
            Dim ArrayListDistinta As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each Distinta In ArrayListDistinta

                If Not EliminaComponenteDistitaOrdineProduzione(dbDataRead, DBdata, DBdataTran, Distinta.Chiave) Then
                    Throw New Exception("er_EliminaComponenteDistitaOrdineProduzione_" & Distinta.Chiave)
                End If

            Next

            '*****************************************************************************
            '*** si recuperano tutte le note dell'ordine produzione da cancellare
            '*****************************************************************************
            Dim NoteRigheOrdine As FunzioniCommenti.Nota
            Dim ArrayListNoteRigheOrdine As ArrayList = RecuperaNoteRigaOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each NoteRigheOrdine In ArrayListNoteRigheOrdine

                If Not EliminaNotaRigaOrdine(DBdata, DBdataTran, NoteRigheOrdine.Chiave) Then
                    Throw New Exception("er_EliminaNotaRigaOrdine_" & NoteRigheOrdine.Chiave)
                End If

            Next

            '*****************************************************************************
            '*** si recuperano tutti gli allegati dell'ordine produzione da cancellare
            '*****************************************************************************
            Dim Allegato As AllegatoOrdine
            Dim ArrayListAllegati As ArrayList = RecuperaAllegati(DBdata, DBdataTran, ChiaveOrdine)
            For Each Allegato In ArrayListAllegati

                ' Attachments also touch the archive database, under the separate DBArchivioTran
                ' that the caller owns.
                If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.Chiave) Then
                    Throw New Exception("er_EliminaAllegato_" & Allegato.Chiave)
                End If

            Next

            '*****************************************************************************
            '*** si recuperano tutti gli imballi dell'ordine produzione da cancellare
            '*****************************************************************************
            Dim Imballo As ImballoOrdine
            Dim ArrayListImballi As ArrayList = RecuperaImballiOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each Imballo In ArrayListImballi

                If Not EliminaComponenteImballoOrdine(DBdata, DBdataTran, Imballo.Chiave) Then
                    Throw New Exception("er_EliminaComponenteImballoOrdine_" & Imballo.Chiave)
                End If

            Next

            '*****************************************************************************
            '*** si cancellano i  mancanti legati all'ordie di produzione
            '*****************************************************************************
            Dim FunzioniLogistica As New FunzioniLogistica(Login)
            ' Missing-item entries are removed by order type and order key.
            If Not FunzioniLogistica.EliminaListaMancantiOrdine(DBdata, DBdataTran, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione, 0, OrdineProduzione.Chiave) Then
                Throw New Exception("er_EliminaListaMancantiOrdine_" & OrdineProduzione.Chiave)
            End If

            '*****************************************************************************
            '*** si recupera e cancella la combinazione presse stampi mescole
            '*****************************************************************************
            Dim CombinazionePresseStampiMescole As CombinazionePresseStampiMescoleSuOrdine = RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            ' A key of zero or less means no combination exists, which is not an error.
            If CombinazionePresseStampiMescole.Chiave > 0 Then

                If Not EliminaCombinazionePresseStampiMescoleSuOrdine(DBdata, DBdataTran, CombinazionePresseStampiMescole.Chiave) Then
                    Throw New Exception("er_EliminaCombinazionePresseStampiMescoleSuOrdine_" & CombinazionePresseStampiMescole.Chiave)
                End If

            End If

            '*****************************************************************************
            '*** si recupera e cancella la referenza su riga
            '*****************************************************************************
            Dim ReferenzaRiga As ReferenzaRiga = RecuperaReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine)
            ' A key of zero or less means no reference exists, which is not an error.
            If ReferenzaRiga.Chiave > 0 Then

                ' Unlike every other step, this call is not given DBdata or DBdataTran.
                If Not EliminaReferenzaRiga(ReferenzaRiga.Chiave) Then
                    Throw New Exception("er_EliminaReferenzaRiga_" & ReferenzaRiga.Chiave)
                End If

            End If

            '*****************************************************************************
            '*** se l'ordine di produzione è legato a richieste dall'interno, si rimuovono i legami delle righe di richiesta con quella righa di ordine
            '*****************************************************************************
            Dim FunzioniRichieste_RILEGAME As New FunzioniRichieste(Login)

            ' The links found here tie internal requests to this order. Only the links are
            ' removed, not the requests.
            Dim ArrayListRichiesteRigheOrdiniLegame As ArrayList = FunzioniRichieste_RILEGAME.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione)
            For Each RichiestaRigaOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ArrayListRichiesteRigheOrdiniLegame

                If Not FunzioniRichieste_RILEGAME.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta, RichiestaRigaOrdineLegame.ChiaveRigaOrdine, RichiestaRigaOrdineLegame.ChiaveOrdine, RichiestaRigaOrdineLegame.TipoOrdine, RichiestaRigaOrdineLegame.Competenza, True) Then
                    Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RichiestaRigaOrdineLegame.ChiaveRichiesta)
                End If

            Next

            '*****************************************************************************
            '*** si rimuove in giacenze la somma delle quantita inviate in c/lavorazione e non ancora arrivate
            '*** senza aggiornare il relativo ordine conto lavorazione
            '*****************************************************************************
            Dim Funzionimagazzino As New FunzioniMagazzino(Login)

            ' This is the quantity still out for processing, taken from the order read at the
            ' start. For example, 100 ordered, 60 delivered and 5 not recovered gives 35, which is
            ' removed below as -35.
            Dim QuantitaInLavorazione As Decimal = OrdineProduzione.Quantita - OrdineProduzione.QuantitaVersata - OrdineProduzione.QuantitaNonRecuperata

            ' The quantity is multiplied by -1 so that the in-process stock goes down. The date is
            ' today's date in yyyyMMdd form.
            If Not Funzionimagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, OrdineProduzione.Magazzino, OrdineProduzione.CodiceProdotto, QuantitaInLavorazione * -1, FunzioniMagazzino.TipologiaGiacenza.InLavorazione, False, Now.ToString("yyyyMMdd")) Then
                Throw New Exception("er_AggiornaGiacenzaProdotto_" & OrdineProduzione.CodiceProdotto)
            End If

            '*****************************************************************************
            '*** Rimuovo eventuali riferimenti di origine lotti da questo ordine produzione
            '*****************************************************************************
            Dim FunzControlloQualita As New FunzioniControlloQualita(Login)

            ' Removes only the lot-origin references of the internal production type for this
            ' order.
            If Not FunzControlloQualita.RimuoviRiferimentiOrigineLotto(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ProduzioneInterna, OrdineProduzione.Chiave, 0) Then
                Throw New Exception("er_RimuoviRiferimentiOrigineLotto_" & OrdineProduzione.Chiave)
            End If

            '*****************************************************************************
            '*** si cancella l'ordine di produzione da elenco ordini da inviare
            '*****************************************************************************
            If Not EliminaOrdinePrzDaCodaInvio(DBdata, DBdataTran, ChiaveOrdine) Then
                Throw New Exception("er_EliminaOrdinePrzDaCodaInvio_" & ChiaveOrdine)
            End If

            '*****************************************************************************
            '*** si cancellano tutti i parametri aggiuntivi legati all'ordine di produzione
            '*****************************************************************************
            Dim FunzioniParametriAggiuntivi As New FunzioniParametriAggiuntivi(Login)
            ' Removes the extra parameters stored under this order key in dt_ordprz_pa.
            If Not FunzioniParametriAggiuntivi.EliminaParametriAgg(DBdata, DBdataTran, "dt_ordprz_pa", FunzioniParametriAggiuntivi.keyType.peChiave, ChiaveOrdine, 1) Then
                Throw New Exception("er_EliminaParamAggOrdineProdz_" & ChiaveOrdine)
            End If

            '*****************************************************************************
            '*** Si cancella il record dell'ordine di produzione
            '*****************************************************************************
            Dim Condizione As New Collections.Specialized.StringCollection
            ' ChiaveOrdine is an Integer, so the condition is always a plain number.
            Condizione.Add("CHIAVE=" & ChiaveOrdine)

            ' The order row is deleted last, after every record that refers to it, so no dependent
            ' rows point at a missing order.
            Dim RisRIGAORDINE As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz", Condizione, True)
            ' Exactly one row must be deleted. Zero rows means the order vanished during the run,
            ' and the whole operation aborts.
            If RisRIGAORDINE <> 1 Then
                Throw New Exception("er_DeleteRecord_ChiaveOrdine_" & ChiaveOrdine)
            End If

            Return True

        Catch Err As Exception

            ' Only logs the error. The rollback is left to whoever owns the transaction.
            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the reopen. It commits only when the inner
    ''' reopen returns True and otherwise rolls everything back.
    ''' </summary>
    Public Function RiapriOrdineProduzione(ByVal ChiaveOrdine As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            '*****************************************************************************
            '*** si imposta la stringa di connessione
            '*****************************************************************************
            DBdata.ConnectionString = Login.DBAziendaString

            '*****************************************************************************
            '*** si apre la connessione
            '*****************************************************************************
            DBdata.Open()

            '*****************************************************************************
            '*** si apre la transazione
            '*****************************************************************************
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload reports failure with False instead of throwing. Raising here is
            ' what reaches the rollback in the Catch.
            If Not RiapriOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine) Then
                Throw New Exception("er_RiapriOrdineProduzione")
            End If

            '*****************************************************************************
            '*** si chiude la transazione
            '*****************************************************************************
            DBdataTran.Commit()

            '*****************************************************************************
            '*** si chiude la connessione
            '*****************************************************************************
            DBdata.Close()

            Return True

        Catch Err As Exception

            ' DBdataTran is still Nothing when Open or BeginTransaction failed. In that case there
            ' is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            ' Closes the connection on every path. After a successful Close the state is already
            ' Closed, so it is not closed twice.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Reopens the order, its phases, programs, components, packaging and finished quality checks
    ''' in the caller's transaction. On any failure it logs the error and returns False without
    ''' rolling back.
    ''' </summary>
    Public Function RiapriOrdineProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Try

            '*****************************************************************************
            '*** si recupera l'ordine di produzione da riaprire
            '*****************************************************************************
            Dim OrdineProduzione As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the order was not found, and nothing is changed.
            If OrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If

            '*****************************************************************************
            '*** si imposta la riga ordine di produzione in inserimento
            '*****************************************************************************
            Dim SQLString As String

            SQLString = "UPDATE dt_ordprz"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            ' The order goes back to state V and is no longer marked as settled.
            SQLString &= " STATOORDINE='" & "V" & "',"
            SQLString &= " SALDARIGAORDINE='false'"
            SQLString &= " WHERE CHIAVE=" & ChiaveOrdine

            ' The command must be given DBdataTran. A command on a connection with an open
            ' transaction fails to execute without it.
            Dim MyCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC binds parameters by position, not by name. These two must be added in the same
            ' order as the ? marks for PWUTENTE and PWPROGRAMMA.
            MyCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            MyCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)

            Dim myRIS As Integer = MyCommand.ExecuteNonQuery
            ' Exactly one order row must be updated.
            If myRIS <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_Dati")
            End If

            '*****************************************************************************
            '*** Aggiorno lo stato fase  e lo stato programma per tutte le fasi collegate all'ordine di produzione
            '*****************************************************************************
            Dim Condizione As New Collections.Specialized.StringCollection
            ' The same condition selects both the phases and the programs of this order.
            Condizione.Add("CHIAVEORDINE=" & ChiaveOrdine)

            Dim varRis As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_fasi", "V", "STATOFASE", Condizione)
            ' Zero updated rows is accepted, for example for an order with no phases. Only a
            ' negative result counts as a failure.
            If varRis < 0 Then
                Throw New Exception("er_dt_ordiniproduzione_fasi")
            End If

            varRis = Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_prog", "V", "STATOPROGRAMMA", Condizione)
            If varRis < 0 Then
                Throw New Exception("er_dt_ordiniproduzione_programma")
            End If

            '*****************************************************************************
            '*** INIZIO MODIFICA 16.02.2018
            '*** 
            '*** Tutte le FASI relative a questo Ordine di Produzione, devono essere considerate come 
            '*** se dovessero partire da adesso, ossia al posto delle date relative alla pianificazione,
            '*** devono prevedere le date relative da adesso.
            '*** Ad esempio : se ho una fase con data DALLA prevista al 16.02.2018 e una data AL prevista
            '*** al 16.03.2018, questa fase,riaprendo l'ordine, dovrà avere DATA DALLA 16.02.2018 e
            '*** DATA AL 16.03.2018.
            '*** Da notare che questo problema si verifica solo sulle FASI FINITE. Infatti se analizziamo una 
            '*** FASE NON FINITA in questa situazione, ci ritroviamo una fase parzialmente avanzata 
            '*** (regola di avanzamento fase).
            '*** L'AVANZAMENTO FASE prevede che la FASE SUCCESSIVA NASCA con DATA DALLA = data quantità prodotta
            '*** della fase corrente e DATA AL = data inizio produzione prevista + durata pianificazione.
            '*** La fase corrente avrà Data Al = ultima data quantità prodotta
            '*** Indipendentemente da tutto questo, se l'ordine di produzione viene RICONFERMATO, il
            '*** contenuto di ciascuna FASE viene RIPIANIFICATA in base alla capacità residua, quindi
            '*** come se tutto dovesse diventare attivo da adesso.
            '*** 
            '*** Pertanto, si tratta solamente di AGGIORNARE tutte le date come
            '*** se dovessero diventare ATTIVE IN QUESTO MOMENTO.
            '*****************************************************************************

            '*****************************************************************************
            '*** si recuperano tutti i componenti dell'ordine produzione da riaprire
            '*****************************************************************************
            Dim Distinta As DistintaOrdine
            ' Components and packaging are reopened here, before the phases.
            Dim ArrayListDistinta As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each Distinta In ArrayListDistinta

                If Not RiapriComponenteDistintaOrdineProduzione(DBdata, DBdataTran, Distinta) Then
                    Throw New Exception("er_RiapriComponenteDistintaOrdineProduzione")
                End If

            Next

            '*****************************************************************************
            '*** si recuperano tutti gli imballi dell'ordine produzione da riaprire
            '*****************************************************************************
            Dim Imballo As ImballoOrdine
            Dim ArrayListImballi As ArrayList = RecuperaImballiOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each Imballo In ArrayListImballi

                If Not RiapriComponenteImballoOrdine(DBdata, DBdataTran, Imballo) Then
                    Throw New Exception("er_RiapriComponenteImballoOrdine")
                End If

            Next

            '*****************************************************************************
            '*** si recuperano tutte le fasi di produzione associate a questo ordine e le 
            '*** si riapre focalizzando l'attenzione alle relative date di pianificazione
            '*****************************************************************************
            Dim FasediProduzione As List(Of FasediProduzione) = RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, OrdineProduzione.Chiave)
            For Each FaseProduzione In FasediProduzione

                '*****************************************************************************
                '*** riapre il controllo qualità legato alla fase di produzione
                '*****************************************************************************

                Dim FunzControlloQualita As New FunzioniControlloQualita(Login)
                Dim ControlloQualitaLotto As FunzioniControlloQualita.ControlloQualitaLotti = FunzControlloQualita.RecuperaControlloQualitaLottoSuFaseProduzione(DBdata, DBdataTran, FaseProduzione)
                If ControlloQualitaLotto.Chiave > 0 Then
                    ' Only finished quality checks are set back to C. Checks in any other state
                    ' are left as they are.
                    If ControlloQualitaLotto.StatoControllo = FunzioniControlloQualita.StatoControlloQualitaLotti.Finito Then
                        Dim Condizione_CQ As New Collections.Specialized.StringCollection
                        Condizione_CQ.Add("CHIAVE=" & ControlloQualitaLotto.Chiave)

                        Dim varRis_CQ As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_co", "C", "STATOCONTROLLO", Condizione_CQ)
                        ' Here exactly one row must change, unlike the phase and program updates,
                        ' which accept any count of zero or more.
                        If varRis_CQ <> 1 Then
                            Throw New Exception("er_STATOCONTROLLO")
                        End If
                    End If
                End If

                '*****************************************************************************
                '*** si applica le logica di sistema - se possibile
                '*****************************************************************************

                '*****************************************************************************
                '*** Verifica del caso AVANZATA. L'avanzamento fase prevede l'installazione
                '*** di una fase successiva che rappresenterebbe la residua da produrre.
                '*** L'unico caso è per una FASE FINITA - in questo caso é POSSIBILE la 
                '*** sistemazione delle date_, tramite l'individuazione del CARICO_PROD_PREVISTO
                '*****************************************************************************

                '*****************************************************************************
                '*** NON esiste un PROGRAMMA DI PRODUZIONE in quanto la fase é stata chiusa
                '*****************************************************************************
                Dim ArrayListProgrammaProduzione As ArrayList = RecuperaProgrammaProduzioneDaChiaveFase(DBdata, DBdataTran, FaseProduzione.Chiave)
                ' A phase with no production program was closed. Its planned load is recalculated
                ' from the phase quantity and its planned start and end dates.
                If ArrayListProgrammaProduzione.Count = 0 Then

                    '*****************************************************************************
                    '*** Logica di Chiusura Fase
                    '*** è richiesto il ricalcolo delle date di carico 
                    '*** riferire alla logica x CHIUDI FASE
                    '*** la funzione che effettua il controllo e gestisce la logica
                    '*****************************************************************************
                    If Not RicalcolaCaricoProduzionePrevistoFase(DBdata, DBdataTran, FaseProduzione.Chiave, FaseProduzione.Quantita, FaseProduzione.DataInizioProgr, FaseProduzione.DataFineProgr) Then
                        Throw New Exception("er_RicalcolaCaricoProduzionePrevistoFase")
                    End If

                Else

                    '*****************************************************************************
                    '*** Logica di RIAPERTURA ORDINE DI PRODUZIONE
                    '*** è richiesto il ricalcolo delle date del carico PREVISTO
                    '*** con la FASE chiusa, tramite la relativa logica di chiusura
                    '*** è probabile che sia SOFFERTA ed il DNA FONDAMENTALE DELLA LOGICA SOPRA é:
                    '*** prendi le ultime date di produzione ed impostalo
                    '*****************************************************************************

                    Dim ProgrammaProduzione As ProgrammaProduzione

                    ' Each program linked to the phase is updated on its own, because the programs
                    ' are independent of each other.
                    For Each ProgrammaProduzione In ArrayListProgrammaProduzione

                        ' This inner Try stops a failing program from aborting the reopen. The
                        ' error is only logged with the program key, the loop goes on, and the
                        ' method can still return True, so the caller commits the rest of the
                        ' reopen.
                        Try

                            If Not AggiornaAvanzProdCarichiProdProgr(DBdata, DBdataTran, ProgrammaProduzione) Then
                                Throw New Exception("er_AggiornaAvanzProdCarichiProdProgr")
                            End If

                        Catch ex As Exception

                            ' The entry carries the program key, because the exception itself is
                            ' not logged.
                            Utility.LogRecord("er_AggAvanzProdCarichiProdProgr", "er_RiapriOrdineProduzione_er_AggiornaAvanzProdCarichiProdProgr_PR_" & ProgrammaProduzione.Chiave)

                        End Try

                    Next ' Loop su tutti programmi di produzione perché i PP  INDIPENDENTI cui è legata la fase CHIUSA

                End If

            Next

            '*****************************************************************************
            '*** FINE MODIFICA 16.02.2018
            '*****************************************************************************

            Return True

        Catch Err As Exception

            ' Only logs the error. The rollback is left to the caller.
            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and transaction and passes UsaNumOrdComeNumLotto through to the
    ''' overload that takes a connection. It commits only when that overload returns True.
    ''' </summary>
    Public Function ConfermaOrdineProduzione(ByVal ChiaveOrdine As Integer, ByVal UsaNumOrdComeNumLotto As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            '*****************************************************************************
            '*** si imposta la stringa di connessione
            '*****************************************************************************
            DBdata.ConnectionString = Login.DBAziendaString

            '*****************************************************************************
            '*** si apre la connessione
            '*****************************************************************************
            DBdata.Open()

            '*****************************************************************************
            '*** si apre la transazione
            '*****************************************************************************
            DBdataTran = DBdata.BeginTransaction()

            ' The overload reports failure with False. Raising here is what reaches the rollback
            ' with the order key in the message.
            If Not ConfermaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, UsaNumOrdComeNumLotto) Then
                Throw New Exception("er_ConfermaOrdineProduzione_" & ChiaveOrdine)
            End If

            '*****************************************************************************
            '*** si chiude la transazione
            '*****************************************************************************
            DBdataTran.Commit()

            '*****************************************************************************
            '*** si chiude la connessione
            '*****************************************************************************
            DBdata.Close()

            Return True

        Catch Err As Exception

            ' DBdataTran is still Nothing when Open or BeginTransaction failed. In that case there
            ' is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            ' Closes the connection on every path, including after a failed commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

End Class
