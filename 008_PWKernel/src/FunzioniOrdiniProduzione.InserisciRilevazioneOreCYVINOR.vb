' Records a worked-hours entry (rilevazione ore) against a job order (commessa), creating whatever
' production structure it needs along the way. The main method resolves the work centre, an
' optional job component and a quantity. It then finds or inserts, in turn, a production order
' row, a phase on that row and a programme with Ordine "1" on that phase, each key feeding the
' next step, before writing the hours with their machine and labour costs. When a component's
' phase closes production, it also posts warehouse movements, adjusts in-process stock and updates
' the linked requests and job rows. Writes use the caller's DBdata and DBdataTran, lookups mostly
' use DBdataRead, and every failure is logged and returned as -1, leaving commit or rollback to
' the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Returns the key of the new hours record, or -1 after logging when any step throws.
    ''' ChiaveComponente greater than 0 selects the component path; otherwise the quantity and
    ''' product come from the work centre's phase and the job.
    ''' </summary>
    Public Function InserisciRilevazioneOreCYVINOR(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction, ByVal DataOraInizio As Date,
                                                 ByVal DataOraFine As Date, ByVal CodiceDipendente As String,
                                                 ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer,
                                                 ByVal CodiceCentroDiLavoro As String, ByVal Nota As String,
                                                 ByVal AggiornaOrdine As Boolean, ByVal AggiornaFase As Boolean,
                                                 ByVal InserisciRichieste As Boolean) As Integer
        Try
            'servizi
            Dim ServizioRichieste As New FunzioniRichieste(Login)
            Dim ServizioCommesse As New FunzioniCommessa(Login)
            Dim ServizioAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ServizioProdotti As New FunzioniProdotti(Login)
            Dim ServizioMagazzino As New FunzioniMagazzino(Login)

            'documento
            Dim DataDocumento As Integer = Date.Now.ToString("yyyyMMdd")
            ' Starts at 1 and is replaced by the component quantity or by the phase default, so
            ' downstream inserts always receive a defined quantity.
            Dim QuantitaRilevazione As Decimal = 1         'definisco la quantità da rilevare sull'ordine
            Dim ImpiantoProduzione = ServizioAnagrafiche.RecuperaImpiantoProduzione(DBdataRead, CodiceCentroDiLavoro)
            ' If(x, "") turns Nothing into an empty string so that Trim cannot throw; a blank code
            ' means the work centre was not found.
            If If(ImpiantoProduzione.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & CodiceCentroDiLavoro)

            Dim DatiComponente As New FunzioniCommessa.DettaglioRigaCommessa
            ' -1 marks "no component"; every later DatiComponente.Chiave > 0 test depends on this
            ' when ChiaveComponente is 0 or negative.
            DatiComponente.Chiave = -1
            If ChiaveComponente > 0 Then
                DatiComponente = ServizioCommesse.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponente)
                ' Quantity is taken from the component row, e.g. a component of 4 pieces records 4
                ' on the phase, programme and hours record.
                If DatiComponente.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveComponente)
                QuantitaRilevazione = DatiComponente.Quantita
            Else
                ' Without a component the quantity comes from the phase assigned to the work
                ' centre, read on the separate read connection.
                Dim DatiFaseDefault = ServizioAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdataRead, ImpiantoProduzione.FaseAssegnata)
                If If(DatiFaseDefault.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & ImpiantoProduzione.FaseAssegnata)
                ' Only values above -1 override the default: a default of 0 records 0, while -1
                ' keeps the quantity at 1.
                If DatiFaseDefault.QtaRilevazioneDefault > -1 Then QuantitaRilevazione = DatiFaseDefault.QtaRilevazioneDefault
            End If

            ' The default warehouse code is used for the new order row and for every stock
            ' movement and stock update further down.
            Dim Magazzino = ServizioMagazzino.RecuperaInformazioniMazzinoDefault(DBdataRead)           'inserisco il codice del magazzino
            Dim CodiceProdottoCommessa As String = ""                                               'definisco il prodotto da inserire in produzione nell'ordine
            ' Read for every job, including VARIE and ARCHIVIO, because its planned design and
            ' assembly dates are consulted later when the phase dates are set.
            Dim TestCommessa = ServizioCommesse.RecuperaTestataCommessa(DBdataRead, CodiceCommessa, False)
            ' VARIE and ARCHIVIO skip validation and leave CodiceProdottoCommessa empty. This
            ' comparison is exact, while the later checks trim CodiceCommessa first.
            If CodiceCommessa <> "VARIE" AndAlso CodiceCommessa <> "ARCHIVIO" Then
                If If(TestCommessa.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTestataCommessa_" & CodiceCommessa)
                Dim DatiCommessa = ServizioCommesse.RecuperaRigheCommessa(DBdataRead, CodiceCommessa, False)
                If DatiCommessa Is Nothing OrElse DatiCommessa.Count = 0 Then Throw New Exception("er_RecuperaRigheCommessa_" & CodiceCommessa)
                ' The product of the job's first row becomes the product of a non-CYVINOR order
                ' row; & "" keeps a Nothing code from breaking Trim.
                CodiceProdottoCommessa = (DatiCommessa(0).CodiceProdotto & "").Trim
            End If

            'righe
            Dim LineaProduzione As String = "001"
            ' LineaProduzione may hold a comma list; leading commas are stripped and the first
            ' entry wins, e.g. ",002,003" gives "002". When the field is blank, the fallback "001"
            ' is kept.
            If If(ImpiantoProduzione.LineaProduzione, "").Trim <> "" Then LineaProduzione = If(ImpiantoProduzione.LineaProduzione, "").Trim.TrimStart(",").Split(",")(0)
            Dim ChiaveOrdine = 0
            ' Looks for a production order row already tied to this job and component, so that
            ' repeated hours records accumulate on one row.
            Dim RigaOrdineProduzione = RecuperaRigaOrdineProduzioneDaChiaveComponente(DBdata, DBdataTran, CodiceCommessa, ChiaveComponente, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' Taken from the found row now; both insert branches below overwrite it, so it
            ' survives only when that row is reused.
            Dim CodiceProdotto = If(RigaOrdineProduzione.CodiceProdotto, "").Trim

            'verifico che le linee produzione siano le stesse
            If Not If(If(ImpiantoProduzione.LineaProduzione, "").Trim = "", LineaProduzione, If(ImpiantoProduzione.LineaProduzione, "").Trim).TrimStart(",").Split(",").Contains(RigaOrdineProduzione.LineaProduzione) Then
                RigaOrdineProduzione = New OrdineProduzione
            End If

            ' Three outcomes set ChiaveOrdine: a row for the component, a row for the job's
            ' product, or the reused row.
            If RigaOrdineProduzione.Chiave <= 0 Then
                If DatiComponente.Chiave > 0 Then
                    'Se la rilevazione viene fatta su un componente prendo le informazioni da li
                    CodiceProdotto = DatiComponente.Prodotto
                    ' Component path: the row is created for the component's product and quantity,
                    ' on the component's own job, and linked through DatiComponente.Chiave.
                    ChiaveOrdine = InserisciRigaOrdineProduzione(DBdataRead, DBdata, DBdataTran, DatiComponente.Prodotto,
                                                                 Integer.Parse(Date.Now.ToString("yyyyMMdd")), Magazzino.Codice,
                                                                 QuantitaRilevazione, LineaProduzione, ImpiantoProduzione.Reparto,
                                                                 DataDocumento, DataDocumento, DataDocumento, DatiComponente.CodiceCommessa,
                                                                 "", TipoNotaRigaOrdineProduzione.Utente, False, AggiornaOrdine, False, True,
                                                                 False, DatiComponente.Chiave, True)
                    ' Any key of 0 or below from the insert aborts the whole recording through the
                    ' Catch block.
                    If ChiaveOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")
                Else
                    ' The COMMESSE_CYVINOR parameter must exist, be non-blank and parse as a
                    ' Boolean. Any other text makes Boolean.Parse throw, so the method returns -1.
                    If Login.ParametriAziendali.ContainsKey("COMMESSE_CYVINOR") AndAlso (Login.ParametriAziendali("COMMESSE_CYVINOR") & "").Trim <> "" AndAlso
                        Boolean.Parse(Login.ParametriAziendali("COMMESSE_CYVINOR")) Then
                        'Se la commessa è di tipo CYVINOR bisogna verificare se inserire nel lavorativo un semilavorato di fittizio, che avrà nel consuntivo tutte le rilevazioni
                        If If(CodiceCommessa, "").Trim <> "ARCHIVIO" AndAlso If(CodiceCommessa, "").Trim <> "VARIE" Then
                            ' For a CYVINOR-enabled company the row carries a product code built
                            ' from the job code, e.g. job "C123" gives product "LPC123".
                            CodiceProdotto = "LP" & CodiceCommessa
                        Else
                            ' Reached only for ARCHIVIO and VARIE, whose job code itself is used
                            ' as the product code.
                            CodiceProdotto = CodiceCommessa
                        End If
                    Else
                        'Qui entro se la commessa NON è di tipo CYVINOR quindi verifico il cod. prodotto alla testata della commessa
                        CodiceProdotto = CodiceProdottoCommessa
                    End If


                    ' Non-component path: the order row always gets quantity 1 and component key
                    ' 0, whatever QuantitaRilevazione holds; the phase and programme below still
                    ' use QuantitaRilevazione.
                    ChiaveOrdine = InserisciRigaOrdineProduzione(DBdataRead, DBdata, DBdataTran, CodiceProdotto,
                                                                 CInt(Date.Now.ToString("yyyyMMdd")), Magazzino.Codice,
                                                                 1, LineaProduzione, ImpiantoProduzione.Reparto,
                                                                 DataDocumento, DataDocumento, DataDocumento, CodiceCommessa,
                                                                 "", TipoNotaRigaOrdineProduzione.Utente, False, AggiornaOrdine, False,
                                                                 True, False, 0, True)
                    If ChiaveOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")
                End If
            Else
                ' Reusing the existing row means the phase and programme lookups below can also
                ' find records created by earlier hours entries.
                ChiaveOrdine = RigaOrdineProduzione.Chiave
            End If

            'Rilevo le informazioni sul prodotto
            Dim DatiProdotto = ServizioProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' The product must exist except for ARCHIVIO and VARIE. For those two, DatiProdotto
            ' may be empty, and its blank code and unit pass into the phase and programme inserts.
            If If(CodiceCommessa, "").Trim <> "ARCHIVIO" AndAlso If(CodiceCommessa, "").Trim <> "VARIE" Then
                If If(DatiProdotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            End If

            ' Read again inside the transaction on every path, because VoceDiCosto, NomePrgPrz and
            ' ChiusuraProduzione are needed later even when the component path skipped the earlier
            ' phase lookup.
            Dim DatiFase As FunzioniAnagrafiche.AnagraficaFasediProduzione = ServizioAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdata, DBdataTran, ImpiantoProduzione.FaseAssegnata)
            If If(DatiFase.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & ImpiantoProduzione.FaseAssegnata)

            Dim ParametriProduzione = Utility.GetParameters("GestioneOrdiniProduzione", "", True)
            Dim RepartoProduzione = New FunzioniAnagrafiche.RepartoProduzione
            ' A department is optional on the work centre, but when one is named it must exist, or
            ' the recording fails.
            If ImpiantoProduzione.Reparto.IsNotEmpty Then
                RepartoProduzione = ServizioAnagrafiche.RecuperaRepartoProduzione(DBdataRead, ImpiantoProduzione.Reparto)
                If RepartoProduzione.Codice.IsEmpty Then Throw New Exception("er_RecuperaRepartoProduzione_" & ImpiantoProduzione.Reparto)
            End If
            ' Phase start and end default to today; only design and assembly departments replace
            ' them with the job's planned dates.
            Dim DataDocumentoInizio As Integer = Date.Today.ToString("yyyyMMdd")
            Dim DataDocumentoFine As Integer = Date.Today.ToString("yyyyMMdd")

            'uguaglio le date di inizio e fine consegna del fasedi produzione alle date previste in commessa
            If RepartoProduzione.Codice.IsNotEmpty Then 
                ' For each of the two department types: with both planned dates valid, they are
                ' copied as they are; with only one valid, it is used for both start and end; with
                ' neither, today stays.
                Select Case RepartoProduzione.Tipo
                Case FunzioniAnagrafiche.TipoReparto.Progettazione
                    If Utility.IsDate(TestCommessa.DataInizioProgettazionePrevista) AndAlso Utility.IsDate(TestCommessa.DataFineProgettazionePrevista) Then
                        DataDocumentoInizio = TestCommessa.DataInizioProgettazionePrevista
                        DataDocumentoFine = TestCommessa.DataFineProgettazionePrevista
                    ElseIf Utility.IsDate(TestCommessa.DataInizioProgettazionePrevista) AndAlso Not Utility.IsDate(TestCommessa.DataFineProgettazionePrevista) Then
                        DataDocumentoInizio = TestCommessa.DataInizioProgettazionePrevista
                        DataDocumentoFine = TestCommessa.DataInizioProgettazionePrevista
                    ElseIf Not Utility.IsDate(TestCommessa.DataInizioProgettazionePrevista) AndAlso Utility.IsDate(TestCommessa.DataFineProgettazionePrevista) Then
                        DataDocumentoInizio = TestCommessa.DataFineProgettazionePrevista
                        DataDocumentoFine = TestCommessa.DataFineProgettazionePrevista
                    End If
                Case FunzioniAnagrafiche.TipoReparto.Montaggio
                    If Utility.IsDate(TestCommessa.DataInizioMontaggioPrevista) AndAlso Utility.IsDate(TestCommessa.DataFineMontaggioPrevista) Then
                        DataDocumentoInizio = TestCommessa.DataInizioMontaggioPrevista
                        DataDocumentoFine = TestCommessa.DataFineMontaggioPrevista
                    ElseIf Utility.IsDate(TestCommessa.DataInizioMontaggioPrevista) AndAlso Not Utility.IsDate(TestCommessa.DataFineMontaggioPrevista) Then
                        DataDocumentoInizio = TestCommessa.DataInizioMontaggioPrevista
                        DataDocumentoFine = TestCommessa.DataInizioMontaggioPrevista
                    ElseIf Not Utility.IsDate(TestCommessa.DataInizioMontaggioPrevista) AndAlso Utility.IsDate(TestCommessa.DataFineMontaggioPrevista) Then
                        DataDocumentoInizio = TestCommessa.DataFineMontaggioPrevista
                        DataDocumentoFine = TestCommessa.DataFineMontaggioPrevista
                    End If
                End Select
            End If

            'inserisco la fase
            Dim ChiaveFase As Integer = 0
            ' An existing phase with the work centre's phase code on this order is reused, so
            ' repeated recordings do not add duplicate phases.
            Dim FaseProduzione = RecuperaFasediProduzioneDaOrdineECodiceFase(DBdata, DBdataTran, ChiaveOrdine, ImpiantoProduzione.FaseAssegnata)

            If FaseProduzione.Chiave <= 0 Then
                ' A new phase carries the product, quantity, cost item, work centre, line,
                ' department and the dates chosen above.
                ChiaveFase = InserisciFaseDiProduzione(DBdata, DBdataTran, ChiaveOrdine, ImpiantoProduzione.FaseAssegnata,
                                                       DatiProdotto.Codice, DatiProdotto.UnitaMisura, QuantitaRilevazione,
                                                       CodiceCommessa, ChiaveComponente, DatiFase.VoceDiCosto,
                                                       ImpiantoProduzione.Codice, "", 0, 0, False, LineaProduzione,
                                                       ImpiantoProduzione.Reparto, DataDocumentoInizio, DataDocumentoFine, "", "",
                                                       True, 0, 0, 0, 0, If(DatiFase.NomePrgPrz, "").Trim)
                If ChiaveFase <= 0 Then Throw New Exception("er_InserisciFaseDiProduzione")
            Else
                ChiaveFase = FaseProduzione.Chiave
            End If

            'Inserisco il programma produzione
            Dim ChiaveProgramma As Integer = 0
            Dim ProgrammiProduzione = RecuperaProgrammaProduzioneDaChiaveFase(DBdata, DBdataTran, ChiaveFase)
            ' Only a programme whose Ordine equals "1" counts; when several match, the first one's
            ' key is taken.
            If ProgrammiProduzione.Cast(Of ProgrammaProduzione)().Where(Function(NumOrdine) NumOrdine.Ordine = "1").Count > 0 Then
                ChiaveProgramma = ProgrammiProduzione.Cast(Of ProgrammaProduzione)().Where(Function(NumOrdine) NumOrdine.Ordine = "1")(0).Chiave
            Else
                ' The new programme spans the recorded start and end times and is inserted
                ' directly in the confirmed state.
                ChiaveProgramma = InserisciProgrammaProduzione(DBdataRead, DBdata, DBdataTran, ChiaveOrdine, ChiaveFase,
                                                               DatiProdotto.Codice, DatiProdotto.UnitaMisura, QuantitaRilevazione,
                                                               ImpiantoProduzione.Codice, LineaProduzione, ImpiantoProduzione.Reparto,
                                                               DataOraInizio, DataOraFine, "", 0, 0, "", False,
                                                               StatoOrdineProduzione.Confermato, False, False, False, 1)
                If ChiaveProgramma <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione")
            End If

            'Inserisco la rilevazione ore
            Dim OreLavorate As Double = 0
            ' Hours are computed only for a valid end date past year 1, so an unset Date leaves 0.
            ' For example, 08:00 to 12:30 gives 4.5.
            If Utility.IsDate(DataOraFine.ToString("yyyyMMdd")) AndAlso DataOraFine.Year > 1 Then OreLavorate =
                DataOraFine.Subtract(DataOraInizio).TotalHours
            ' Operators and pause minutes are fixed at 0 here and passed as they are to the cost
            ' calculation and to the hours record.
            Dim NumeroOperatori As Integer = 0
            Dim MinutiPausa As Integer = 0
            Dim CostoManodopera As Decimal = 0
            ' CostoManodopera is filled by reference from the employee and work centre; a False
            ' result aborts the recording.
            If Not CalcolaCostoOrarioManodoperaRilevazione(DBdata, DBdataTran, DBdataRead, 1, CodiceDipendente,
                                                           ImpiantoProduzione, CostoManodopera) Then _
                Throw New Exception("er_CalcolaCostoOrarioManodoperaRilevazione")
            ' The returned machine cost uses -1 to signal failure, which is checked on the next
            ' line.
            Dim CostoMacchina As Decimal = CalcolaCostiRilevazione(OreLavorate, ImpiantoProduzione.CostoOrarioMacchina,
                                                                   NumeroOperatori, CostoManodopera, MinutiPausa)
            If CostoMacchina = -1 Then Throw New Exception("er_CalcolaCostiRilevazione")
            ' Converts the product's unit weight and multiplies it by the recorded quantity,
            ' giving the total weight stored on the hours record.
            Dim PesoEfficace As Decimal = Utility.ConversionePesoProdotti(DBdataRead, DatiProdotto.UnitaMisuraPeso,
                                                                          DatiProdotto.Peso) * QuantitaRilevazione

            ' Ties the hours to the order, phase and programme keys resolved above, together with
            ' the computed hours, costs, weight, line, department and site.
            Dim ChiaveRilevazione = InserisciRilevazioneOre_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveFase,
                                                                 ChiaveProgramma, CodiceProdotto, DataOraInizio,
                                                                 DataOraFine, CodiceDipendente, ImpiantoProduzione.Codice,
                                                                 QuantitaRilevazione, 0, 0,
                                                                 ImpiantoProduzione.CostoOrarioMacchina, CodiceCommessa,
                                                                 ChiaveComponente, OreLavorate, CostoMacchina, Nota,
                                                                 MinutiPausa, 0, 0, 0, LineaProduzione, ImpiantoProduzione.Reparto,
                                                                 NumeroOperatori, PesoEfficace, CostoManodopera,
                                                                 ImpiantoProduzione.Sede)
            ' Only a positive key counts as success; it is also the value this method returns.
            If ChiaveRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre_Dati")

            ' Warehouse and request updates happen only on the component path, and only when the
            ' phase is marked as closing production.
            If DatiComponente.Chiave > 0 Then
                If DatiFase.ChiusuraProduzione Then
                    ' A component quantity above the job quantity triggers a production deposit;
                    ' otherwise existing movements are repriced and in-process stock is reduced.
                    If DatiComponente.Quantita > DatiComponente.QuantitaInCommessa Then
                        Dim PrezzoTotaleRilevazioni As Double = CalcolaPrezzoTotaleRilevazioniSuComponente(DBdata, DBdataTran, CodiceCommessa, ChiaveComponente)
                        If PrezzoTotaleRilevazioni = -1 Then Throw New Exception("er_CalcolaPrezzoTotaleRilevazioniSuComponente")
                        ' The average unit price spreads the component's total recorded cost over
                        ' its quantity, e.g. 300 over 4 pieces gives 75.
                        Dim PrezzoUnitarioMedio As Double = PrezzoTotaleRilevazioni / DatiComponente.Quantita

                        ' A row inserted during this call was never loaded, so it is read back to
                        ' supply NumeroOrdine, DataOrdine and Magazzino to the movement.
                        If RigaOrdineProduzione.Chiave <= 0 Then
                            RigaOrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If RigaOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                        End If

                        ' Posts a production deposit of the whole component quantity at the
                        ' average price, referencing the order row as both order and row key.
                        Dim ChiaveMovimento = ServizioMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, Magazzino.Codice, DatiComponente.Prodotto, FunzioniMagazzino.ComportamentoCausale.VersamentoDaProduzione,
                                                                                                                    DatiComponente.UnitaMisura, DatiComponente.Quantita, PrezzoUnitarioMedio, Date.Now.ToString("yyyyMMdd"), "", "",
                                                                                                                    0, 0, "", 0, TipoDDT.NonDefinito, ChiaveOrdine, ChiaveOrdine, RigaOrdineProduzione.NumeroOrdine, RigaOrdineProduzione.DataOrdine, TipoOrdine.OrdineProduzione, 0, 0 _
                                                                                                                    , TipoFattura.NonDefinito, "", 0, CodiceCommessa, 0, 0, DatiFase.VoceDiCosto, 0, 0, 0, 0, "", RigaOrdineProduzione.Magazzino, "", DatiComponente.Chiave)
                        If ChiaveMovimento <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                        ' Collects the requests linked to this production order row; each one gets
                        ' a job-load movement and progress updates.
                        Dim Richieste = ServizioRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, ChiaveOrdine, TipoOrdine.OrdineProduzione)

                        For Each Richiesta As FunzioniRichieste.RichiestaRigaOrdineLegame In Richieste
                            Dim ParRich = ServizioRichieste.RecuperaRichiesta(DBdata, DBdataTran, Richiesta.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If ParRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta_" & Richiesta.ChiaveRichiesta)

                            ' ChiaveMovimento is overwritten on each pass, so the first load links
                            ' to the deposit and each later load links to the movement made in the
                            ' previous pass.
                            ChiaveMovimento = ServizioMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, Magazzino.Codice, DatiComponente.Prodotto,
                                                                                                                   FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa, DatiComponente.UnitaMisura,
                                                                                                                   DatiComponente.Quantita, PrezzoUnitarioMedio, Date.Now.ToString("yyyyMMdd"), "", "",
                                                                                                                   0, 0, "", 0, TipoDDT.NonDefinito, 0, 0, "", 0, TipoOrdine.NonDefinito, 0, 0 _
                                                                                                                   , TipoFattura.NonDefinito, "", 0, ParRich.CodiceCommessa, ParRich.ChiaveDettaglioRigaCommessa, ChiaveMovimento, DatiFase.VoceDiCosto, 0, 0, 0, 0, "", "", "", ParRich.ChiaveDettaglioRigaCommessa)
                            If ChiaveMovimento <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                            ' Passes False in the position where the other branch passes True,
                            ' with the full component quantity as the progress amount.
                            If Not ServizioRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, ParRich.Chiave, DatiComponente.Quantita,
                                                                                                 Date.Now.ToString("yyyyMMdd"), TipoOrdine.OrdineProduzione,
                                                                                                 False, -1, False, False, False) _
                                Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")

                            ' Writes the order row reference onto the job row each request points
                            ' to.
                            If Not ServizioCommesse.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True,
                                                                                                  ParRich.ChiaveDettaglioRigaCommessa,
                                                                                                  ChiaveOrdine, ChiaveOrdine, TipoOrdine.OrdineProduzione) _
                                Then Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                        Next
                    Else
                        ' The same average-price computation as the other branch, here used to
                        ' reprice movements that already exist.
                        Dim PrezzoTotaleRilevazioni As Double = CalcolaPrezzoTotaleRilevazioniSuComponente(DBdata, DBdataTran, CodiceCommessa, ChiaveComponente)
                        If PrezzoTotaleRilevazioni = -1 Then Throw New Exception("er_CalcolaPrezzoTotaleRilevazioniSuComponente")
                        Dim PrezzoUnitarioMedio As Double = PrezzoTotaleRilevazioni / DatiComponente.Quantita

                        ' Every movement already tied to this production order row gets the new
                        ' average unit price, so its value follows the latest recorded costs.
                        Dim Movimenti = ServizioMagazzino.RecuperaMovimentiMagazzinoDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveOrdine, ChiaveOrdine, TipoOrdine.OrdineProduzione)
                        For Each Mov As FunzioniMagazzino.MovimentoMagazzino In Movimenti
                            If Not ServizioMagazzino.ModificaPrezzoMovimentoMagazzino(DBdata, DBdataTran, Mov.Chiave, PrezzoUnitarioMedio) Then Throw New Exception("er_ModificaPrezzoMovimentoMagazzino")
                        Next

                        'scarico la giacenza in lavorazione
                        Dim PianoGiacenza = ServizioMagazzino.RecuperaGiacenzaProdotto(DBdata, DBdataTran, Magazzino.Codice, DatiComponente.Prodotto, Nothing, Nothing, Nothing, False)
                        ' Stock in process is reduced by the component quantity only when it at
                        ' least covers the job quantity, e.g. 5 in process against 4 in the job
                        ' lowers it by the component quantity.
                        If PianoGiacenza.QuantitaInLavorazione >= DatiComponente.QuantitaInCommessa Then
                            If Not ServizioMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino.Codice, DatiComponente.Prodotto, -DatiComponente.Quantita,
                                                                              FunzioniMagazzino.TipologiaGiacenza.InLavorazione, True, Integer.Parse(Date.Now.ToString("yyyyMMdd"))) _
                            Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                        End If

                        ' The same request loop as the other branch, without new movements; the
                        ' progress update depends on the stock check made above.
                        Dim Richieste = ServizioRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, ChiaveOrdine, TipoOrdine.OrdineProduzione)

                        For Each Richiesta As FunzioniRichieste.RichiestaRigaOrdineLegame In Richieste
                            Dim ParRich = ServizioRichieste.RecuperaRichiesta(DBdata, DBdataTran, Richiesta.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If ParRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta_" & Richiesta.ChiaveRichiesta)

                            'se esaurisco la quantità del componente aggiorno la quantità evadibile e la data di esaurimento.
                            If PianoGiacenza.QuantitaInLavorazione >= DatiComponente.QuantitaInCommessa Then
                                ' Passes True where the deposit branch passes False; it runs only
                                ' when the stock condition above held.
                                If Not ServizioRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, ParRich.Chiave, DatiComponente.Quantita,
                                                                                                     Date.Now.ToString("yyyyMMdd"), TipoOrdine.OrdineProduzione, True,
                                                                                                     -1, False, False, False) _
                                    Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                            End If

                            ' Runs for every linked request, whether or not the progress update
                            ' ran.
                            If Not ServizioCommesse.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True,
                                                                                                  ParRich.ChiaveDettaglioRigaCommessa,
                                                                                                  ChiaveOrdine, ChiaveOrdine, TipoOrdine.OrdineProduzione) Then Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                        Next
                    End If
                End If
            End If

            ' Reached only after every required step succeeded; the caller's transaction remains
            ' open for it to commit.
            Return ChiaveRilevazione
        Catch ex As Exception
            ' Every error code thrown above ends here: it is logged with the current user, and -1
            ' is the single failure value callers see.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <param name="DBdata">Connessione dati aperta</param>
    ''' <param name="DBdataTran">Transazione aperta sulla connessione dati</param>
    Public Function InserisciRilevazioneOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                            ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer,
                                            ByVal ChiaveProgramma As Integer, ByVal CodiceProdotto As String,
                                            ByVal DataOraInizio As Date, ByVal DataOraFine As Date,
                                            ByVal CodiceDipendente As String, ByVal CodiceCentroDiLavoro As String,
                                            ByVal Nota As String, ByVal NumDipendenti As Decimal,
                                            ByVal TotaleDifettosita As Integer, ByVal TotOrePausaOr As Decimal,
                                            ByVal TotOrePausaSt As Decimal, ByVal LineaProduzione As String,
                                            ByVal Reparto As String, ByVal NumeroMacchine As Decimal,
                                            ByVal CodiceCommessa As String, ByVal AggProgramma As Boolean,
                                            ByVal AggFase As Boolean, ByVal AggOrdine As Boolean) As Integer
        ' A private read connection on the company database is opened here, so callers pass only
        ' the data connection and transaction.
        Dim DBdataRead As New OdbcConnection
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' Delegates to the InserisciRilevazioneOre overload that also takes the read
            ' connection, passing every argument through in order.
            Dim ChiaveRilevazione = InserisciRilevazioneOre(DBdata, DBdataTran, DBdataRead, ChiaveOrdine, ChiaveFase, ChiaveProgramma, CodiceProdotto,
                                                            DataOraInizio, DataOraFine, CodiceDipendente, CodiceCentroDiLavoro, Nota,
                                                            NumDipendenti, TotaleDifettosita, TotOrePausaOr, TotOrePausaSt, LineaProduzione, Reparto, NumeroMacchine,
                                                            CodiceCommessa, AggProgramma, AggFase, AggOrdine)
            ' A non-positive key from the overload is turned into an error naming the order key,
            ' so the log shows which order failed.
            If ChiaveRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre_Dati_KOrdine_" & ChiaveOrdine)

            DBdataRead.Close()

            Return ChiaveRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the read connection on both the success and failure paths unless it is
            ' already closed.
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try

    End Function

End Class
