' Builds the data behind a production scheduling view for a plant and handles leaving the view.
' RiempiInfoRilevazione and RiempiInfoEff each load a production order by key and derive shortage
' flags from its missing-material rows, then load the phase and the product description.
' RiempiInfoEff goes further: it adds tooling status, program progress and duration, setup
' detection against the plant's previous program, and links to a customer order. Both functions
' reuse the class-level HashProdotti cache, read ImpiantoSel and the visible window
' VisSchedDataDa/VisSchedDataA, and throw exceptions whose messages start with "er_" when a lookup
' fails. TornaADesktop clears the saved screen values, unlocks the plant record and makes the
' browser reload the application.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports System.Web.UI

Partial Public Class SchedulazioneProduzione
    Inherits System.Web.UI.UserControl

#Region "Variabili di classe"

#End Region


    ''' <summary>
    ''' Torna all'applicazione desktop
    ''' </summary>
    Private Sub TornaADesktop()

        ' The three steps run in order inside one Try, so an exception in one step skips the steps
        ' after it; the exception is logged and not rethrown.
        Try
            'Salvataggio dei valori nella configurazione - nessun valore da salvare, serve solo a cancellare i valori sulla base dati in maniera consistente
            TelnoVan.TelnoVan.SalvaValoriSchermata(New Specialized.NameValueCollection, GetType(SchedulazioneProduzione).FullName, Login, Me.Session)
            'Sblocco del record fatto nella risposta callback, che esegue i salvataggi intermedi
            FunzioniOrdiniProduzione.SbloccaRecordImpiantoProduzione(False, Login.SessionID)
            'Ricarico l'applicazione qui, senza specificare l'ID del programma
            Dim c As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The app query value is JavaScript-encoded before it goes inside the single-quoted
            ' string literal; page=1 and forzato=true are fixed, and no program ID is passed.
            c.InnerHtml = "window.location.href = 'default.aspx?app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app")) & "&page=1&forzato=true'"
            ' Adding the control to this UserControl emits a SCRIPT element into the rendered
            ' page, so the redirect runs in the browser only after this response is delivered.
            Me.Controls.Add(c)

        Catch ex As Exception
            ' The error is only recorded with the current user, so the caller never sees the
            ' failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#Region "Funzioni private"

    ''' <summary>
    ''' Carica informazioni rilevazioni  - utile per calcolo statistiche
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiInfoRilevazione(ByVal DBData As OdbcConnection,
                                           ByVal ChiaveOrdine As Integer,
                                           ByVal ChiaveFase As Integer) As InfoRilevazioni

        ' Lighter counterpart of RiempiInfoEff: it fills only the order, the shortage flags, the
        ' phase and the product, and computes no times, program data or customer links.
        Dim InfoRil As New InfoRilevazioni
        ' A Chiave of zero or less means the order was not found, and this becomes an exception
        ' carrying the requested key.
        Dim RigaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ChiaveOrdine,,)
        If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)
        InfoRil.ChiaveOrdine = RigaOrdine.Chiave
        InfoRil.NumeroOrdine = RigaOrdine.NumeroOrdine
        ' The requested delivery date is held as yyyyMMdd text; when it is not a valid date,
        ' DataConsRich keeps its default.
        If Utility.IsDate(RigaOrdine.DataConsegnaRichiesta) Then
            InfoRil.DataConsRich = Date.ParseExact(RigaOrdine.DataConsegnaRichiesta, "yyyyMMdd", Nothing)
        End If

        'Recupero i mancanti al netto degli ordini di produzione
        Dim ListaMancanti As List(Of PWKernel.FunzioniLogistica.Mancante) = FunzioniLogistica.RecuperaListaMancantiOrdine(DBData, TipoOrdine.ordineprod, 0, RigaOrdine.Chiave)
        ' Nothing signals a failed lookup, while an empty list means no shortages, so both flags
        ' stay False.
        If ListaMancanti Is Nothing Then Throw New Exception("er_RecuperaListaMancantiOrdine_" & RigaOrdine.Chiave)
        Dim Righemancanti As Integer = 0
        Dim RigaMancante As New PWKernel.FunzioniLogistica.Mancante
        For Each Mancante As PWKernel.FunzioniLogistica.Mancante In ListaMancanti
            ' Rows with no weekly shortage and no shortage on the order are ignored entirely.
            If (Mancante.QuantitaMancanteSettimana <= 0) AndAlso (Not (Mancante.QuantitaMancanteSuOrdine > 0)) Then Continue For
            ' The Or accumulates across rows, so one row with a weekly shortage is enough to keep
            ' the flag True.
            InfoRil.MancanteSettimana = InfoRil.MancanteSettimana Or (Mancante.QuantitaMancanteSettimana > 0)
            ' Rows short on the order are counted, and the last one is kept; RigaMancante is only
            ' read later when exactly one such row exists.
            If Mancante.QuantitaMancanteSuOrdine > 0 Then
                InfoRil.MancanteOrdine = True
                Righemancanti += 1
                RigaMancante = Mancante
            End If
        Next

        ' Only a single order shortage, with a valid requested date, is refined further; with two
        ' or more, the flags stay as set by the loop.
        If Righemancanti = 1 AndAlso Utility.IsDate(RigaOrdine.DataConsegnaRichiesta) Then
            ' "P" selects the internal case named by the comment below; any other value takes the
            ' external branch.
            If RigaMancante.TipoLineaApprovvigionamento = "P" Then
                'Se mancante interno, questo può essere prodotto su una settimana <= rispetto alla data di consegna richiesta
                Using CmdProd As OdbcCommand = New OdbcCommand("SELECT COALESCE(SUM(QUANTITA),0.0) FROM vl_ordprz_prog WHERE " &
                                                             Utility.SQL_DittaStato(True, True, "DITTA") &
                                                             " AND CODICEPRODOTTO = ? AND STATOPROGRAMMA NOT IN ('F','')  AND " &
                                                             Utility.SQL_ConvertDateToInt("DATAFINE") & " <= " & RigaOrdine.DataConsegnaRichiesta, DBData)
                ' A null product code is sent as an empty string so the ? placeholder always gets
                ' a value.
                CmdProd.Parameters.AddWithValue("@CODICEPRODOTTO", If(RigaOrdine.CodiceProdotto, String.Empty))
                ' COALESCE makes the sum 0 when no rows match, so the conversion to Decimal never
                ' sees DBNull; the sum covers the order's product in programs whose state is
                ' neither 'F' nor empty and whose end date, converted to a number, is on or before
                ' the requested date.
                Dim QtaProdEntroRich As Decimal = CmdProd.ExecuteScalar
                ' Example: a shortage of 40 with 50 already programmed by the requested date
                ' clears the order shortage and reports it as a weekly shortage instead.
                If QtaProdEntroRich >= RigaMancante.QuantitaMancanteSuOrdine Then
                    InfoRil.MancanteOrdine = False
                    InfoRil.MancanteSettimana = True
                End If
                End Using
            Else
                'Se mancante esterno, questo può essere richiesto o consegnato con la data di consegna richiesta
                If (RigaMancante.QuantitaMancanteSuOrdine <= RigaMancante.QtaApprovv) AndAlso Utility.IsDate(RigaMancante.DataPrimoApprovv) AndAlso RigaMancante.DataPrimoApprovv < RigaOrdine.DataConsegnaRichiesta Then
                    ' The first supply quantity must cover the shortage and its date must fall
                    ' before the requested date, with both dates compared as text; MancanteOrdine
                    ' stays True and the shortage is only marked as resolved.
                    InfoRil.MancanteOrdineRisolto = True
                End If
            End If
        End If

        'Carico la fase corrente e la sua quantità
        Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBData, ChiaveFase)
        ' A missing phase is reported with the phase key that was requested.
        If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)
        ' The product code is taken from the phase, not from the order row.
        InfoRil.CodProdotto = Fase.CodiceProdotto
        InfoRil.ChiaveFase = Fase.Chiave

        'Carico la descrizione del prodotto finito
        Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto
        ' HashProdotti is shared between calls and keyed by product code, so each product is read
        ' from the database once; a lookup that returns an empty code throws before anything is
        ' cached.
        If Not HashProdotti.TryGetValue(InfoRil.CodProdotto, Prodotto) Then
            Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, InfoRil.CodProdotto, False)
            If Prodotto.Codice.IsEmpty Then Throw New Exception("er_PrelevaProdotto_" & InfoRil.CodProdotto)
            'A fine ciclo, aggiorno l'Hashtable, eliminando il vecchio record
            HashProdotti(InfoRil.CodProdotto) = Prodotto
        End If
        ' Display text is "code - description".
        InfoRil.Prodotto = Prodotto.Codice & " - " & Prodotto.Descrizione

        Return InfoRil

    End Function

    ''' <summary>
    ''' Carica informazioni produzione give
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="InfoSched"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiInfoEff(ByVal DBData As OdbcConnection,
                                   ByVal InfoSched As StatoSched,
                                   ByVal EfficienzeEffettive As List(Of PWKernel.FunzioniOrdiniProduzione.EffImpianto),
                                   ByVal ChiaveOrdine As Integer,
                                   ByVal ChiaveFase As Integer,
                                   ByVal Chiaveprogramma As Integer,
                                   ByRef QtaNonProgFase As Decimal, DaRiprogr As Boolean) As InfoEff

        ' QtaNonProgFase is written back to the caller, and DaRiprogr switches to re-planning
        ' mode, where a program's remaining quantity becomes unprogrammed.
        Dim InfoEff As New InfoEff

        'Carico uno per uno i vari ordini di produzione presenti
        Dim RigaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ChiaveOrdine,,)
        If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)
        InfoEff.ChiaveOrdine = RigaOrdine.Chiave
        InfoEff.NumeroOrdine = RigaOrdine.NumeroOrdine
        If Utility.IsDate(RigaOrdine.DataConsegnaRichiesta) Then
            InfoEff.DataConsRich = Date.ParseExact(RigaOrdine.DataConsegnaRichiesta, "yyyyMMdd", Nothing)
        End If
        ' Rows start editable; only the program states and quantities checked further down clear
        ' this.
        InfoEff.Modificabile = True

        'Controllo se esiste lista collegata all'ordine
        Select Case FunzioniMagazzino.ControllaEsistenzaListeMovimentazioneOrdineProduzione(DBData, Nothing, InfoEff.ChiaveOrdine, True, True)
            ' Any other result leaves ListaCollegata at its default; only an explicit error result
            ' throws.
            Case TelnoVan.TelnoVan.stResult.NessunElemento : InfoEff.ListaCollegata = False
            Case TelnoVan.TelnoVan.stResult.EsistenElementi : InfoEff.ListaCollegata = True
            Case TelnoVan.TelnoVan.stResult.Errore : Throw New Exception("er_ControllaEsistenzaListeMovimentazioneOrdineProduzione_" & InfoEff.ChiaveOrdine)
        End Select

        'Recupero i mancanti al netto degli ordini di produzione
        Dim ListaMancanti As List(Of PWKernel.FunzioniLogistica.Mancante) = FunzioniLogistica.RecuperaListaMancantiOrdine(DBData, TipoOrdine.ordineprod, 0, RigaOrdine.Chiave)
        If ListaMancanti Is Nothing Then Throw New Exception("er_RecuperaListaMancantiOrdine_" & RigaOrdine.Chiave)
        Dim Righemancanti As Integer = 0
        Dim RigaMancante As New PWKernel.FunzioniLogistica.Mancante
        For Each Mancante As PWKernel.FunzioniLogistica.Mancante In ListaMancanti
            ' Same shortage filter as in RiempiInfoRilevazione; rows skipped here also take no
            ' part in the latest supply date below.
            If (Mancante.QuantitaMancanteSettimana <= 0) AndAlso (Not (Mancante.QuantitaMancanteSuOrdine > 0)) Then Continue For
            InfoEff.MancanteSettimana = InfoEff.MancanteSettimana Or (Mancante.QuantitaMancanteSettimana > 0)
            If Mancante.QuantitaMancanteSuOrdine > 0 Then
                InfoEff.MancanteOrdine = True
                Righemancanti += 1
                RigaMancante = Mancante
            End If

            'Recupero la data massima di primo approvvigionamento (data di arrivo più grande)
            If (Utility.IsDate(Mancante.DataPrimoApprovv)) Then
                ' Keeps the greatest first-supply date over the counted rows; when a row's date is
                ' not later, Continue For only skips the assignment, because it is the last step
                ' of the loop.
                If InfoEff.DataUltimoAppr.HasValue AndAlso InfoEff.DataUltimoAppr.Value >= Mancante.DataPrimoApprovv.DateFromString Then Continue For
                InfoEff.DataUltimoAppr = Mancante.DataPrimoApprovv.DateFromString
            End If
        Next

        ' Same refinement as in RiempiInfoRilevazione: a single order shortage is checked against
        ' production programmed by the requested date (internal) or against the first supply
        ' (external).
        If Righemancanti = 1 AndAlso Utility.IsDate(RigaOrdine.DataConsegnaRichiesta) Then
            If RigaMancante.TipoLineaApprovvigionamento = "P" Then
                'Se mancante interno, questo può essere prodotto su una settimana <= rispetto alla data di consegna richiesta
                Using CmdProd As OdbcCommand = New OdbcCommand("SELECT COALESCE(SUM(QUANTITA),0.0) FROM vl_ordprz_prog WHERE " &
                                                        Utility.SQL_DittaStato(True, True, "DITTA") &
                                                        " AND CODICEPRODOTTO = ? AND STATOPROGRAMMA NOT IN ('F','')  AND " &
                                                            Utility.SQL_ConvertDateToInt("DATAFINE") & " <= " & RigaOrdine.DataConsegnaRichiesta, DBData)
                CmdProd.Parameters.AddWithValue("@CODICEPRODOTTO", If(RigaOrdine.CodiceProdotto, String.Empty))
                Dim QtaProdEntroRich As Decimal = CmdProd.ExecuteScalar
                ' Example: 50 programmed against a shortage of 40 clears MancanteOrdine and sets
                ' MancanteSettimana.
                If QtaProdEntroRich >= RigaMancante.QuantitaMancanteSuOrdine Then
                    InfoEff.MancanteOrdine = False
                    InfoEff.MancanteSettimana = True
                End If
                End Using
            Else
                'Se mancante esterno, questo può essere richiesto o consegnato con la data di consegna richiesta
                If (RigaMancante.QuantitaMancanteSuOrdine <= RigaMancante.QtaApprovv) AndAlso Utility.IsDate(RigaMancante.DataPrimoApprovv) AndAlso RigaMancante.DataPrimoApprovv < RigaOrdine.DataConsegnaRichiesta Then
                    ' The order shortage flag stays True; this only marks it as covered by supply
                    ' before the requested date.
                    InfoEff.MancanteOrdineRisolto = True
                End If
            End If
        End If

        'Carico le informazioni di efficienza
        InfoEff.Efficienza = 1

        'Carico la fase corrente e la sua quantità
        Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBData, ChiaveFase)
        If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)
        InfoEff.CodProdotto = Fase.CodiceProdotto
        InfoEff.ChiaveFase = Fase.Chiave
        ' QuantitaTot starts as the whole phase quantity; re-planning overwrites it below.
        InfoEff.QuantitaTot = Fase.Quantita

        'Aggiorno la quantità non progrmmata se non sono in fase di ricalcolo
        If Not DaRiprogr Then
            ' Only outside re-planning: a phase of 100 with 60 already programmed returns 40 to
            ' the caller; in re-planning, the value comes from the program instead.
            QtaNonProgFase = Fase.Quantita - Fase.QuantitaProgrammata
        End If

        'Calcolo i tempi della fase
        InfoEff.TempoAttrezzaggio = Fase.TempoAttrezzaggioPrev * 60
        ' Per-unit time is the sum of machine and labour time divided by the phase quantity, times
        ' the operators (at least 1); for example, (30 + 10) / 20 * 2 = 4.
        InfoEff.TempoProduzione = (Fase.TempoMacchinaPrev + Fase.TempoManodoperaPrev) / Fase.Quantita * Math.Max(1, Fase.NumeroOperai)

        ' Tooling is only looked up when the phase names it; an empty product code on the result
        ' counts as not found and throws.
        If Fase.Attrezzatura.IsNotEmpty Then
            'Carica l'attrezzatura abbinata alla fase, se esiste
            Dim Attrezzatura As PWKernel.FunzioniAttrezzature.Attrezzatura = FunzioniAttrezzature.RecuperaAttrezzatura(DBData, Fase.Attrezzatura)
            If Attrezzatura.CodiceProdotto.IsEmpty Then Throw New Exception("er_RecuperaAttrezzatura_" & Fase.Attrezzatura)
            InfoEff.Attrezzo = Attrezzatura.CodiceProdotto
            InfoEff.DescAttrezzo = Attrezzatura.Descrizione
            ' A blocked tool is unavailable whatever its recorded state.
            If Attrezzatura.UtilizzoBloccato Then
                InfoEff.StatoAttrezzatura = StatoAttr.NonDisponibile
            Else
                ' Maps the tool's state to three display states; a state not listed in any Case
                ' leaves StatoAttrezzatura at its default.
                Select Case Attrezzatura.StatoAttrezzatura
                    Case PWKernel.FunzioniAttrezzature.StatoAttrezzatura.Disponibile : InfoEff.StatoAttrezzatura = StatoAttr.Disponibile
                    Case PWKernel.FunzioniAttrezzature.StatoAttrezzatura.NecessitaVerificaDopoImpiegoInLavorazione, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.NecessitaVerificaDopoMovimentazione, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.ProblemaDiProgrammazione, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.ProblemaDisponibilita, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.ProblemaDisponibilitaRisolto, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.InAttesaRilevazione, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.RilevatoRitardoAttrezzaggio, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.NecessitaVerificaDopoMovimentazioneUscita
                        InfoEff.StatoAttrezzatura = StatoAttr.NecessitaVerifica
                    Case PWKernel.FunzioniAttrezzature.StatoAttrezzatura.Rotto, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.InRiparazione, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.InUso, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.ImpegnataPerCommessa, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.InArrivo, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.InAcquisto, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.InConto, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.InComodato, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.StoricoReso, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.PresoInCaricoDaDepositoCAR
                        InfoEff.StatoAttrezzatura = StatoAttr.NonDisponibile
                End Select
            End If
        End If

        Dim QuantitaProg As Decimal = 0
        ' With a program, the program's own quantity, operators and efficiency replace the phase
        ' values and the default efficiency of 1.
        If Chiaveprogramma > 0 Then
            ''Se esiste un programma, recupera le informaizoni di efficienza, che sono diverse rispetto a quelle della fase, e carica anche la quantità predefinita
            Dim RigaProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBData, Chiaveprogramma)
            If RigaProgramma.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & Chiaveprogramma)
            InfoEff.ChiaveProgramma = RigaProgramma.Chiave
            InfoEff.Quantita = RigaProgramma.Quantita

            InfoEff.NumeroOperai = RigaProgramma.NumeroOperai
            InfoEff.Efficienza = RigaProgramma.Efficienza
            'Aggiusta in corso quando avviato
            If RigaProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InLavorazione OrElse RigaProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InterruzioneLavoro OrElse RigaProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.ProduzioneCompletata OrElse RigaProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.PianificatoManuale Then
                InfoEff.InCorso = True
            End If

            'Aggiusta in corso e modificabile quando in lavorazione o completo
            If RigaProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InLavorazione OrElse RigaProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.ProduzioneCompletata Then
                InfoEff.InCorso = True
                InfoEff.Modificabile = False
            End If

            'Aggiusta in corso e modificabile quando chiusa
            If RigaProgramma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.ChiusaSuOrdinePadre Then
                InfoEff.InCorso = False
                InfoEff.Modificabile = False
            End If

            ' A program produced in full is locked regardless of its state.
            If RigaProgramma.QuantitaProdotta >= RigaProgramma.Quantita Then
                InfoEff.Modificabile = False
            End If
            ' Any produced quantity marks the row in progress, even after ChiusaSuOrdinePadre
            ' cleared it; progress is a percentage rounded down, so 37 of 120 gives 30.
            If RigaProgramma.QuantitaProdotta > 0 Then
                InfoEff.InCorso = True
                InfoEff.Avanzamento = Math.Floor(RigaProgramma.QuantitaProdotta / RigaProgramma.Quantita * 100)
            End If

            QuantitaProg = RigaProgramma.Quantita
            InfoEff.QuantitaProgOrigine = RigaProgramma.Quantita
            InfoEff.QuantitaProdotta = RigaProgramma.QuantitaProdotta
            ' Time already spent is kept in minutes.
            InfoEff.MinutiProd = RigaProgramma.TotaleOre * 60

            ' Re-planning example: program 100 with 30 produced puts 70 back as unprogrammed, and
            ' 70 becomes both Quantita and QuantitaTot, while the programmed and original
            ' quantities are reset to 0.
            If DaRiprogr Then
                'Rilevazioni svincolate: la quantità residua del programma torna da programmare
                QtaNonProgFase = RigaProgramma.Quantita - RigaProgramma.QuantitaProdotta

                InfoEff.Quantita = QtaNonProgFase
                InfoEff.QuantitaTot = QtaNonProgFase
                QuantitaProg = 0
                InfoEff.QuantitaProgOrigine = 0
            Else

                ' Outside re-planning, detections already recorded for the program are shown
                ' separately as other dates.
                If RigaProgramma.QuantitaProdotta > 0 Then
                    'Carico le rilevazioni del programma come altre date
                    Dim ListaRilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(DBData, RigaProgramma.Chiave)
                    Dim Ril As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
                    Dim rilInizio As Integer
                    Dim rilfine As Integer
                    For Each Ril In ListaRilevazioni
                        ' A detection is kept only if its end is a valid date, it overlaps the
                        ' visible window (start compared by date only), and it does not overlap
                        ' the program's own start-to-end interval.
                        If Ril.DataOraFine.IsValidDate AndAlso Ril.DataOraFine >= VisSchedDataDa AndAlso Ril.DataOraInizio.Date <= VisSchedDataA.Date AndAlso Not (Ril.DataOraFine >= RigaProgramma.DataInizio AndAlso Ril.DataOraInizio <= RigaProgramma.DataFine) Then
                            ' CalcolaMinuti turns both ends into minute offsets over
                            ' InfoSched.Giorni; spans of zero or negative length are dropped.
                            rilInizio = CalcolaMinuti(InfoSched.Giorni, Ril.DataOraInizio)
                            rilfine = CalcolaMinuti(InfoSched.Giorni, Ril.DataOraFine)
                            If rilInizio < rilfine Then
                                InfoEff.AltreDate.Add(New Rilevazione With {.Inizio = rilInizio, .Durata = rilfine - rilInizio, .Quantita = Ril.Quantita})
                            End If
                        End If

                    Next
                End If

            End If
            ' Runs before the duration adjustments below, which read InfoEff.Durata as it stands
            ' after this call.
            InfoEff.AggiornaInizio(InfoSched, EfficienzeEffettive, RigaProgramma)

            'Se l'ordine non è su questo giorno, lo dice
            InfoEff.ChiaveProgrammaOrigine = Chiaveprogramma
            ' Scales the duration by the share still to produce and adds the minutes already
            ' spent; for example, 200 * (100 − 25) / 100 + 1.5 * 60 = 240. Max with 0 keeps
            ' overproduction from making the share negative.
            If RigaProgramma.QuantitaProdotta > 0 AndAlso RigaProgramma.TotaleOre > 0 Then
                'Se ci sta roba prodotta e il tempo totale speso è valido, allora scala dalla durata quello già lavorato in proporzione
                InfoEff.Durata = InfoEff.Durata * (Math.Max(New Decimal(0), RigaProgramma.Quantita - RigaProgramma.QuantitaProdotta) / RigaProgramma.Quantita) + RigaProgramma.TotaleOre * 60
            End If

            'Se il tempo di attrezzaggio è da calcolare, verifico se c'è un ordine relativo alla stessa fase
            'se c'è, annullo il tempo di attrezzaggio e lo segnalo nella successiva lettura del tempo
            If (InfoEff.TempoAttrezzaggio > 0) Then
                ' A program shorter than 60 minutes is treated as ending 60 minutes after its
                ' start, so short programs can still count as reaching this one.
                Dim CalcolaTempoPossibileFine = "(CASE WHEN " & Utility.SQL_DateDiff("DATAINIZIO", DateColType.NotSet, "DATAFINE", DateColType.NotSet, DatePart.Minute) & " < 60 THEN " & Utility.SQL_DateAdd("DATAINIZIO", DateColType.NotSet, DatePart.Minute, "60") & " ELSE DATAFINE END)"
                ' Looks for another program on the same plant that started earlier. Programs whose
                ' padded end reaches this start come first, ordered by the latest start; the rest
                ' follow, ordered by the latest padded end, with ties broken by the latest start;
                ' SQL_Paginate keeps only the first row.
                Dim sqlCmd As String = "SELECT CODICEPRODOTTO FROM dt_ordprz_prog WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVE <> " & RigaProgramma.Chiave & " AND IMPIANTO = ? AND DATAINIZIO < '" & RigaProgramma.DataInizio.ToSQLDateTime & "'" & " ORDER BY " &
                    " CASE WHEN " & CalcolaTempoPossibileFine & " >= '" & RigaProgramma.DataInizio.ToSQLDateTime & "' THEN 1 ELSE 0 END " &
                    " DESC, CASE " &
                    "WHEN " & CalcolaTempoPossibileFine & " >= '" & RigaProgramma.DataInizio.ToSQLDateTime & "' THEN DATAINIZIO ELSE " & CalcolaTempoPossibileFine & " END " &
                    " DESC,DATAINIZIO DESC" & Utility.SQL_Paginate(0, 1)

                Using CmdImpegno As New OdbcCommand(sqlCmd, DBData)
                CmdImpegno.Parameters.AddWithValue("@IMPIANTO", If(RigaProgramma.Impianto, String.Empty))
                ' With no earlier program, the result is Nothing, which VB compares as an empty
                ' string, so it differs from any non-empty product code.
                Dim ImpegnoOra As String = CmdImpegno.ExecuteScalar
                ' A different product before this one means setup is required: the setup time is
                ' taken out of the duration with a floor of 15 (for example, 50 − 45 gives 15),
                ' and the row is flagged for setup calculation.
                If ImpegnoOra <> InfoEff.CodProdotto Then
                    InfoEff.Durata = Math.Max(New Decimal(15), InfoEff.Durata - InfoEff.TempoAttrezzaggio)
                    InfoEff.CalcolaAttrezzaggio = True
                Else
                    InfoEff.CalcolaAttrezzaggio = False
                End If
                End Using
            End If
        Else
            'Se non esiste un programma, imposta il numero di operai pari a quelli dell'impianto, visto che la fase non ha una sua determinazione
            InfoEff.NumeroOperai = ImpiantoSel.NumeroOperai
        End If
        'Aggiorna il numero di operai, che fa parte della determinazione di efficienza
        InfoEff.NumeroOperaiImpianto = Math.Max(ImpiantoSel.NumeroOperai, 1)
        ' Both operator counts are raised to at least 1, so the later efficiency calculations
        ' never use zero.
        InfoEff.NumeroOperai = Math.Max(InfoEff.NumeroOperai, 1)

        'Imposta il tempo unitario
        If InfoEff.TempoProduzione > 0 Then
            ' The phase's unit time is preferred; otherwise it is derived from the order: (500 −
            ' 20) / 40 * 3 = 36 for total 500, setup 20, quantity 40 and 3 plant operators.
            InfoEff.TempoUnitario = InfoEff.TempoProduzione
        Else
            InfoEff.TempoUnitario = (RigaOrdine.TempoTotalePrevisto - Fase.TempoAttrezzaggioPrev) / RigaOrdine.Quantita * Math.Max(ImpiantoSel.NumeroOperai, 1)
        End If

        'Carico la descrizione del prodotto
        Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto
        ' Same product cache as in RiempiInfoRilevazione, shared across both functions.
        If Not HashProdotti.TryGetValue(InfoEff.CodProdotto, Prodotto) Then
            Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, InfoEff.CodProdotto, False)
            If Prodotto.Codice.IsEmpty Then Throw New Exception("er_PrelevaProdotto_" & InfoEff.CodProdotto)
            'A fine ciclo, aggiorno l'Hashtable, eliminando il vecchio record
            HashProdotti(InfoEff.CodProdotto) = Prodotto
        End If
        InfoEff.Prodotto = Prodotto.Codice & " - " & Prodotto.Descrizione

        'Vede se esiste un ordine cliente riferimento
        Dim RigaOrdVen As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVenditaDaOrdineProduzione(DBData, RigaOrdine.Chiave)
        ' A directly linked sales order line takes priority; its date is copied only when it is
        ' valid.
        If RigaOrdVen.Chiave > 0 Then
            If Utility.IsDate(RigaOrdVen.DataXAppr) Then InfoEff.DataOrdVen = RigaOrdVen.DataXAppr.DateFromString
            InfoEff.ChiaveRigaOrdVen = RigaOrdVen.Chiave
            InfoEff.NumeroOrdVen = RigaOrdVen.NumeroOrdine
            InfoEff.ClienteOrdVen = Utility.GetCodeValue(DBData, "an_enti", RigaOrdVen.CodiceCliente)
        Else
            ' Otherwise, the order's CodiceCommessa is used as a sales order number, and in this
            ' path ChiaveRigaOrdVen holds the order header key rather than a line key.
            If RigaOrdine.CodiceCommessa.IsNotEmpty Then
                Dim OrdineVen As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, RigaOrdine.CodiceCommessa)
                If OrdineVen.Chiave > 0 Then
                    InfoEff.ChiaveRigaOrdVen = OrdineVen.Chiave
                    InfoEff.NumeroOrdVen = OrdineVen.NumeroOrdine
                    InfoEff.ClienteOrdVen = Utility.GetCodeValue(DBData, "an_enti", OrdineVen.IntestatarioOriginale)
                End If
            End If
        End If

        'Calcola il codice universale che identifica la riga
        If DaRiprogr = True Then
            ' In re-planning, the row key is the negated program key, so it cannot clash with
            ' phase keys, which are positive after the phase lookup check.
            InfoEff.KUnicaQta = -Chiaveprogramma
            InfoEff.ChiaveProgrammaOrigine = Chiaveprogramma
        Else
            ' Normal rows are keyed by phase, so each phase has one row.
            InfoEff.KUnicaQta = ChiaveFase
        End If
        Return InfoEff

    End Function

#End Region


End Class
