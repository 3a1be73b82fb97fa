' Keeps production programme rows in dt_ordprz_prog up to date: changing their plant, deleting
' them, recomputing their progress from time recordings, closing and reopening them, reordering
' them and forcing their hours. Several methods come in pairs: the overload taking only a key
' opens a connection from Login.DBAziendaString, starts a transaction, calls the overload taking a
' connection and transaction, and commits or rolls back by its Boolean result. Inner overloads
' throw an error-code string, log it with Utility.LogRecord and return False, so every caller must
' test the result and roll back itself. Closing and reopening first recompute progress, then
' overwrite STATOPROGRAMMA.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class FunzioniOrdiniProduzione

#Region "Programma Produzione"

    ''' <summary>
    ''' Loads the programme first so a missing key fails before any write, stores the new plant,
    ''' then recalculates the programme's production load inside the same transaction so both
    ''' changes commit or roll back together.
    ''' </summary>
    Public Function ModificaImpiantoProgrammaProduzione(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal Impianto As String) As Boolean
        Try
            Dim ProgProdVdr As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma)
            If ProgProdVdr.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")

            Dim UpdateString As String = "UPDATE dt_ordprz_prog"
            UpdateString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            UpdateString &= " PWUTENTE=?,"
            UpdateString &= " PWPROGRAMMA=?,"
            ' A null plant becomes an empty string and is trimmed before ValidateString, and the
            ' result is embedded in quotes as a text literal; only the user and program name go as
            ' parameters.
            UpdateString &= " IMPIANTO='" & Utility.ValidateString((If(Impianto, "")).Trim, MatchType.Generic_SQL_Text) & "'"
            UpdateString &= " WHERE CHIAVE=" & ChiaveProgramma
            Dim UpdateCommand As New OdbcCommand(UpdateString, DBdata, DBdataTran)
            ' ODBC binds parameters by position, not by name, so these two AddWithValue calls must
            ' stay in the same order as the two ? markers in the SET clause.
            UpdateCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            UpdateCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change; zero rows, a key that vanished since the read, or
            ' several rows both count as failure.
            If UpdateCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_Dati")

            'CARICO PROD PROGR
            If Not RicalcolaCaricoProduzioneProgramma(DBdata, DBdataTran, ProgProdVdr, "") Then Throw New Exception("er_RicalcolaCaricoProduzioneProgramma")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections to the same database: DBAzienda carries the transaction for every
    ''' write, while DbDataRead has no transaction and is handed to the inner overload, which passes
    ''' it only to AggiornaAvanzamentoOrdineProduzione. Finally closes whichever connection is still
    ''' open on every path.
    ''' </summary>
    Public Function EliminaProgrammaProduzione(ByVal ChiaveProgramma As Integer, ByVal AggFase As Boolean, ByVal AggOrdine As Boolean) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim TrAzienda As OdbcTransaction = Nothing
        Dim DbDataRead As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TrAzienda = DBAzienda.BeginTransaction()
            DbDataRead.ConnectionString = Login.DBAziendaString
            DbDataRead.Open()
            If Not EliminaProgrammaProduzione(DbDataRead, DBAzienda, TrAzienda, ChiaveProgramma, AggFase, AggOrdine) Then Throw New Exception("er_EliminaProgrammaProduzione")
            TrAzienda.Commit()
            DBAzienda.Close()
            DbDataRead.Close()
            Return True
        Catch ex As Exception
            If TrAzienda IsNot Nothing Then TrAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DbDataRead.State <> ConnectionState.Closed Then DbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the programme row and its load rows, then optionally re-plans the phase and
    ''' refreshes the order, and last removes a queued automatic order. Because the queued-order
    ''' check runs after the deletes, a failure there relies on the caller's rollback to undo them.
    ''' </summary>
    Public Function EliminaProgrammaProduzione(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal AggFase As Boolean, ByVal AggOrdine As Boolean) As Boolean
        Try
            Dim ProgProdVdr As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma)
            If ProgProdVdr.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")

            'VERIFICO LA PRESENZA DI RILEVAZIONI col Programma Produzione
            Dim RilevazioneVdr As ArrayList = RecuperaRilevazioniDaChiaveProgramma(DBdata, DBdataTran, ProgProdVdr.Chiave)
            ' Nothing from the lookup is a read failure, kept apart from an empty list; any
            ' recording at all blocks deletion, and both error codes carry the programme key.
            If RilevazioneVdr Is Nothing Then Throw New Exception("er_RecuperaRilevazioniDaChiaveProgramma_" & ProgProdVdr.Chiave)
            If RilevazioneVdr.Count > 0 Then Throw New Exception("er_PresentiRilevazioni_" & ProgProdVdr.Chiave)

            'ELIMINO IL Programma Produzione
            Dim WhereString As New System.Collections.Specialized.StringCollection()
            WhereString.Add("CHIAVE=" & ChiaveProgramma)
            ' DeleteRecord must report exactly one deleted row, otherwise the whole deletion
            ' fails.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prog", WhereString) <> 1 Then Throw New Exception("er_EliminaProgrammaProduzione")

            If Not EliminaCaricoProduzioneDaProgramma(DBdata, DBdataTran, ProgProdVdr.Chiave) Then Throw New Exception("er_EliminaCaricoProduzioneDaProgramma")

            'AGGIORNO LA FASE
            If AggFase Then
                'CANCELLO IL CARICO
                If Not EliminaCaricoProduzionePrevistoFase(DBdata, DBdataTran, ProgProdVdr.ChiaveFase) Then Throw New Exception("er_EliminaCaricoProduzionePrevistoFase")

                'AGGIORNO L'AVANZAMENTO DELLA FASE
                If Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ProgProdVdr.ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")

                'AGGIORNO IL CARICO DELLA RIASEGNA RIMASTA
                Dim FasediProduzioneVdr As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ProgProdVdr.ChiaveFase)
                If FasediProduzioneVdr.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")
                ' Only internal phases with a planned work centre get their planned load rebuilt.
                ' Remaining quantity is the phase quantity minus the larger of programmed and
                ' produced: with 100, 60 programmed and 40 produced it is 40; with 60 programmed
                ' and 70 produced it is 30; at zero or below nothing is recalculated.
                If FasediProduzioneVdr.OperazioneEsterna = False AndAlso (If(FasediProduzioneVdr.CentroDiLavoroPrevisto, "")).Trim <> "" Then
                    ' The phase was read after AggiornaAvanzamentoFaseDiProduzione and
                    ' EliminaCaricoProduzionePrevistoFase ran, so these quantities are the ones
                    ' stored by that update.
                    Dim Quantita As Decimal = FasediProduzioneVdr.Quantita
                    If FasediProduzioneVdr.QuantitaProgrammata > FasediProduzioneVdr.QuantitaProdotta Then
                        Quantita = Quantita - FasediProduzioneVdr.QuantitaProgrammata
                    Else
                        Quantita = Quantita - FasediProduzioneVdr.QuantitaProdotta
                    End If
                    If Quantita > 0 Then
                        If Not RicalcolaCaricoProduzionePrevistoFase(DBdata, DBdataTran, FasediProduzioneVdr, Quantita, FasediProduzioneVdr.DataInizioProgr, FasediProduzioneVdr.DataFineProgr) Then Throw New Exception("er_RicalcolaCaricoProduzionePrevistoFase")
                    End If
                End If
            End If

            'AGGORNA L'AVANZ.PRODOT. DELL'ORDINE DI PRODUZIONE
            If AggOrdine Then
                If Not AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, ProgProdVdr.ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
            End If

            'GESTIONE ORDINE AUTOMATICO
            Dim FunAnag As New FunzioniAnagrafiche(Login)
            ' A KPrgPrz above zero means an automatic queued order is tied to this programme key;
            ' it is removed unless its production state is Avviato, in which case the whole
            ' deletion fails.
            Dim OrdInCodaVdr As FunzioniAnagrafiche.OrdInCoda = FunAnag.RecuperaOrdInCoda(DBdata, DBdataTran, ProgProdVdr.Chiave)
            If OrdInCodaVdr.KPrgPrz > 0 Then
                'Solo se la produzione non è ancora iniziata
                If OrdInCodaVdr.ProdState <> FunzioniAnagrafiche.StatoProduzione.Avviato Then
                    If Not FunAnag.EliminaOrdInCoda(DBdata, DBdataTran, OrdInCodaVdr.KPrgPrz) Then Throw New Exception("er_EliminaOrdInCoda_" & OrdInCodaVdr.KPrgPrz)
                Else
                    Throw New Exception("er_ProduzioneAutomaticaGiaIniziata_" & OrdInCodaVdr.KPrgPrz)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AggiornaAvanzamentoProgrammaProduzione(ByVal ChiaveProgramma As Integer) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim TrAzienda As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TrAzienda = DBAzienda.BeginTransaction()
            If Not AggiornaAvanzamentoProgrammaProduzione(DBAzienda, TrAzienda, ChiaveProgramma) Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione")
            TrAzienda.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            If TrAzienda IsNot Nothing Then TrAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the programme's totals and state from all its recordings and writes them back in
    ''' one UPDATE. If the recordings lookup returns Nothing, the For Each throws and the method
    ''' returns False.
    ''' </summary>
    Public Function AggiornaAvanzamentoProgrammaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As Boolean
        Try
            Dim ProgProdVdr As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma)
            If ProgProdVdr.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")

            Dim QuantitaProdotta As Decimal = 0
            Dim QuantitaControllata As Decimal = 0
            Dim QuantitaScartata As Decimal = 0
            Dim QuantitaRecuperata As Decimal = 0
            Dim QuantitaNonRecuperata As Decimal = 0
            Dim QuantitaVersata As Decimal = 0
            Dim TotaleOre As Decimal = 0
            Dim TotOrePausaOr As Decimal = 0
            Dim TotOrePausaSt As Decimal = 0
            ' The state starts at Confermato and leaves it at most once during the loop; after
            ' that, recordings are still summed but no longer inspected.
            Dim StatoProgramma As FunzioniOrdiniProduzione.StatoOrdineProduzione = StatoOrdineProduzione.Confermato
            Dim RilevazioneVdr As FunzioniOrdiniProduzione.RilevazioneOre
            Dim PausaRlvVdr As FunzioniOrdiniProduzione.PausaRilevazioneOre
            Dim RilevazioneColl As ArrayList = RecuperaRilevazioniDaChiaveProgramma(DBdata, DBdataTran, ChiaveProgramma)
            Dim PausaRlvColl As ArrayList
            'SOMMO TUTTE LE ORE RILEVATE
            For Each RilevazioneVdr In RilevazioneColl
                QuantitaProdotta = QuantitaProdotta + RilevazioneVdr.Quantita
                QuantitaControllata = QuantitaControllata + RilevazioneVdr.QuantitaControllata
                QuantitaScartata = QuantitaScartata + RilevazioneVdr.TotaleDifettosita
                ' Recovered quantity is defects minus the unrecovered ones: a recording with 5
                ' defects and 2 not recovered adds 5 scrapped, 3 recovered and 2 not recovered.
                QuantitaRecuperata = QuantitaRecuperata + (RilevazioneVdr.TotaleDifettosita - RilevazioneVdr.TotaleNonRecuperati)
                QuantitaNonRecuperata = QuantitaNonRecuperata + RilevazioneVdr.TotaleNonRecuperati
                QuantitaVersata = QuantitaVersata + RilevazioneVdr.QuantitaVersata
                TotaleOre += RilevazioneVdr.TotaleOre
                TotOrePausaOr += RilevazioneVdr.TotOrePausaOr
                TotOrePausaSt += RilevazioneVdr.TotOrePausaSt

                ' An end date whose day, month and year are all 1 is the default DateTime date and
                ' marks an open pause or an open recording; time of day is ignored.
                If StatoProgramma = StatoOrdineProduzione.Confermato Then
                    'ARRIVATO QUI VE ESSERE CONFERMATO, SE C'è UNA RILEVAZIONE SENZA FINE E CON UNA PAUSA DI MANUTENZIONE ALLORA è FERMO
                    PausaRlvColl = RecuperaPauseRilevazioniDaChiaveRilevazione(DBdata, DBdataTran, RilevazioneVdr.Chiave)
                    ' An open pause on a recording gives Pausa and wins over that same recording
                    ' being open; across recordings the first one that trips either test decides
                    ' the state.
                    For Each PausaRlvVdr In PausaRlvColl
                        If PausaRlvVdr.DataOraFine.Day = 1 AndAlso PausaRlvVdr.DataOraFine.Month = 1 AndAlso PausaRlvVdr.DataOraFine.Year = 1 Then
                            StatoProgramma = FunzioniOrdiniProduzione.StatoOrdineProduzione.Pausa
                            Exit For
                        End If
                    Next
                    If StatoProgramma = StatoOrdineProduzione.Confermato Then
                        If RilevazioneVdr.DataOraFine.Day = 1 AndAlso RilevazioneVdr.DataOraFine.Month = 1 AndAlso RilevazioneVdr.DataOraFine.Year = 1 Then StatoProgramma = FunzioniOrdiniProduzione.StatoOrdineProduzione.Incorso
                    End If
                End If
            Next

            'AGGIORNA GLI AVANZAMENTI DEI CARICHI DI PRODUZIONE
            Try
                ' A failure while updating the load progress is caught here and logged to file
                ' only, so the programme totals are still written.
                If Not AggiornaAvanzProdCarichiProdProgr(DBdata, DBdataTran, ProgProdVdr) Then Throw New Exception("er_AggiornaAvanzProdCarichiProdProgr")
            Catch ex As Exception
                Utility.LogRecord("er_AggAvanzProdCarichiProdProgr", "er_AggiornaAvanzamentoProgrammaProduzione_er_AggiornaAvanzProdCarichiProdProgr_PR_" & ProgProdVdr.Chiave, LogLevel.FileOnly, "PWNET")
            End Try

            'RECUPERO L'IMPIANTO DI PRODUZIONE (SE NECESSARIO)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ImpiantoProduzionePrg As FunzioniAnagrafiche.ImpiantoProduzione = Nothing
            ' The plant is loaded only when the programme names one; a named plant that cannot be
            ' found aborts the recompute.
            If (If(ProgProdVdr.Impianto, "")).Trim <> "" Then
                ImpiantoProduzionePrg = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBdata, DBdataTran, (If(ProgProdVdr.Impianto, "")).Trim)
                If (If(ImpiantoProduzionePrg.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & (If(ProgProdVdr.Impianto, "")).Trim)
            End If

            'NEL CASO IL PROGRAMMA PRODUZIONE SIA STATO CONFERMATO ALLORA CONTROLLO LE QUANTITA E OPTO PER UNO STATO, ALTRIMENTI INPRODUZIONE
            If StatoProgramma = StatoOrdineProduzione.Confermato Then
                ' Example with planned quantity 100: produced 100, versed 98, not recovered 2
                ' gives 100 = 100 and 100 >= 100, so FinitoConfermato; versed 90 instead gives 92,
                ' so InProduzione; produced 0 leaves Confermato.
                If QuantitaProdotta >= ProgProdVdr.Quantita Then
                    ' A zero-quantity programme on a plant with a positive versing tolerance stays
                    ' InProduzione while produced exceeds versed plus not recovered. A
                    ' zero-quantity programme with no recordings passes 0 = 0 and 0 >= 0 below and
                    ' becomes FinitoConfermato.
                    If ProgProdVdr.Quantita = 0 AndAlso (If(ImpiantoProduzionePrg.Codice, "")).Trim <> "" AndAlso ImpiantoProduzionePrg.TolleranzaQuantitaVersamento > 0 AndAlso QuantitaProdotta > (QuantitaVersata + QuantitaNonRecuperata) Then
                        StatoProgramma = StatoOrdineProduzione.InProduzione
                    Else
                        If QuantitaProdotta = QuantitaVersata + QuantitaNonRecuperata AndAlso QuantitaVersata + QuantitaNonRecuperata >= ProgProdVdr.Quantita Then
                            StatoProgramma = StatoOrdineProduzione.FinitoConfermato
                        Else
                            StatoProgramma = StatoOrdineProduzione.InProduzione
                        End If
                    End If
                Else
                    If QuantitaProdotta > 0 Then StatoProgramma = StatoOrdineProduzione.InProduzione
                End If
            End If

            ' Hours set by hand on the programme (OREFORZATE) stay as they were set instead of the recordings' sum.
            If ProgProdVdr.OreForzate Then TotaleOre = ProgProdVdr.TotaleOre : TotOrePausaOr = ProgProdVdr.TotOrePausaOr : TotOrePausaSt = ProgProdVdr.TotOrePausaSt
            ' The forced-hours flag is passed through so this write keeps it as it was.
            If Not AggiornaAvanzamentoProgrammaProduzione_Dati(DBdata, DBdataTran, ChiaveProgramma, QuantitaProdotta, QuantitaControllata, QuantitaScartata, QuantitaRecuperata, QuantitaNonRecuperata, QuantitaVersata, TotaleOre, TotOrePausaOr, TotOrePausaSt, StatoProgramma, ProgProdVdr.OreForzate) Then Throw New Exception("et_AggiornaAvanzamentoProgrammaProduzione_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes all totals, the state and the forced-hours flag in one UPDATE of the row with the
    ''' given key; OreForzate defaults to False, so a caller that omits it clears the flag.
    ''' </summary>
    Private Function AggiornaAvanzamentoProgrammaProduzione_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal QuantitaProdotta As Decimal, ByVal QuantitaControllata As Decimal, ByVal QuantitaScartata As Decimal, ByVal QuantitaRecuperata As Decimal, ByVal QuantitaNonRecuperata As Decimal, ByVal QuantitaVersata As Decimal, ByVal TotaleOre As Decimal, ByVal TotOrePausaOr As Decimal, ByVal TotOrePausaSt As Decimal, ByVal StatoProgramma As StatoOrdineProduzione, Optional ByVal OreForzate As Boolean = False) As Boolean
        Try
            Dim UpdateString As String = "UPDATE dt_ordprz_prog"
            UpdateString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            UpdateString &= " PWUTENTE=?,"
            UpdateString &= " PWPROGRAMMA=?,"
            ' Values are rounded to six decimals and any comma becomes a dot, so under a culture
            ' with a comma decimal separator 12,5 is written as the SQL literal 12.5.
            UpdateString &= " QUANTITAPRODOTTA=" & Math.Round(QuantitaProdotta, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " QUANTITACONTROLLATA=" & Math.Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " QUANTITASCARTI=" & Math.Round(QuantitaScartata, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " QUANTITARECUPERATA=" & Math.Round(QuantitaRecuperata, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " QUANTITANONRECUPERATA=" & Math.Round(QuantitaNonRecuperata, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " QUANTITAVERSATA=" & Math.Round(QuantitaVersata, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " TOTALEORE=" & Math.Round(TotaleOre, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " TOTOREPAUSAOR=" & Math.Round(TotOrePausaOr, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " TOTOREPAUSAST=" & Math.Round(TotOrePausaSt, 6).ToString.Replace(",", ".") & ","
            ' Maps the state to its one-letter code; any value not listed is stored as C, the same
            ' as Confermato.
            Select Case StatoProgramma
                Case StatoOrdineProduzione.Incorso : UpdateString &= " STATOPROGRAMMA='I',"
                Case StatoOrdineProduzione.Pausa : UpdateString &= " STATOPROGRAMMA='P',"
                Case StatoOrdineProduzione.InProduzione : UpdateString &= " STATOPROGRAMMA='V',"
                Case StatoOrdineProduzione.InFasePrincipale : UpdateString &= " STATOPROGRAMMA='W',"
                Case StatoOrdineProduzione.FinitoConfermato : UpdateString &= " STATOPROGRAMMA='F',"
                Case StatoOrdineProduzione.Confermato : UpdateString &= " STATOPROGRAMMA='C',"
                Case Else : UpdateString &= " STATOPROGRAMMA='C',"
            End Select
            ' The forced-hours flag stays only on a programme whose hours were set by ImpostaOreProgramma.
            UpdateString &= " OREFORZATE=" & If(OreForzate, 1, 0)
            UpdateString &= " WHERE CHIAVE=" & ChiaveProgramma
            Dim UpdateCommand As New OdbcCommand(UpdateString, DBdata, DBdataTran)
            UpdateCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            UpdateCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If UpdateCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as the others, except the error is logged before the rollback.
    ''' </summary>
    Public Function SaldaProgrammaProduzione(ByVal ChiaveProgramma As Integer) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim TrAzienda As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TrAzienda = DBAzienda.BeginTransaction()
            If Not SaldaProgrammaProduzione(DBAzienda, TrAzienda, ChiaveProgramma) Then Throw New Exception("er_SaldaProgrammaProduzione_" & ChiaveProgramma)
            TrAzienda.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TrAzienda IsNot Nothing Then TrAzienda.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes progress, marks a queued automatic order Terminato with its own KRilev and Qta
    ''' unchanged, then forces STATOPROGRAMMA to F whatever state the recompute stored.
    ''' </summary>
    Public Function SaldaProgrammaProduzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As Boolean
        Try
            'AGGIORNA L'AVANZAMENTO
            If Not AggiornaAvanzamentoProgrammaProduzione(DBData, DBDataTran, ChiaveProgramma) Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_" & ChiaveProgramma)

            'AGGIORNA LO STATO DELL'ORDINE AUTOMATICO
            Dim FunAnag As New FunzioniAnagrafiche(Login)
            Dim OrdInCodaVdr As FunzioniAnagrafiche.OrdInCoda = FunAnag.RecuperaOrdInCoda(DBData, DBDataTran, ChiaveProgramma)
            If OrdInCodaVdr.KPrgPrz > 0 Then
                If Not FunAnag.AggiornaStatoOrdineInCoda(DBData, DBDataTran, OrdInCodaVdr.KPrgPrz, FunzioniAnagrafiche.StatoProduzione.Terminato, OrdInCodaVdr.KRilev, OrdInCodaVdr.Qta) Then Throw New Exception("er_AggiornaStatoOrdineInCoda_" & OrdInCodaVdr.KPrgPrz)
            End If

            'ARRIVATO A QUESTO PUNTO CHIUDO IL PROGRAMMA PRODUZIONE (PER OGNI EVENIENZA)
            Dim WhereString As New System.Collections.Specialized.StringCollection()
            WhereString.Add("CHIAVE=" & ChiaveProgramma)
            ' SetFlag must touch exactly one row; this overwrite is what makes a closed programme
            ' F even when its quantities would give another state.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_prog", "F", "STATOPROGRAMMA", WhereString) <> 1 Then Throw New Exception("er_SetFlag_STATOPROGRAMMA_F_" & ChiaveProgramma)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RiapriProgrammaProduzione(ByVal ChiaveProgramma As Integer) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim TrAzienda As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TrAzienda = DBAzienda.BeginTransaction()
            If Not RiapriProgrammaProduzione(DBAzienda, TrAzienda, ChiaveProgramma) Then Throw New Exception("er_RiapriProgrammaProduzione_" & ChiaveProgramma)
            TrAzienda.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TrAzienda IsNot Nothing Then TrAzienda.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes progress first so totals are current, then forces STATOPROGRAMMA to V, the code
    ''' the recompute uses for InProduzione, overriding F or any computed state.
    ''' </summary>
    Public Function RiapriProgrammaProduzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As Boolean
        Try
            'AGGIORNO L'AVANZAMENTO
            If Not AggiornaAvanzamentoProgrammaProduzione(DBData, DBDataTran, ChiaveProgramma) Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_" & ChiaveProgramma)

            'RIAPRO IL PROGRAMMA 
            Dim WhereString As New System.Collections.Specialized.StringCollection()
            WhereString.Add("CHIAVE=" & ChiaveProgramma)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_prog", "V", "STATOPROGRAMMA", WhereString) <> 1 Then Throw New Exception("er_SetFlag_STATOPROGRAMMA_V_" & ChiaveProgramma)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores a new ORDINAMENTO value on one programme row through SetFlag; it has no wrapper, so
    ''' the caller owns the connection, transaction and commit.
    ''' </summary>
    Public Function ModificaOrdinamentoProgramma(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal Ordinamento As Integer) As Boolean
        Try
            Dim WhereString As New System.Collections.Specialized.StringCollection()
            WhereString.Add("CHIAVE=" & ChiaveProgramma)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_prog", Ordinamento, "ORDINAMENTO", WhereString) <> 1 Then Throw New Exception("er_SetFlag_ORDINAMENTO_" & Ordinamento & "_" & ChiaveProgramma)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores hand-set hour totals and sets OREFORZATE to 1; quantities and state are untouched,
    ''' and a later AggiornaAvanzamentoProgrammaProduzione keeps these hours instead of summing the
    ''' recordings.
    ''' </summary>
    Public Function ImpostaOreProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal TotaleOre As Decimal, ByVal TotOrePausaOr As Decimal, ByVal TotOrePausaSt As Decimal) As Boolean
        Try
            Dim UpdateString As String = "UPDATE dt_ordprz_prog"
            UpdateString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            UpdateString &= " PWUTENTE=?,"
            UpdateString &= " PWPROGRAMMA=?,"
            UpdateString &= " TOTALEORE=" & Math.Round(TotaleOre, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " TOTOREPAUSAOR=" & Math.Round(TotOrePausaOr, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " TOTOREPAUSAST=" & Math.Round(TotOrePausaSt, 6).ToString.Replace(",", ".") & ","
            UpdateString &= " OREFORZATE=1"
            UpdateString &= " WHERE CHIAVE=" & ChiaveProgramma
            Dim UpdateCommand As New OdbcCommand(UpdateString, DBdata, DBdataTran)
            UpdateCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            UpdateCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' As in the other updates, anything other than one changed row counts as failure, here
            ' reported with the same error code used by the progress write.
            If UpdateCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
