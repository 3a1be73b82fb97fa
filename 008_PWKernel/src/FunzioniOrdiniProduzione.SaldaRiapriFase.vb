Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniOrdiniProduzione

#Region "Fasi Prodcuzione"
    ''' <summary>
    ''' Saldo fase di produzione
    ''' </summary>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaFaseProduzione(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer, ByVal AggOrdineProd As Boolean) As Boolean
        ' Runs inside the caller's transaction and never commits or rolls back itself. Any failed
        ' step throws, is logged in the Catch and turns into False, so the caller must roll back
        ' to undo the steps already written.
        Try
            'recupero la fase di produzione
            Dim FaseDiProduzione As FasediProduzione
            'cerco di recuperare la fase di produzione, quella da notificare attivamente
            FaseDiProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
            'verifichiamo che la fase sia effettivamente recuperata
            If FaseDiProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)
            End If

            'recupero l'anagrafica di produzione fase per determinare se NoMovmaga = On
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim RecuperaFaseProd As FunzioniAnagrafiche.AnagraficaFasediProduzione
            ' The registry is read on dbDataRead, outside the transaction, while every write goes
            ' through DBdata and DBdataTran.
            RecuperaFaseProd = FunzioneAnagrafiche.RecuperaAnagraficaFasediProduzione(dbDataRead, FaseDiProduzione.CodiceFase)
            ' An empty Codice means the phase registry record is missing. NoMovMaga and
            ' isStampaggio, used below, come from this record.
            If (RecuperaFaseProd.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & FaseDiProduzione.CodiceFase)
            End If

            ' Progress is recomputed before the phase is flagged closed and before any stock
            ' posting.
            If AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ChiaveFase) = False Then
                Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_" & ChiaveFase)
            End If

            'QUI E SARA POSSIBILE INSERIRE LA LOGICA INSERIMENTO DEI MOVIMENTI PRODUZIONE

            'cerco le distinte dell'ordine e le salvo in una collezione
            If RecuperaFaseProd.NoMovMaga = False Then
                'distinta ordine (la riga successiva è inserita per test delle guide per scarico comp)
                '(opsis: non è giusto questo  senza controllare se NoMovmaga è attivo faccio moviento e se la fase prec. è sosp al sal fine ciclo della prec lo faceva partire)
                If ChiaveFase = RecuperaPrimaFasediProdSoggettaARilevazioni(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine).Chiave Then
                    ' This branch runs only for the order's first phase subject to detection. It
                    ' posts every component row whose FaseProduzioneAssociata is empty, then all
                    ' packaging components. Rows tied to a specific phase are left for that
                    ' phase's own closure.
                    Dim collDistinteOrdine As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, "")
                    Dim DistintaOrdine As DistintaOrdine
                    For Each DistintaOrdine In collDistinteOrdine
                        'verifico che il componente legato alla fase sia lui stesso, e non una sua distinta
                        If DistintaOrdine.FaseProduzioneAssociata = "" Then
                            'se il componente blocca la saldo altrimenti non posso
                            If SaldaComponenteDistintaOrdineProduzione(dbDataRead, DBdata, DBdataTran, DistintaOrdine) = False Then
                                'qui terminare l'inserimento
                                Throw New Exception("er_SaldaComponenteDistintaOrdineProduzione")
                            End If
                        End If
                    Next

                    '& scarico i comp. associati all'Imballo:24/07/2009
                    Dim collImballoOrdine As ArrayList = RecuperaImballiOrdine(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, "")
                    Dim ImballoOrdine As ImballoOrdine
                    For Each ImballoOrdine In collImballoOrdine
                        '& x  ogni imballo => se il componente blocca la saldo altrimenti non posso
                        If SaldaComponenteImballoOrdine(DBdata, DBdataTran, ImballoOrdine) = False Then
                            'qui terminare l'inserimento
                            Throw New Exception("er_SaldaComponenteImballoOrdine")
                        End If
                    Next
                Else
                    ' Any other phase posts only the component rows whose FaseProduzioneAssociata
                    ' equals this phase's code. Rows with an empty association are posted only
                    ' when the first detected phase is closed.
                    Dim collDistinteOrdine As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, "")
                    Dim DistintaOrdine As DistintaOrdine
                    For Each DistintaOrdine In collDistinteOrdine
                        'verifico che il componente legato alla fase sia lui stesso, e non una sua distinta
                        If DistintaOrdine.FaseProduzioneAssociata = FaseDiProduzione.CodiceFase Then
                            'se il componente blocca la saldo altrimenti non posso
                            If SaldaComponenteDistintaOrdineProduzione(dbDataRead, DBdata, DBdataTran, DistintaOrdine) = False Then
                                'qui terminare l'inserimento
                                Throw New Exception("er_SaldaComponenteDistintaOrdineProduzione")
                            End If
                        End If
                    Next

                End If
            End If
            '*********************************write_dt_ordprz_fasi ***********************************************
            Dim collToFlag As New Specialized.StringCollection
            collToFlag.Add("CHIAVE=" & ChiaveFase)
            ' Exactly one phase row must be flagged "F". Zero or several updated rows abort the
            ' closure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_fasi", "F", "STATOFASE", collToFlag) <> 1 Then
                Throw New Exception("er_dt_ordiniproduzione_fasi")
            End If

            collToFlag = New Specialized.StringCollection
            collToFlag.Add("CHIAVEFASE=" & ChiaveFase)
            ' Only a negative result is an error here. A phase with no programme rows updates zero
            ' rows and still closes.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_prog", "F", "STATOPROGRAMMA", collToFlag) < 0 Then
                Throw New Exception("er_dt_ordiniproduzione_fasi")
            End If


            '*********************************elimino carico previsto ***********************************************

            If EliminaCaricoProduzionePrevistoProgrFaseProd(DBdata, DBdataTran, ChiaveFase) = False Then
                Throw New Exception("er_EliminaCaricoProduzionePrevistoProgrFaseProd")
            End If

            '*********************************inserisce manu  punt  attrez da effettuare ***********************************************
            If RecuperaFaseProd.isStampaggio Then

                Dim Stampo As FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine
                Stampo = RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine)

                ' A moulding phase needs a press, mould and compound combination on the order.
                ' Without one the closure fails rather than skipping maintenance.
                If Stampo.Chiave <= 0 Then
                    Throw New Exception("er_CombinazionePresseStampiMescoleSuOrdine")
                End If

                Dim FunzioneAttrezzature As New FunzioniAttrezzature(Login)
                Dim RecuperaAttrLM As FunzioniAttrezzature.Attrezzatura
                RecuperaAttrLM = FunzioneAttrezzature.RecuperaAttrezzatura(DBdata, DBdataTran, Stampo.Stampo)
                ' An empty CodiceProdotto means the mould tooling record was not found.
                If (RecuperaAttrLM.CodiceProdotto & "").Trim = "" Then
                    Throw New Exception("er_RecuperaAttrezzatura")
                End If

                'recupero la lista punt programmati per la selezione attrezzo
                Dim collPiano As ArrayList = FunzioneAttrezzature.RecuperaListaPianiContrManutenAttrezzatura(DBdata, DBdataTran, RecuperaAttrLM.CodiceProdotto)
                For Each Piano As FunzioniAttrezzature.PianoContrManutenAttrezzatura In collPiano
                    ' Only plans of the end-of-use cycle create work when a moulding phase closes.
                    If Piano.TipoCicloControllo = FunzioniAttrezzature.TipoCicloContrManutenAttrezzatura.FineUtilizzo Then
                        Dim collManu As ArrayList = FunzioneAttrezzature.RecuperaListaContrManutenDaEffettuareDaChiavePiano(DBdata, DBdataTran, Piano.Chiave)
                        ' A new maintenance task is added only when the plan has none still
                        ' pending. Closing further phases therefore does not stack duplicate tasks
                        ' for the same plan.
                        If collManu.Count = 0 Then
                            Dim ImpostaBloccoLavoroAttrezzatura As Boolean = False
                            If Piano.ImpostaBloccoUtil = FunzioniAttrezzature.ImpostaBloccoUtilizzoAttrezzatura.BloccaUtilizzo Then
                                ImpostaBloccoLavoroAttrezzatura = True
                            End If
                            ' The task is dated today in yyyyMMdd form, eight digits of year,
                            ' month and day. A returned key of zero or less counts as a failed
                            ' insert.
                            Dim ChiaveInserwa As Integer = FunzioneAttrezzature.InserisciContrManutenDaEffettuare(DBdata, DBdataTran, Piano.Chiave, Piano.CodiceProdotto, Piano.TipoControllo, Piano.Descrizione, Now.ToString("yyyyMMdd"), "", Piano.ImpostaStatoAttrezzo, ImpostaBloccoLavoroAttrezzatura, False, 0)
                            If ChiaveInserwa <= 0 Then
                                Throw New Exception("er_InserisciContrManutenDaEffettuare")
                            End If
                        End If
                    End If
                Next

            End If

            '********************************* chiude controllo qualità lotto  ***********************************************
            Dim funzioneCQ As New FunzioniControlloQualita(Login)
            Dim ControlloQualita As FunzioniControlloQualita.ControlloQualitaLotti
            ControlloQualita = funzioneCQ.RecuperaControlloQualitaLottoSuFaseProduzione(DBdata, DBdataTran, FaseDiProduzione)
            If ControlloQualita.Chiave > 0 Then
                ' A lot quality control that is already Finito is not touched again. Otherwise
                ' exactly one row must move to "F".
                If ControlloQualita.StatoControllo <> FunzioniControlloQualita.StatoControlloQualitaLotti.Finito Then
                    collToFlag = New Specialized.StringCollection
                    collToFlag.Add("CHIAVE=" & ControlloQualita.Chiave)
                    If Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_co", "F", "STATOCONTROLLO", collToFlag) <> 1 Then
                        Throw New Exception("er_STATOCONTROLLO")
                    End If
                End If


            End If


            '*********************************write_dt_ordprod ***********************************************
            'Qui se richiesto qui aggiorno lo stato dell'ordine di produzione  riescono le quantità prodotto e vuoto convenzionale dalle quantità 
            'dichiarate su tutte le fasi (scartate o prodotto al momento)
            If AggOrdineProd Then
                If AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, False) = False Then
                    Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
                End If
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Riapertura magari estemporanea di una fase di produzione
    ''' </summary>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriFaseProduzione(ByVal ChiaveFase As Integer) As Boolean
        ' Two connections are opened. DBdata carries the transaction for all writes, and
        ' dbDataRead serves reads outside it.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' A False result from the inner reopen is turned into an exception, so it reaches the
            ' same rollback path as a thrown error.
            If Not RiapriFaseProduzione(dbDataRead, DBdata, DBdataTran, ChiaveFase) Then
                Throw New Exception("er_RiapriFaseProduzione")
            End If

            ' The commit is reached only when the reopen and every later phase it reopened all
            ' succeeded.
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when opening the connection or starting the transaction
            ' failed, so there is nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The connections are closed here on the failure path. On success they are already
            ' closed.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If dbDataRead.State <> ConnectionState.Closed Then
                dbDataRead.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' riapro fase di produzione magari estemporaneamente
    ''' </summary>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriFaseProduzione(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As Boolean
        ' This mirrors SaldaFaseProduzione but runs in reverse. The phase and its programme rows
        ' go back to "V", stock postings are reversed, quality control is reopened, and later
        ' phases follow. Like the closure, it leaves commit and rollback to the caller.
        Try
            'recupero la fase di produzione
            Dim FaseDiProduzione As FasediProduzione
            'cerco di recuperare la fase di produzione, quella da notificare attivamente
            FaseDiProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
            'verifichiamo che la fase sia effettivamente recuperata
            If FaseDiProduzione.Chiave <= 0 Then
                Throw New Exception("er_FaseProdOrigine")
            End If


            'recupero l'anagrafica di produzione fase per determinare se NoMovmaga = On
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim RecuperaFaseProd As FunzioniAnagrafiche.AnagraficaFasediProduzione
            RecuperaFaseProd = FunzioneAnagrafiche.RecuperaAnagraficaFasediProduzione(dbDataRead, FaseDiProduzione.CodiceFase)
            If (RecuperaFaseProd.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & FaseDiProduzione.CodiceFase)
            End If


            'QUI E SARA POSSIBILE INSERIRE LA LOGICA INSERIMENTO DEI MOVIMENTI PRODUZIONE

            If AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ChiaveFase) = False Then
                Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
            End If

            '*********************************write_dt_ordprz_fasi ***********************************************
            Dim collToFlag As New Specialized.StringCollection
            collToFlag.Add("CHIAVE=" & ChiaveFase)
            ' Exactly one phase row must be reset to "V". For the programme rows, zero updated
            ' rows is accepted.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_fasi", "V", "STATOFASE", collToFlag) <> 1 Then
                Throw New Exception("er_dt_ordiniproduzione_fasi")
            End If

            collToFlag = New Specialized.StringCollection
            collToFlag.Add("CHIAVEFASE=" & ChiaveFase)

            'questa dovrà essere sempre valorizzata

            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_prog", "V", "STATOPROGRAMMA", collToFlag) < 0 Then
                Throw New Exception("er_dt_ordiniproduzione_programma")
            End If


            ' Stock is reversed only for the first detected phase. Here every component row of the
            ' order is passed to RiapriComponenteDistintaOrdineProduzione, with no filter on
            ' FaseProduzioneAssociata, followed by every packaging row.
            If RecuperaFaseProd.NoMovMaga = False Then
                'AL RIAPRI DI UNA FASE RIATTIVO LE DISTINTE DI FASE E RECUPERO DA MAGARZINO
                If ChiaveFase = RecuperaPrimaFasediProdSoggettaARilevazioni(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine).Chiave Then
                    'solo x la prima fase va revesciato il saldo della distinta e degli imballi (tento per il riapri)
                    Dim collDistinteOrdine As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, "")
                    Dim DistintaOrdine As DistintaOrdine
                    For Each DistintaOrdine In collDistinteOrdine
                        'qui cerco di movimentare la distinta associata ad una fase solo se la fase è la fase della riga
                        'se il componente blocca la saldo altrimenti non posso

                        If RiapriComponenteDistintaOrdineProduzione(DBdata, DBdataTran, DistintaOrdine) = False Then
                            'qui terminare l'inserimento
                            Throw New Exception("er_RiapriComponenteDistintaOrdineProduzione")
                        End If
                    Next

                    '& qui carico i comp. associati all'Imballo:24/07/2009
                    Dim collImballoOrdine As ArrayList = RecuperaImballiOrdine(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, "")
                    Dim ImballoOrdine As ImballoOrdine
                    For Each ImballoOrdine In collImballoOrdine
                        'qui cerco di movimentare il componente imballo ( è sempre della fase associata)
                        If RiapriComponenteImballoOrdine(DBdata, DBdataTran, ImballoOrdine) = False Then
                            Throw New Exception("er_RiapriComponenteImballoOrdine")
                        End If
                    Next
                End If
            End If


            '********************************* riapre controllo qualità lotto  ***********************************************
            Dim funzioneCQ As New FunzioniControlloQualita(Login)
            Dim ControlloQualita As FunzioniControlloQualita.ControlloQualitaLotti
            ControlloQualita = funzioneCQ.RecuperaControlloQualitaLottoSuFaseProduzione(DBdata, DBdataTran, FaseDiProduzione)
            If ControlloQualita.Chiave > 0 Then
                ' Only a quality control in state Finito is moved back to "C". Any other state is
                ' left as it is.
                If ControlloQualita.StatoControllo = FunzioniControlloQualita.StatoControlloQualitaLotti.Finito Then
                    collToFlag = New Specialized.StringCollection
                    collToFlag.Add("CHIAVE=" & ControlloQualita.Chiave)
                    If Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_co", "C", "STATOCONTROLLO", collToFlag) <> 1 Then
                        Throw New Exception("er_STATOCONTROLLO")
                    End If
                End If


            End If

            'qui si controlla se esiste un programma di produzione collegato alla fase : a noi serve solo il fatto che questo programma
            'possa essere modificato altrimenti non e simodificabile, SE NO PER FORZA SE ESISTE E STATO CREATO CON LO SCHEDULINE
            Dim collProgrammaproduzione As ArrayList = RecuperaProgrammaProduzioneDaChiaveFase(DBdata, DBdataTran, FaseDiProduzione.Chiave)
            ' With no production programme linked to the phase, the planned load is rebuilt from
            ' the phase quantity and its planned start and end dates. What was already produced is
            ' taken into account when rebuilding it.
            If collProgrammaproduzione.Count = 0 Then
                'qui rilancio la proc di generazione dei carichi previsti, viene rivalutato quanto prodotto per cui lo stesso carico non genera nuovi imp di ripiano ma un 
                'carico per la quantità prevista ancora da liberare
                If RicalcolaCaricoProduzionePrevistoFase(DBdata, DBdataTran, ChiaveFase, FaseDiProduzione.Quantita, FaseDiProduzione.DataInizioProgr, FaseDiProduzione.DataFineProgr) = False Then
                    Throw New Exception("er_RicalcolaCaricoProduzionePrevistoFase")
                End If
            Else
                ' Each linked programme is updated on its own. A failure is only logged and
                ' skipped, so one bad programme does not stop the reopen.
                For Each ProgrammaProduzione As ProgrammaProduzione In collProgrammaproduzione
                    Try

                        If AggiornaAvanzProdCarichiProdProgr(DBdata, DBdataTran, ProgrammaProduzione) = False Then
                            Throw New Exception("er_AggiornaAvanzProdCarichiProdProgr")
                        End If

                    Catch ex As Exception
                        Utility.LogRecord("er_AggAvanzProdCarichiProdProgr", "er_RiapriFaseProduzione_er_AggiornaAvanzProdCarichiProdProgr_PR_" & ProgrammaProduzione.Chiave, LogLevel.LOG, "PWNET")
                    End Try
                Next
            End If

            ' Unlike the closure, the reopen always updates order progress.
            If AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, False) = False Then
                Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
            End If


            'recupero la fase di produzione successiva
            Dim FasediProduzioneSuccessiva As FasediProduzione = RecuperaFasidiProduzioneSuccessiva(DBdata, DBdataTran, FaseDiProduzione.ChiaveOrdine, FaseDiProduzione.Sequenza)
            If FasediProduzioneSuccessiva.Chiave > 0 Then
                'verifichiamo che la fase sia effettivamente recuperata
                If Not RiapriFaseProduzione(dbDataRead, DBdata, DBdataTran, FasediProduzioneSuccessiva.Chiave) Then
                    Throw New Exception("er_RiapriFaseProduzione_" & FasediProduzioneSuccessiva.Chiave)
                End If
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    '********START WS ********
    ''' <summary>
    ''' Riempie la struttura delle fasi di produzione previste
    ''' </summary>
    ''' <param name="RigheDati">Collection contenente i dati recuperati da DB</param>
    ''' <returns>Istanza di tipo FasediProduzionePrevista</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaFasediProduzionePrevista(ByVal RigheDati As Collections.Generic.IEnumerator(Of System.Data.DataRow)) As FasediProduzionePrevista
        ' Reads RigheDati.Current, so the caller must already have called MoveNext. A missing
        ' column, or a value that cannot be converted, is logged and the result is Nothing.
        Try
            Dim FasediProduzionePrevista As New FasediProduzionePrevista
            FasediProduzionePrevista.Chiave = RigheDati.Current("CHIAVE")
            FasediProduzionePrevista.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            FasediProduzionePrevista.CodiceFase = RigheDati.Current("CODICEFASE")
            FasediProduzionePrevista.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            FasediProduzionePrevista.UnitaMisura = RigheDati.Current("UM")
            FasediProduzionePrevista.Quantita = RigheDati.Current("QUANTITA")
            FasediProduzionePrevista.CentroDiLavoro = RigheDati.Current("CENTRODILAVORO")
            FasediProduzionePrevista.TempoAttrezzaggio = RigheDati.Current("TEMPOATTREZZAGGIO")
            FasediProduzionePrevista.TempoManodopera = RigheDati.Current("TEMPOMANODOPERA")
            FasediProduzionePrevista.NumeroAddetti = RigheDati.Current("NUMEROADDETTI")
            FasediProduzionePrevista.TempoMacchina = RigheDati.Current("TEMPOMACCHINA")
            FasediProduzionePrevista.NumeroMacchine = RigheDati.Current("NUMEROMACCHINE")
            FasediProduzionePrevista.TempoSovrapposizione = RigheDati.Current("TEMPOSOVRAPPOSIZIONE")

            FasediProduzionePrevista.OperazioneEsterna = False
            ' A null or blank OPERAZIONEESTERNA leaves the field False. Boolean.Parse accepts only
            ' "True" or "False", ignoring case and surrounding spaces. Any other text, such as
            ' "1", throws, and the whole structure comes back as Nothing.
            If (RigheDati.Current("OPERAZIONEESTERNA") & "").trim <> "" Then
                FasediProduzionePrevista.OperazioneEsterna = Boolean.Parse(RigheDati.Current("OPERAZIONEESTERNA"))
            End If

            FasediProduzionePrevista.CodiceAttrezzo = RigheDati.Current("CODICEATTREZZO")
            FasediProduzionePrevista.DataInizio = RigheDati.Current("DATAINIZIO")
            FasediProduzionePrevista.DataFine = RigheDati.Current("DATAFINE")
            FasediProduzionePrevista.Sequenza = RigheDati.Current("SEQUENZA")
            FasediProduzionePrevista.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            FasediProduzionePrevista.Reparto = RigheDati.Current("REPARTO")
            FasediProduzionePrevista.TempoManodoperaUnitario = RigheDati.Current("TEMPOMANODOPERAUNITARIO")
            FasediProduzionePrevista.TempoMacchinaUnitario = RigheDati.Current("TEMPOMACCHINAUNITARIO")
            'restituisce la fase di produzione
            Return FasediProduzionePrevista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera una fase di produzione con i soli dati delle fasi previste
    ''' </summary>
    ''' <param name="Chiave">Chiave fase di produzione da recuperare</param>
    ''' <returns>Istanza di tipo FasediProduzionePrevista</returns>
    ''' <remarks></remarks>
    Public Function RecuperaFasediProduzionePrevista(ByVal Chiave As Integer) As FasediProduzionePrevista
        ' This overload owns its connection. It opens the connection, reads through the
        ' transaction-less overload and closes it in every case.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim FasediProduzionePrevista As FasediProduzionePrevista = RecuperaFasediProduzionePrevista(DBdata, Chiave)
            DBdata.Close()
            Return FasediProduzionePrevista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera una fase di produzione con i soli dati delle fasi previste
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Chiave">Chiave fase di produzione prevista da recuperare</param>
    ''' <returns>Istanza di tipo FasediProduzionePrevista</returns>
    ''' <remarks></remarks>
    Public Function RecuperaFasediProduzionePrevista(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As FasediProduzionePrevista
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaFasediProduzionePrevista(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una fase di produzione con i soli dati delle fasi previste
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>  
    ''' <param name="DBdataTran">Eventuale transazione aperta</param>
    ''' <param name="Chiave">Chiave fase di produzione prevista da recuperare</param>
    ''' <returns>Istanza di tipo FasediProduzionePrevista</returns>
    ''' <remarks></remarks>
    Public Function RecuperaFasediProduzionePrevista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As FasediProduzionePrevista
        Try
            Dim FasediProduzionePrevista As New FasediProduzionePrevista
            ' Rows are limited to the logged-in company, so a key belonging to another company
            ' finds nothing.
            Dim Sql As String = "SELECT * FROM dt_ordprz_fspv WHERE DITTA=? AND CHIAVE=?"
            Dim cmdDati As OdbcCommand = Nothing
            ' When the connection has an open transaction, the command must be enlisted in it.
            ' Otherwise the ODBC provider refuses to run the command.
            If DBdataTran IsNot Nothing Then
                cmdDati = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                cmdDati = New OdbcCommand(Sql, DBdata)
            End If
            cmdDati.Parameters.AddWithValue("@DITTA", Login.Azienda)
            cmdDati.Parameters.AddWithValue("@CHIAVE", Chiave)
            Dim dtDati As New OdbcDataAdapter(cmdDati)
            Dim TabDati As New DataTable
            dtDati.Fill(TabDati)
            Dim RigheDati As Collections.Generic.IEnumerator(Of System.Data.DataRow) = TabDati.Rows.GetEnumerator
            ' When several rows match, the last one wins. When none match, the empty instance
            ' created above is returned rather than Nothing, so callers have to check its key.
            While RigheDati.MoveNext
                FasediProduzionePrevista = RiempiStrutturaFasediProduzionePrevista(RigheDati)
            End While
            'restituisce la fase di produzione prevista
            Return FasediProduzionePrevista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le fasi di produzione previste associate ad un ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <returns>Un array di fasi trovate</returns>
    ''' <remarks></remarks>
    Public Function RecuperaFasidiProduzionePrevisteDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The call passes Nothing as the transaction, so the query runs on the freshly opened
            ' connection alone.
            Dim collOrdini As ArrayList = RecuperaFasidiProduzionePrevisteDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
            DBdata.Close()
            Return collOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera tutte le fasi di produzione previste associate ad un ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <returns>Un array di fasi trovate</returns>
    ''' <remarks></remarks>
    Public Function RecuperaFasidiProduzionePrevisteDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaFasidiProduzionePrevisteDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
