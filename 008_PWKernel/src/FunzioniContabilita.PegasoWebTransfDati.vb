' Posts one sales invoice as general-ledger (COGE) and analytic (COAN) journal records, all inside
' the caller's ODBC transaction, and returns the key of the registration it creates. Master data
' is checked first; then the invoice's customer, counterpart and tax rows become journal records
' that share a running record number and link to the key of the customer header record. Analytic
' rows are posted against that same key and then corrected so their per-account totals match the
' ledger. Withholding tax, accrual/deferral headers and, for invoices still to be issued, a
' separate transfer registration follow in that order. Validation failures raise JobException, and
' any other error is logged and turns into -1.
Imports System.Data.Odbc
Imports System.Web
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniAnagraficheCoge
Imports PWKernel.FunzioniModalitaPagamento
Imports PWKernel.FunzioniNoteCategorie
Imports TelnoVan.Exceptions
Imports FileManager

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Writes use DBdata inside DBdataTran, while master-data lookups use DBDataRead; the caller
    ''' owns the transaction and decides whether to commit or roll back. ContaRegistrazioni is the
    ''' registration number on every record of the main registration. It is passed by value, so the
    ''' increment made for the transfer registration stays local. Errore is set only when the
    ''' causale requires a VAT register it lacks. JobInfoParams is the caller's own list and gains
    ''' entries before each throw. The result is the key of the last customer header written, 0 if
    ''' none was written, or -1 after an unexpected error.
    ''' </summary>
    Private Function PegasoWeb_Transf_Dati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                 ByRef DBDataRead As System.Data.Odbc.OdbcConnection, _
                                          ByVal TestataFattura As TestataFatturaVendita, _
                                          ByVal HashAssoggettamentoFiscale As System.Collections.SortedList, _
                                          ByVal hashNazioni As System.Collections.SortedList, _
                                          ByVal HashRegIva As Generic.Dictionary(Of String, RegistroIVA), _
                                          ByVal ObjClieFatt As AnagraficaElementi, _
                                          ByVal ObjIntestatario As AnagraficaElementi, _
                                          ByVal ContaRegistrazioni As Integer, _
                                          ByVal ObjCausaleVendita As CausaleVendita, _
                                          ByVal ObjCausaleCont As CausaleContabile, _
                                          ByVal NumProtocolloIva As String, _
                                          ByRef Errore As String, _
                                          ByVal ChiaveTask As Integer, _
                                          ByVal JobInfoParams As List(Of JobInfoParam)) As Integer

        ' The two Catch blocks split errors: a JobException is logged and rethrown to the caller,
        ' while every other exception is logged and swallowed, so for those the caller sees only
        ' the -1 result.
        Try
            'RECUPERO TUTTE LE PARAMETRIZZAZIONI CONTABILI NECESSARIE
            Dim ResultKReg As Integer = 0
            Dim paramCoge As Generic.Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            ' ParametersGest supplies the DATACOMPIVACOGE value that decides which date becomes
            ' the VAT competence date of each record.
            Dim ParametersGest As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            ' Each helper is built on this object's Login. Their lookups return objects whose
            ' blank Codice is read below as "not found", rather than Nothing.
            Dim FunFatt As FunzioniFattureVendita = New FunzioniFattureVendita(Me.Login)
            Dim FunMod As FunzioniModalitaPagamento = New FunzioniModalitaPagamento(Me.Login)
            Dim FunEle As FunzioniElementi = New FunzioniElementi(Me.Login)
            Dim FunProd As FunzioniProdotti = New FunzioniProdotti(Me.Login)
            Dim FunDDTVen As FunzioniDDTVendita = New FunzioniDDTVendita(Me.Login)
            Dim FunOrdv As FunzioniOrdiniVendita = New FunzioniOrdiniVendita(Me.Login)
            Dim FunPegaso As FunzioniPegasoWeb = New FunzioniPegasoWeb(Me.Login)
            Dim FunCont As FunzioniAnagraficheCoge = New FunzioniAnagraficheCoge(Me.Login)
            Dim ComCoGePegaso As System.Data.Odbc.OdbcCommand = Nothing
            ' HashVal holds default accounting values read by key further down: the to-be-issued
            ' note and invoice accounts, the purchase VAT account CIVAACQ, the withholding account
            ' CIRPEF and the transfer causale CAUSCONTFATTDAEMET. Each lookup first checks
            ' ContainsKey and then checks that the trimmed value is not blank.
            Dim HashVal As Hashtable = FunPegaso.RecuperaHashValoriDefConta(DBDataRead)

            'CONTROLLO CHE SIA STATA DEFINITA IN LOGINDATA LA NAZIONE DI DEFAULT DELL'AZIENDA
            If Me.Login.NazioneAzienda = "" Then
                ' The company nation is the key used to read the fallback currency from
                ' hashNazioni. A blank value stops the job with a warning before any record is
                ' written.
                Throw New JobException("er_login.NAZIONE", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If

            'MODALITA' DI PAGAMENTO
            Dim ObjModPag As ModalitaPagamento = FunMod.RecuperaModalitaPagamento(DBDataRead, TestataFattura.ModalitaPagamento, False)
            ' An unknown payment code comes back with a blank Codice, and the invoice's own code
            ' is added to the error parameters. The resolved code is stamped on every record of
            ' the main registration.
            If (ObjModPag.Codice Is Nothing OrElse ObjModPag.Codice.Trim = "") Then
                JobInfoParams.Add(New JobInfoParam("MODPAG", TestataFattura.ModalitaPagamento))
                Throw New JobException("er_ModalitaPagamento", JobInfoParams)
            End If

            ' ObjAssFiscIva is reused as a scratch variable by both VAT loops. ObjRegIva starts
            ' empty and stays empty when the causale's register code is not a key of HashRegIva.
            Dim ObjAssFiscIva As New AssoggettamentoFiscale
            Dim ObjRegIva As New RegistroIVA
            Dim ObjCauscont As CausaleContabile = ObjCausaleCont
            ' A register found in the dictionary must carry a code. A missing key is not an error
            ' at this point; the mandatory-register check that follows decides whether it matters.
            If HashRegIva.ContainsKey(ObjCauscont.CodRegIva) Then
                ObjRegIva = HashRegIva(ObjCauscont.CodRegIva)
                If ObjRegIva.Codice Is Nothing OrElse ObjRegIva.Codice.Trim = "" Then
                    JobInfoParams.Add(New JobInfoParam("CODREGIVA", ObjCauscont.CodRegIva))
                    Throw New JobException("er_HashRegistri", JobInfoParams)
                End If
            End If

            ' Only causali flagged ObbRegIvainRegi require a register. For any other causale an
            ' empty register is accepted, and its blank code and type are simply passed on every
            ' record.
            If ObjCauscont.ObbRegIvainRegi AndAlso (ObjRegIva.Codice Is Nothing OrElse ObjRegIva.Codice.Trim = "") Then
                Errore = "at_obbligatorioregiva"
                JobInfoParams.Add(New JobInfoParam("CAUSCONT", ObjCauscont.Codice))
                Throw New JobException("er_ObbligatorioRegIva", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If

            ' objNazAzi is read only to supply the currency when the invoice has none.
            Dim objNazAzi As Nazione = DirectCast(hashNazioni(Me.Login.NazioneAzienda), Nazione)

            'GESTIONE COGE FATTURA
            Dim ListaCoGeFatt As ArrayList = FunFatt.RecuperaListaCoGeFattura(DBdata, DBdataTran, TestataFattura.Chiave)
            ' Both ledger lists are mandatory. An invoice with no COGE rows, or with no tax rows,
            ' ends the job with a warning before anything is posted.
            If ListaCoGeFatt Is Nothing OrElse Not ListaCoGeFatt.Count > 0 Then
                Throw New JobException("er_RecuperaListaCoGeFattura", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If

            ' Tax rows feed the reverse-charge pre-scan and the VAT records. Each tax row carries
            ' a VAT code, a VAT account, the taxable amount, the tax, and the currency values of
            ' both.
            Dim ListaCoGeImpFat As ArrayList = FunFatt.RecuperaListaCoGeImposteFat(DBdata, DBdataTran, TestataFattura.Chiave)
            If ListaCoGeImpFat Is Nothing OrElse Not ListaCoGeImpFat.Count > 0 Then
                Throw New JobException("er_RecuperaListaCoGeImposteFat", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If

            'GESTIONE COAN FATTURA
            Dim ListaCoAnFatt As ArrayList = Nothing
            ' Analytic rows are loaded only when the causale does not exclude analytics. When
            ' analytics is excluded, ListaCoAnFatt stays Nothing, and the whole COAN section and
            ' its reconciliation with the ledger are skipped.
            If Not ObjCauscont.EscludiAnalitica Then
                ListaCoAnFatt = FunFatt.RecuperaListaCoAnFattura(DBdata, DBdataTran, TestataFattura.Chiave)
                If ListaCoAnFatt Is Nothing OrElse Not ListaCoAnFatt.Count > 0 Then
                    Throw New JobException("er_RecuperaListaCOANFattura", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                End If
            End If

            'CONTROLLO SE TRA LE IMPOSTE DELLA FATTURA C'E' UN'IVA IN REVERSE CHARGE
            Dim IVAVAReverseCh As Boolean = False
            ' This pre-scan finds out whether any tax row is reverse charge, so that the intra
            ' causale can be loaded and validated before posting starts. It also stops at once on
            ' a VAT code whose fiscal subjection has no code.
            If Not ListaCoGeImpFat Is Nothing AndAlso ListaCoGeImpFat.Count > 0 Then
                For Each rigaCoge As CoGeImposteFat In ListaCoGeImpFat
                    ObjAssFiscIva = DirectCast(HashAssoggettamentoFiscale(rigaCoge.CodIva), AssoggettamentoFiscale)
                    If (ObjAssFiscIva.Codice Is Nothing OrElse ObjAssFiscIva.Codice.Trim = "") Then
                        JobInfoParams.Add(New JobInfoParam("CODIVA", rigaCoge.CodIva))
                        Throw New JobException("er_RecuperaAssoggettamentoFiscale", JobInfoParams)
                    End If
                    ' The loop exits at the first reverse-charge row. Any reverse-charge row met
                    ' later in the VAT loop therefore implies that CausContIntra was loaded here.
                    If ObjAssFiscIva.ReverseCharge = True Then
                        IVAVAReverseCh = True
                        Exit For
                    End If
                Next
            End If

            ' CausContIntra stays an empty object when no tax row is reverse charge. Its counter
            ' type and codes are read only in the reverse-charge branch of the VAT loop.
            Dim CausContIntra As New CausaleContabile
            If IVAVAReverseCh Then
                CausContIntra = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, If(ObjCausaleCont.CausaleFiscIntra, "").Trim)
                If CausContIntra.Codice Is Nothing OrElse CausContIntra.Codice.Trim = "" Then
                    JobInfoParams.Add(New JobInfoParam("CAUSALEFISCINTRA", ObjCausaleCont.CausaleFiscIntra))
                    Throw New JobException("er_RecuperaCausaleContabile", JobInfoParams)
                End If
            End If

            ' The customer side takes the causale's sign and every counterpart takes the opposite.
            ' For a Positivo causale, the customer is Positivo and the counterparts are Negativo;
            ' a Negativo causale gives the reverse. Any other sign value leaves both sides equal
            ' to the causale's sign.
            Dim TipoSegnoCliente As SegnoRecord
            TipoSegnoCliente = ObjCauscont.Segno
            Dim TipoSegnoContropartita As SegnoRecord
            TipoSegnoContropartita = ObjCauscont.Segno
            Dim ContoCliente As String = ""
            Select Case TipoSegnoCliente
                Case SegnoRecord.Positivo
                    TipoSegnoContropartita = SegnoRecord.Negativo
                Case SegnoRecord.Negativo
                    TipoSegnoContropartita = SegnoRecord.Positivo
            End Select
            ' NumRecord is the ordinal of each record within the registration. It rises after
            ' every record written, and it is shared by the COGE, VAT and withholding records, so
            ' all of them number consecutively.
            Dim NumRecord As Integer = 1
            Dim NumPartita As String = ""
            Dim TotaleImporto As Decimal = 0
            Dim TotaleImportoVA As Decimal = 0
            Dim TotImportoSC As Decimal = 0
            Dim TotImportoSCVA As Decimal = 0
            Dim CodValuta As String = ""
            Dim DescContoCliente As String = ""
            ' The same header note goes on every record of the main registration, until the
            ' withholding section replaces it with its own text.
            Dim NoteTestata As String = "NS. FT. " & ObjClieFatt.RagioneSociale & ""
            Dim ModPagRegistraz As String = ObjModPag.Codice
            ' The currency is chosen in this order: the invoice's own currency, then the currency
            ' of the company nation, otherwise an error. CodValuta is also compared with the
            ' company currency to decide whether reverse-charge and withholding amounts need
            ' converting.
            If Not If(TestataFattura.Valuta, "").Trim = "" Then
                CodValuta = TestataFattura.Valuta
            ElseIf Not If(objNazAzi.CodiceValuta, "").Trim = "" Then
                CodValuta = objNazAzi.CodiceValuta
            Else
                'SE NON E' STATA SPECIFICATA NESSUNA VALUTA NELLA FATTURA NE' NELLA NAZIONE E' UN ERRORE
                Throw New JobException("er_Valuta", JobInfoParams)
            End If
            ' The exchange rate divides company-currency amounts to give currency amounts. For
            ' example, 220 at a rate of 1.1 gives 200.00.
            Dim CambioFattura As Decimal = TestataFattura.Cambio

            'IMP 5895 Gestione Data Competenza IVA
            Dim DataCompIva As Integer = TestataFattura.DataCompetenza
            ' DataCompIva starts as the invoice's competence date. Only a DATACOMPIVACOGE value
            ' equal to TipoDataCompetenzaIVA.DataFattura switches it to the invoice date; the
            ' other two recognised values, and any unrecognised value, keep the competence date.
            ' The result goes on every record of the main registration.
            If ParametersGest.ContainsKey("DATACOMPIVACOGE") AndAlso Not (ParametersGest("DATACOMPIVACOGE") Is Nothing OrElse ParametersGest("DATACOMPIVACOGE").Trim = "") Then
                Select Case If(ParametersGest("DATACOMPIVACOGE"), "").Trim
                    Case TipoDataCompetenzaIVA.DataFineCompetenza
                        DataCompIva = TestataFattura.DataCompetenza
                    Case TipoDataCompetenzaIVA.DataFattura
                        DataCompIva = TestataFattura.DataFattura
                    Case TipoDataCompetenzaIVA.DataInizioCompetenza
                        DataCompIva = TestataFattura.DataCompetenza
                End Select
            End If

            'CONTROLLO SE NELLA FATTURA OLTRE AI PRODOTTI CI SONO DEI RATEI RISCONTI
            Dim ListaRateiRiscontiIn As ArrayList = FunFatt.RecuperaListaRateiRiscontiDaKFatt(DBDataRead, TestataFattura.Chiave)
            ' Any accrual/deferral row on the invoice sets IsSottocosto. The flag is passed on the
            ' customer header record and later opens the accrual/deferral section.
            Dim KRatRisSottocosto As Integer = 0
            Dim IsSottocosto As Boolean = False
            If Not ListaRateiRiscontiIn Is Nothing AndAlso ListaRateiRiscontiIn.Count > 0 Then
                IsSottocosto = True
            End If
            ' These hold analytic totals keyed "account;sign". The first pair sums the ledger
            ' counterparts posted on analytic accounts, and the second pair sums the analytic
            ' records actually written. Comparing the two pairs drives the correction step.
            ' Company-currency and currency amounts are kept apart throughout.
            Dim HashTotContiAnalitica As Hashtable = New Hashtable
            Dim HashTotContiAnaliticaVA As Hashtable = New Hashtable
            Dim HashTotContropAnalitica As Hashtable = New Hashtable
            Dim HashTotContropAnaliticaVA As Hashtable = New Hashtable
            Dim ObjConto As Conto = Nothing
            ' For an invoice still to be issued, these sum every counterpart amount. They become
            ' the header amount of the transfer registration.
            Dim ImportoDaSC As Decimal = 0
            Dim ImportoVADaSC As Decimal = 0
            ' These hold the redirected amounts per original counterpart account. Each key becomes
            ' one counterpart record of the transfer registration.
            Dim HashTotContrFatDaEmettere As Hashtable = New Hashtable
            Dim HashTotContrFatDaEmettereVA As Hashtable = New Hashtable

            ' These are the two target accounts for invoices still to be issued. ContoNoteDaEmet
            ' takes counterparts on analytic accounts, and ContoNoteDaEmetNA takes non-analytic
            ' accounts and elements. Either one stays blank when its default value is missing.
            Dim ContoNoteDaEmet As String = ""
            Dim ContoNoteDaEmetNA As String = ""
            'controlliamo se la fattura da emettere e' di anno diverso da quello della fattura originale
            Dim DataCompiFattOrig As Date = Date.ParseExact(TestataFattura.DataFattura.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataCompiFatDaEmettere As Date = DataCompiFattOrig

            If TestataFattura.FattDaEmettere Then
                DataCompiFatDaEmettere = Date.ParseExact(TestataFattura.DataFattDaEmettere.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If
            ' Two tests choose among the default keys. A year that differs between the invoice
            ' date and the to-be-issued date selects the keys ending in LP. A Negativo customer
            ' sign selects the CONTONOTE keys instead of the CONTOFATT keys. For example, a
            ' Positivo causale in the same year reads CONTOFATTDAEMET and CONTOFATTDAEMETNA.
            If Not DataCompiFattOrig.Year = DataCompiFatDaEmettere.Year Then
                If TipoSegnoCliente = SegnoRecord.Negativo Then
                    If HashVal.ContainsKey("CONTONOTEDAEMETLP") AndAlso (HashVal("CONTONOTEDAEMETLP") & "").trim <> "" Then
                        ContoNoteDaEmet = (HashVal("CONTONOTEDAEMETLP") & "").trim
                    End If
                Else
                    'positivo 
                    If HashVal.ContainsKey("CONTOFATTDAEMETLP") AndAlso (HashVal("CONTOFATTDAEMETLP") & "").trim <> "" Then
                        ContoNoteDaEmet = (HashVal("CONTOFATTDAEMETLP") & "").trim
                    End If
                End If
                If TipoSegnoCliente = SegnoRecord.Negativo Then
                    If HashVal.ContainsKey("CONTONOTEDAEMETNALP") AndAlso (HashVal("CONTONOTEDAEMETNALP") & "").trim <> "" Then
                        ContoNoteDaEmetNA = (HashVal("CONTONOTEDAEMETNALP") & "").trim
                    End If
                Else
                    'positivo 
                    If HashVal.ContainsKey("CONTOFATTDAEMETNALP") AndAlso (HashVal("CONTOFATTDAEMETNALP") & "").trim <> "" Then
                        ContoNoteDaEmetNA = (HashVal("CONTOFATTDAEMETNALP") & "").trim
                    End If
                End If
            Else
                ' The same-year branch uses the same sign rule, but with the keys that have no LP
                ' suffix.
                If TipoSegnoCliente = SegnoRecord.Negativo Then
                    If HashVal.ContainsKey("CONTONOTEDAEMET") AndAlso (HashVal("CONTONOTEDAEMET") & "").trim <> "" Then
                        ContoNoteDaEmet = (HashVal("CONTONOTEDAEMET") & "").trim
                    End If
                Else
                    'positivo    
                    If HashVal.ContainsKey("CONTOFATTDAEMET") AndAlso (HashVal("CONTOFATTDAEMET") & "").trim <> "" Then
                        ContoNoteDaEmet = (HashVal("CONTOFATTDAEMET") & "").trim
                    End If
                End If
                If TipoSegnoCliente = SegnoRecord.Negativo Then
                    If HashVal.ContainsKey("CONTONOTEDAEMETNA") AndAlso (HashVal("CONTONOTEDAEMETNA") & "").trim <> "" Then
                        ContoNoteDaEmetNA = (HashVal("CONTONOTEDAEMETNA") & "").trim
                    End If
                Else
                    'positivo 
                    If HashVal.ContainsKey("CONTOFATTDAEMETNA") AndAlso (HashVal("CONTOFATTDAEMETNA") & "").trim <> "" Then
                        ContoNoteDaEmetNA = (HashVal("CONTOFATTDAEMETNA") & "").trim
                    End If
                End If
            End If

            'IMP 5866 gestione fatture da emettere
            Dim hashTotContrAllaFatDaEmettere As New Dictionary(Of String, String)
            '******************************************************
            '*  INSERISCO I RECORD IN PRIMA NOTA - COGE
            '******************************************************
            If ListaCoGeFatt.Count > 0 Then

                ' Each COGE row is one of two kinds. A customer row (ContoClie set) opens a new
                ' header record. A counterpart row links to the latest header key held in
                ' ResultKReg. Rows are posted in list order, so a counterpart row that comes
                ' before any customer row links to key 0.
                For Each RigaCoge As CoGeFattura In ListaCoGeFatt

                    If Not (RigaCoge.ContoClie Is Nothing OrElse RigaCoge.ContoClie.Trim = "") Then
                        ContoCliente = RigaCoge.ContoClie.Trim
                        'IMP 6630
                        DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, RigaCoge.ContoClie.Trim)

                        ' The header record ("T") carries no VAT code, no VAT amounts and link key
                        ' 0. InserisciRecordGiornale returns the new record's key, and any value
                        ' of 0 or less means failure. ContoCliente keeps the last customer
                        ' account, which the withholding records reuse later.
                        ResultKReg = InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoCliente, False, ContaRegistrazioni, NumRecord, _
                                                    If(ObjCauscont.Codice, "").Trim, "T", NoteTestata, CodValuta, _
                                                    RigaCoge.Importo, _
                                                    RigaCoge.ImportoVa, _
                                                    TestataFattura.Cambio, _
                                                    RigaCoge.ContoClie, _
                                                    TestataFattura.DataFattura, _
                                                    TestataFattura.NumeroFattura, _
                                                    TestataFattura.DataFattura, DataCompIva, ModPagRegistraz, TestataFattura.Chiave, NumProtocolloIva, If(TestataFattura.IdSdi, "").Trim, _
                                                    "", ObjRegIva.Codice, ObjRegIva.TipoRegistro, _
                                                    0, 0, 0, 0, "", 0, 0, IsSottocosto, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCauscont.CodContatoreNumProto, "").Trim)

                        If ResultKReg <= 0 Then
                            'INSERIMENTO FALLITO
                            Throw New JobException("er_inserisciRecordGiornale_TESTATA", JobInfoParams)
                        End If
                        'ATTRIBUISCO LA CHIAVE DELLA REGISTRAZIONE
                        If Not AttribuisciKregTestata(DBdata, DBdataTran, ResultKReg, ResultKReg) Then
                            'ATTRIBUISCI CHIAVI DELLA REGISTRAZIONE FALLITO
                            JobInfoParams.Add(New JobInfoParam("KREG", ResultKReg))
                            JobInfoParams.Add(New JobInfoParam("KREGTESTATA", ResultKReg))
                            Throw New JobException("er_AttribuisciKregTestata", JobInfoParams)
                        End If

                    Else 'SE NON CLIENTE siamo nei mastri

                        'IMP 5866 gestione contropartite nella COGE
                        Dim contropartitaVal As String = ""
                        ' contropartitaVal is the account actually written on the record.
                        ' contropartita is filled only for invoices still to be issued; while it
                        ' is blank, the row stays out of the transfer totals.
                        Dim contropartita As String = ""

                        If TestataFattura.FattDaEmettere Then
                            Dim ContoGeEle As String = ""
                            ' RecuperaContoGeEle sets ContoGeEle to "conto" or "elemento" to
                            ' report which kind of code it found. Its return value is an Object,
                            ' so Codice and UsaAnalitica are resolved late-bound at run time.
                            Dim ContoAnaliticoEle As Object = FunCont.RecuperaContoGeEle(DBDataRead, If(RigaCoge.Contropartita, "").Trim, ContoGeEle, False)
                            ' An analytic account is redirected to ContoNoteDaEmet. A non-analytic
                            ' account, or an element, is redirected to ContoNoteDaEmetNA. Any
                            ' other result leaves both variables blank.
                            If If(ContoGeEle, "").Trim = "conto" Then
                                If (ContoAnaliticoEle.Codice & "").Trim <> "" AndAlso ContoAnaliticoEle.UsaAnalitica Then
                                    'conto gestito in analitica: conto delle note da emettere
                                    contropartitaVal = If(ContoNoteDaEmet, "").Trim
                                    contropartita = If(ContoNoteDaEmet, "").Trim
                                ElseIf (ContoAnaliticoEle.Codice & "").Trim <> "" AndAlso Not ContoAnaliticoEle.UsaAnalitica Then
                                    contropartitaVal = If(ContoNoteDaEmetNA, "").Trim
                                    contropartita = If(ContoNoteDaEmetNA, "").Trim
                                End If
                            ElseIf If(ContoGeEle, "").Trim = "elemento" Then
                                contropartitaVal = If(ContoNoteDaEmetNA, "").Trim
                                contropartita = If(ContoNoteDaEmetNA, "").Trim
                            End If

                            DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(contropartitaVal, "").Trim)
                            ' These amounts are added for every counterpart row of an invoice
                            ' still to be issued, before the record is written and whatever target
                            ' account was chosen.
                            ImportoDaSC = ImportoDaSC + RigaCoge.Importo
                            ImportoVADaSC = ImportoVADaSC + RigaCoge.ImportoVa
                        Else
                            ' An ordinary invoice posts each counterpart to its own account and
                            ' looks up that account's description.
                            contropartitaVal = If(RigaCoge.Contropartita, "").Trim
                            DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(RigaCoge.Contropartita, "").Trim)
                        End If

                        ' Counterpart records ("C") carry the row's VAT code and link to the
                        ' header key ResultKReg. Their sign is the opposite of the customer's, and
                        ' any key of 0 or less is treated as failure.
                        Dim KRegContropartita As Integer = InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoContropartita, False, ContaRegistrazioni, NumRecord, _
                         If(ObjCauscont.Codice, "").Trim, "C", _
                         NoteTestata, _
                         CodValuta, _
                         RigaCoge.Importo, _
                         RigaCoge.ImportoVa, _
                         TestataFattura.Cambio, If(contropartitaVal, "").Trim, _
                         TestataFattura.DataFattura, _
                         TestataFattura.NumeroFattura, _
                         TestataFattura.DataFattura, DataCompIva, ModPagRegistraz, TestataFattura.Chiave, NumProtocolloIva, If(TestataFattura.IdSdi, "").Trim, _
                         RigaCoge.CodIva, ObjRegIva.Codice, ObjRegIva.TipoRegistro, _
                         0, 0, 0, 0, "", 0, ResultKReg, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCauscont.CodContatoreNumProto, "").Trim)
                        If KRegContropartita <= 0 Then
                            'INSERIMENTO FALLITO
                            Throw New JobException("er_inserisciRecordGiornale_CONTROPARTITA", JobInfoParams)
                        End If

                        'se registrazione da emettere la chiave della registrazione in prima nota
                        'va messa in un hash che ha come chiave il conto della contropartita
                        If TestataFattura.FattDaEmettere Then
                            ' The keys of the counterpart records are stored per original account
                            ' as a comma-separated list. For example, two rows on the same account
                            ' with keys 101 and 105 give "101,105". The list is later passed to
                            ' AttribuisciChiaviGiroDaRice together with the key of the matching
                            ' transfer record.
                            If Not hashTotContrAllaFatDaEmettere.ContainsKey(If(RigaCoge.Contropartita, "").Trim) Then
                                hashTotContrAllaFatDaEmettere.Add(If(RigaCoge.Contropartita, "").Trim, KRegContropartita)
                            Else
                                hashTotContrAllaFatDaEmettere(If(RigaCoge.Contropartita, "").Trim) = hashTotContrAllaFatDaEmettere(If(RigaCoge.Contropartita, "").Trim) & "," & KRegContropartita
                            End If
                        End If
                        'FINE IMP 5866
                        'Gestione COAN
                        ObjConto = FunCont.RecuperaConto(DBDataRead, If(RigaCoge.Contropartita, "").Trim, False)
                        ' Ledger-side analytic totals use the original counterpart account, not
                        ' the redirected one, and count only accounts with UsaAnalitica when the
                        ' causale does not exclude analytics. Concatenating the sign writes its
                        ' numeric enum value after the semicolon, which CInt later reads back.
                        If Not ObjCausaleCont.EscludiAnalitica AndAlso Not (ObjConto.Codice Is Nothing OrElse ObjConto.Codice.Trim = "") AndAlso ObjConto.UsaAnalitica Then
                            'ELABORO COAN 
                            If Not HashTotContiAnalitica.ContainsKey(If(RigaCoge.Contropartita, "").Trim & ";" & TipoSegnoContropartita) Then
                                HashTotContiAnalitica.Add(If(ObjConto.Codice, "").Trim & ";" & TipoSegnoContropartita, RigaCoge.Importo)
                            Else
                                HashTotContiAnalitica(If(RigaCoge.Contropartita, "").Trim & ";" & TipoSegnoContropartita) += RigaCoge.Importo
                            End If
                            If Not HashTotContiAnaliticaVA.ContainsKey(If(RigaCoge.Contropartita, "").Trim & ";" & TipoSegnoContropartita) Then
                                HashTotContiAnaliticaVA.Add(If(ObjConto.Codice, "").Trim & ";" & TipoSegnoContropartita, RigaCoge.ImportoVa)
                            Else
                                HashTotContiAnaliticaVA(If(RigaCoge.Contropartita, "").Trim & ";" & TipoSegnoContropartita) += RigaCoge.ImportoVa
                            End If
                        End If
                        'CONTROPARTITE DA GIROCONTARE PER LA FATTURA DA EMETTERE
                        If TestataFattura.FattDaEmettere AndAlso Not (contropartita Is Nothing OrElse contropartita.Trim = "") Then
                            ' Only rows redirected to a to-be-issued account enter these totals.
                            ' Amounts on the same original account are summed, so each account
                            ' produces a single transfer record.
                            If Not HashTotContrFatDaEmettere.ContainsKey(If(RigaCoge.Contropartita, "").Trim) Then
                                HashTotContrFatDaEmettere.Add(If(RigaCoge.Contropartita, "").Trim, RigaCoge.Importo)
                            Else
                                HashTotContrFatDaEmettere(If(RigaCoge.Contropartita, "").Trim) += RigaCoge.Importo
                            End If
                            If Not HashTotContrFatDaEmettereVA.ContainsKey(If(RigaCoge.Contropartita, "").Trim) Then
                                HashTotContrFatDaEmettereVA.Add(If(RigaCoge.Contropartita, "").Trim, RigaCoge.ImportoVa)
                            Else
                                HashTotContrFatDaEmettereVA(If(RigaCoge.Contropartita, "").Trim) += RigaCoge.ImportoVa
                            End If
                        End If
                    End If
                    ' This counter rises for every COGE row, whether customer or counterpart, so
                    ' the VAT records continue the same numbering.
                    NumRecord += 1
                Next

                If ListaCoGeImpFat.Count > 0 Then

                    Dim ImportoTot As Decimal = 0
                    Dim ImportoVeroTot As Decimal = ImportoTot

                    For Each RigaImpFat As CoGeImposteFat In ListaCoGeImpFat

                        ' The counterpart sign is recomputed from the customer sign for each tax
                        ' row, because the reverse-charge branch flips it for its second record.
                        Select Case TipoSegnoCliente
                            Case SegnoRecord.Positivo
                                TipoSegnoContropartita = SegnoRecord.Negativo
                            Case SegnoRecord.Negativo
                                TipoSegnoContropartita = SegnoRecord.Positivo
                        End Select

                        ' Each tax row's VAT code must map to a fiscal subjection that has a code.
                        ' Rows flagged NoIva produce no record.
                        ObjAssFiscIva = DirectCast(HashAssoggettamentoFiscale(RigaImpFat.CodIva), AssoggettamentoFiscale)
                        If (ObjAssFiscIva.Codice Is Nothing OrElse ObjAssFiscIva.Codice.Trim = "") Then
                            JobInfoParams.Add(New JobInfoParam("CODIVA", RigaImpFat.CodIva))
                            Throw New JobException("er_RecuperaAssoggettamentoFiscale", JobInfoParams)
                        End If

                        If Not ObjAssFiscIva.NoIva Then

                            ' Reverse charge posts two VAT records with equal amounts. The first
                            ' goes on the sales VAT account in the causale's register. The second,
                            ' with the opposite sign, goes on a purchase VAT account in the intra
                            ' register and carries its own protocol.
                            If ObjAssFiscIva.ReverseCharge Then
                                'REVERSE CHARGE: IMPOSTA CALCOLATA SULL'IMPONIBILE E DOPPIA REGISTRAZIONE IVA
                                ImportoTot = RigaImpFat.Importo * ObjAssFiscIva.Aliquota / 100
                                ' The tax is computed from the taxable amount instead of being
                                ' read from the row. For example, Importo 1000 at a rate of 22
                                ' gives 220. The currency value equals 220 when the invoice uses
                                ' the company currency; otherwise it is 220 divided by the
                                ' exchange rate, rounded to 2 decimals away from zero.
                                ImportoVeroTot = ImportoTot
                                If Me.Login.ValutaAzienda <> CodValuta Then
                                    ImportoVeroTot = Math.Round(ImportoTot / CambioFattura, 2, MidpointRounding.AwayFromZero)
                                End If
                                DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(RigaImpFat.ContoIva, "").Trim)
                                ' In Visual Basic, Not applies after the comparison, so this test
                                ' fails when the returned key is 0 or less. The record carries the
                                ' taxable amount, the tax, their currency values and the
                                ' non-deductible percentage, and it links to ResultKReg.
                                If Not InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoContropartita, False, ContaRegistrazioni, NumRecord, _
                                                         If(ObjCauscont.Codice, "").Trim, "I", NoteTestata, CodValuta, _
                                                         ImportoTot, ImportoVeroTot, _
                                                         TestataFattura.Cambio, RigaImpFat.ContoIva, _
                                                         TestataFattura.DataFattura, _
                                                         TestataFattura.NumeroFattura, _
                                                         TestataFattura.DataFattura, DataCompIva, ModPagRegistraz, TestataFattura.Chiave, NumProtocolloIva, If(TestataFattura.IdSdi, "").Trim, _
                                                         RigaImpFat.CodIva, ObjRegIva.Codice, _
                                                         ObjRegIva.TipoRegistro, _
                                                         RigaImpFat.Importo, ImportoTot, RigaImpFat.ImportoVa, ImportoVeroTot, "", ObjAssFiscIva.PercIndetr, ResultKReg, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCauscont.CodContatoreNumProto, "").Trim) > 0 Then
                                    'INSERIMENTO FALLITO
                                    Throw New JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If
                                NumRecord += 1
                                'LA SECONDA RIGA E' LA CONTROPARTITA DELL'IVA CON SEGNO OPPOSTO
                                Select Case TipoSegnoContropartita
                                    Case SegnoRecord.Positivo
                                        TipoSegnoContropartita = SegnoRecord.Negativo
                                    Case SegnoRecord.Negativo
                                        TipoSegnoContropartita = SegnoRecord.Positivo
                                End Select
                                Dim RegistroIntra As RegistroIVA = Nothing
                                ' The intra register code comes from the original causale's
                                ' CodRegIvaVenditeXIntra. A blank code stops the job with a
                                ' warning.
                                Dim CodRegIvaIntraPerVenditeUE As String = If(ObjCausaleCont.CodRegIvaVenditeXIntra, "").Trim
                                If CodRegIvaIntraPerVenditeUE Is Nothing OrElse CodRegIvaIntraPerVenditeUE.Trim = "" Then
                                    JobInfoParams.Add(New JobInfoParam("CAUSCONT", ObjCausaleCont.Codice))
                                    Throw New JobException("er_NoCodRegIvaIntra", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                                End If
                                ' A code that is not a key of HashRegIva yields an empty register,
                                ' so the check that follows reports it.
                                RegistroIntra = If(HashRegIva.ContainsKey(If(CodRegIvaIntraPerVenditeUE, "").Trim), HashRegIva(If(CodRegIvaIntraPerVenditeUE, "").Trim), New RegistroIVA)
                                If RegistroIntra.Codice Is Nothing OrElse RegistroIntra.Codice.Trim = "" Then
                                    JobInfoParams.Add(New JobInfoParam("CODREGIVA", CodRegIvaIntraPerVenditeUE))
                                    Throw New JobException("er_RecuperaRegistroIVA", JobInfoParams)
                                End If

                                ' The purchase VAT account comes from the fiscal subjection, with
                                ' the CIVAACQ default as fallback. When both are blank, the job
                                ' stops with a warning.
                                Dim ContoReverseChargeAcq As String = ObjAssFiscIva.ContoStandardAcquisti
                                If ContoReverseChargeAcq.Trim = "" Then
                                    If HashVal.ContainsKey("CIVAACQ") AndAlso (HashVal("CIVAACQ") & "").trim <> "" Then
                                        ContoReverseChargeAcq = (HashVal("CIVAACQ") & "").trim
                                    End If
                                End If
                                If ContoReverseChargeAcq Is Nothing OrElse ContoReverseChargeAcq.Trim = "" Then
                                    Throw New JobException("er_NOContoIvaAcquisto", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                                End If

                                'RECUPERO ULTIMO PROTOCOLLO...
                                Dim ListaProtoUlt As ArrayList = Nothing
                                Dim NumProtocolloIVAUltimo As String = ""
                                ' With an automatic counter on the intra causale, a new protocol
                                ' is computed for the invoice date and checked for uniqueness in
                                ' the journal, within the invoice year taken from the first four
                                ' digits of the yyyyMMdd date. For a purchase-invoice causale, it
                                ' is also checked among invoices. A blank computed protocol skips
                                ' both checks.
                                If CausContIntra.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                                    NumProtocolloIVAUltimo = CalcolaNumProtocollo(DBdata, DBdataTran, CausContIntra, CStr(TestataFattura.DataFattura), "", 0, "", True, False, ListaProtoUlt, "")
                                    If Not (NumProtocolloIVAUltimo Is Nothing OrElse NumProtocolloIVAUltimo.Trim = "") Then
                                        If Not ControllaProtocolloUnivoco(DBdata, DBdataTran, NumProtocolloIVAUltimo, CausContIntra.CodContatoreNumProto, CInt(TestataFattura.DataFattura.ToString.Substring(0, 4)), "DATAREGISTRAZIONE", ResultKReg) Then
                                            Throw New JobException("er_ControllaProtocolloUnivocoIntra", JobInfoParams)
                                        End If
                                        'CONTROLLO SE IL PROTOCOLLO E' UNIVOCO NELLE FATTURE
                                        If CausContIntra.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattAcquisto Then
                                            If Not ControllaProtocolloUnivocoFattura(DBDataRead, If(NumProtocolloIVAUltimo, "").Trim, CausContIntra, 0, CausContIntra.CodContatoreNumProto, "DATAREGISTRAZIONE", CInt(TestataFattura.DataFattura.ToString.Substring(0, 4))) Then
                                                Throw New JobException("er_ControllaProtocolloUnivocoFatturaIntra", JobInfoParams)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A non-automatic intra counter reuses the main protocol
                                    ' NumProtocolloIva for the second record.
                                    NumProtocolloIVAUltimo = NumProtocolloIva
                                End If

                                DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(ContoReverseChargeAcq, "").Trim)

                                ' The second record uses the intra register, the intra protocol
                                ' and the intra causale's counter code, but it keeps the main
                                ' causale code and the link to ResultKReg.
                                If Not InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoContropartita, False, ContaRegistrazioni, NumRecord, _
                                                        If(ObjCauscont.Codice, "").Trim, "I", NoteTestata, CodValuta, _
                                                        ImportoTot, ImportoVeroTot, _
                                                        TestataFattura.Cambio, ContoReverseChargeAcq, _
                                                        TestataFattura.DataFattura, _
                                                        TestataFattura.NumeroFattura, _
                                                        TestataFattura.DataFattura, DataCompIva, ModPagRegistraz, TestataFattura.Chiave, NumProtocolloIVAUltimo, If(TestataFattura.IdSdi, "").Trim, _
                                                        RigaImpFat.CodIva, RegistroIntra.Codice, _
                                                        RegistroIntra.TipoRegistro, _
                                                        RigaImpFat.Importo, ImportoTot, RigaImpFat.ImportoVa, ImportoVeroTot, "", ObjAssFiscIva.PercIndetr, ResultKReg, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(CausContIntra.CodContatoreNumProto, "").Trim) > 0 Then
                                    'INSERIMENTO FALLITO
                                    Throw New JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If
                                NumRecord += 1

                                ' The intra counter is advanced only after the record that uses
                                ' the new number has been written, and only when the counter is
                                ' automatic.
                                If CausContIntra.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                                    'SETTO IL RELATIVO CONTATORE PROTOCOLLO
                                    If Not SettaContatoreProtocollo(DBdata, DBdataTran, CausContIntra.CodContatoreNumProto, NumProtocolloIVAUltimo, CStr(TestataFattura.DataFattura)) Then
                                        JobInfoParams.Add(New JobInfoParam("CONDCONT", CausContIntra.CodContatoreNumProto))
                                        Throw New JobException("er_SettaContatoreProtocollo", JobInfoParams)
                                    End If
                                End If

                            Else

                                ' For ordinary VAT, the tax and its currency value come straight
                                ' from the row and post on the row's VAT account, in the causale's
                                ' register.
                                DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(RigaImpFat.ContoIva, "").Trim)

                                If Not InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoContropartita, False, ContaRegistrazioni, NumRecord, _
                                                         If(ObjCauscont.Codice, "").Trim, "I", NoteTestata, CodValuta, _
                                                         RigaImpFat.Imposta, RigaImpFat.ImpostaVA, _
                                                         TestataFattura.Cambio, RigaImpFat.ContoIva, _
                                                         TestataFattura.DataFattura, _
                                                         TestataFattura.NumeroFattura, _
                                                         TestataFattura.DataFattura, DataCompIva, ModPagRegistraz, TestataFattura.Chiave, NumProtocolloIva, If(TestataFattura.IdSdi, "").Trim, RigaImpFat.CodIva, ObjRegIva.Codice, ObjRegIva.TipoRegistro, _
                                                         RigaImpFat.Importo, RigaImpFat.Imposta, RigaImpFat.ImportoVa, RigaImpFat.ImpostaVA, "", ObjAssFiscIva.PercIndetr, ResultKReg, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCauscont.CodContatoreNumProto, "").Trim) > 0 Then
                                    'INSERIMENTO FALLITO
                                    Throw New JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If
                                NumRecord += 1
                            End If

                        End If
                    Next
                End If

                ' The invoiced customer's nation must be a key of hashNazioni, looked up by its
                ' trimmed string form. A missing nation stops the job.
                If Not hashNazioni.ContainsKey(If(CStr(ObjClieFatt.Nazione), "").Trim) Then
                    JobInfoParams.Add(New JobInfoParam("NAZIONE", CStr(ObjClieFatt.Nazione)))
                    Throw New JobException("er_hashNazioni", JobInfoParams)
                End If
                Dim ObjNazClie As Nazione = DirectCast(hashNazioni(If(CStr(ObjClieFatt.Nazione), "").Trim), Nazione)
                If ObjNazClie.UE AndAlso ObjNazClie.Codice <> CDbl(Me.Login.NazioneAzienda) AndAlso Not ObjCausaleVendita.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                End If
            Else
                'Non ci possono essere fatture senza righe coge
                Throw New JobException("er_TotFatRic", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If

            'IMP 5866
            '*****************************************************
            'GESTIONE CONTROPARTITE ANALITICA
            If Not ListaCoAnFatt Is Nothing AndAlso ListaCoAnFatt.Count > 0 Then
                ' The counterpart sign is reset from the customer sign, because the reverse-charge
                ' branch of the VAT loop may have left it flipped.
                Select Case TipoSegnoCliente
                    Case SegnoRecord.Positivo
                        TipoSegnoContropartita = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        TipoSegnoContropartita = SegnoRecord.Positivo
                End Select
                Dim ObjContoImporto As Conto = Nothing

                ' contropartitaVal holds the account written on each analytic record. The two
                ' dates hold the invoice date and competence date passed with it.
                Dim contropartitaVal As String = "" 'contropartita da passare come parametro in prima nota coan
                Dim dataFatNonEmess As Integer = TestataFattura.DataFattura
                Dim dataCompFatNonEmess As Integer = TestataFattura.DataCompetenza
                For Each rigaCoAnFatt As CoAnFattura In ListaCoAnFatt

                    ' For an invoice still to be issued, each analytic row is redirected in the
                    ' same way as in the COGE loop, and DataFattDaEmettere is used as both its
                    ' invoice date and its competence date. Otherwise the row keeps its own
                    ' account and the invoice's own dates.
                    If TestataFattura.FattDaEmettere Then
                        Dim contoGeEle As String = ""
                        Dim contoAnaliticoEle As Object = FunCont.RecuperaContoGeEle(DBDataRead, If(rigaCoAnFatt.Contropartita, "").Trim, contoGeEle, False)
                        If If(contoGeEle, "").Trim = "conto" Then
                            If (contoAnaliticoEle.Codice & "").Trim <> "" AndAlso contoAnaliticoEle.UsaAnalitica Then
                                contropartitaVal = If(ContoNoteDaEmet, "").Trim
                            ElseIf (contoAnaliticoEle.Codice & "").Trim <> "" AndAlso Not contoAnaliticoEle.UsaAnalitica Then
                                contropartitaVal = If(ContoNoteDaEmetNA, "").Trim
                            End If
                        ElseIf If(contoGeEle, "").Trim = "elemento" Then
                            contropartitaVal = If(ContoNoteDaEmetNA, "").Trim
                        End If
                        dataFatNonEmess = TestataFattura.DataFattDaEmettere
                        dataCompFatNonEmess = TestataFattura.DataFattDaEmettere
                    Else
                        contropartitaVal = If(rigaCoAnFatt.Contropartita, "").Trim
                        dataFatNonEmess = TestataFattura.DataFattura
                        dataCompFatNonEmess = TestataFattura.DataCompetenza
                    End If

                    ' A row is posted only when it has no customer account, a target account has
                    ' been resolved, and that account exists and uses analytics.
                    If (rigaCoAnFatt.ContoClie Is Nothing OrElse rigaCoAnFatt.ContoClie.Trim = "") AndAlso If(contropartitaVal, "").Trim <> "" Then
                        ObjContoImporto = FunCont.RecuperaConto(DBDataRead, If(contropartitaVal, "").Trim, False)
                        If Not ObjContoImporto.Codice Is Nothing AndAlso ObjContoImporto.Codice.Trim <> "" AndAlso ObjContoImporto.UsaAnalitica Then
                            ' The analytic record keeps both the original counterpart and the
                            ' target account, along with cost centre, cost item, both amounts, the
                            ' dates and the counterpart sign, all under the main registration key
                            ' ResultKReg.
                            If Not InserisciRecordGiornaleCoAn(DBdata, DBdataTran, ResultKReg, If(rigaCoAnFatt.Contropartita, "").Trim, If(contropartitaVal, "").Trim, _
                                                               If(rigaCoAnFatt.CentroDiCosto, "").Trim, If(rigaCoAnFatt.VoceDiCosto, "").Trim, _
                                                               rigaCoAnFatt.Importo, rigaCoAnFatt.ImportoVa, dataFatNonEmess, dataCompFatNonEmess, TipoSegnoContropartita, "", "") > 0 Then
                                'INSERIMENTO FALLITO
                                JobInfoParams.Add(New JobInfoParam("CONTROP", rigaCoAnFatt.Contropartita))
                                JobInfoParams.Add(New JobInfoParam("CENTRO", rigaCoAnFatt.CentroDiCosto))
                                JobInfoParams.Add(New JobInfoParam("VOCE", rigaCoAnFatt.VoceDiCosto))
                                Throw New JobException("er_InserisciRecordGiornaleCoAn", JobInfoParams)
                            End If
                            '*************************************
                            'SOMMATORIE PER SINGOLO CONTO E SEGNO
                            If Not HashTotContropAnalitica.ContainsKey(If(rigaCoAnFatt.Contropartita, "").Trim & ";" & TipoSegnoContropartita) Then
                                ' The posted totals are keyed on the original counterpart and the
                                ' counterpart sign, which matches the form of the ledger-side keys
                                ' built in the COGE loop.
                                HashTotContropAnalitica.Add(If(rigaCoAnFatt.Contropartita, "").Trim & ";" & TipoSegnoContropartita, rigaCoAnFatt.Importo)
                            Else
                                HashTotContropAnalitica(If(rigaCoAnFatt.Contropartita, "").Trim & ";" & TipoSegnoContropartita) += rigaCoAnFatt.Importo
                            End If
                            If Not HashTotContropAnaliticaVA.ContainsKey(If(rigaCoAnFatt.Contropartita, "").Trim & ";" & TipoSegnoContropartita) Then
                                HashTotContropAnaliticaVA.Add(If(rigaCoAnFatt.Contropartita, "").Trim & ";" & TipoSegnoContropartita, rigaCoAnFatt.ImportoVa)
                            Else
                                HashTotContropAnaliticaVA(If(rigaCoAnFatt.Contropartita, "").Trim & ";" & TipoSegnoContropartita) += rigaCoAnFatt.ImportoVa
                            End If

                        End If
                    End If

                Next
            End If
            'FINE IMP 5866

            '******************************
            ' CERCO LE DIFFERENZE TRA COAN E COGE
            Dim HashDiffContropartitaFat As Hashtable = New Hashtable
            Dim HashDiffContropartitaFatVA As Hashtable = New Hashtable
            ' Every posted analytic key must also exist on the ledger side, or the job stops.
            ' Where the two totals differ, the difference (analytic minus ledger) is stored. For
            ' example, analytic 100 against ledger 98 stores 2.
            For Each diff As DictionaryEntry In HashTotContropAnalitica
                If Not HashTotContiAnalitica.ContainsKey(diff.Key) Then
                    JobInfoParams.Add(New JobInfoParam("CONTOV", diff.Key))
                    Throw New JobException("er_HashTotContiAnaliticaDaContr", JobInfoParams)
                Else
                    'Imp 5421
                    If diff.Value <> HashTotContiAnalitica(diff.Key) Then
                        HashDiffContropartitaFat.Add(diff.Key, (diff.Value - HashTotContiAnalitica(diff.Key)))
                    End If
                End If
            Next
            ' The same comparison runs for currency amounts, which are kept separately, so a
            ' difference in one does not touch the other.
            For Each diffVA As DictionaryEntry In HashTotContropAnaliticaVA
                If Not HashTotContiAnaliticaVA.ContainsKey(diffVA.Key) Then
                    JobInfoParams.Add(New JobInfoParam("CONTOV", diffVA.Key))
                    Throw New JobException("er_HashTotContiAnaliticaVADaContr", JobInfoParams)
                Else
                    'imp.5421
                    If diffVA.Value <> HashTotContiAnaliticaVA(diffVA.Key) Then
                        HashDiffContropartitaFatVA.Add(diffVA.Key, (diffVA.Value - HashTotContiAnaliticaVA(diffVA.Key)))
                    End If
                End If
            Next

            '******************
            ' Correggo il primo record COAN di ogni conto con la differenza
            Dim ArrColleg As ArrayList = Nothing
            For Each diff As DictionaryEntry In HashDiffContropartitaFat
                ' Each key is split back into account and sign, and the sign is parsed with CInt,
                ' to fetch this registration's analytic records for that pair.
                ArrColleg = RecuperaListaRecordCoAnDaKRegistrazioneConto(DBdata, DBdataTran, ResultKReg, diff.Key.ToString.Split(";"c)(0), CInt(diff.Key.ToString.Split(";"c)(1)))
                If Not ArrColleg Is Nothing AndAlso ArrColleg.Count > 0 Then
                    For Each RecordCoAnUpd As RecordGiornaleCoAn In ArrColleg
                        ' Only the first returned record is corrected, by subtracting the
                        ' difference. Continuing the example, a first record of 60 becomes 58, and
                        ' the analytic total then equals the ledger's 98. The currency amount is
                        ' passed through unchanged.
                        If Not ModificaRecordCOAN(DBdata, DBdataTran, RecordCoAnUpd.Chiave, CDec(RecordCoAnUpd.Importo + (diff.Value * -1)), RecordCoAnUpd.ImportoVa) Then
                            JobInfoParams.Add(New JobInfoParam("KRECORD", RecordCoAnUpd.Chiave))
                            Throw New JobException("er_ModificaRecordCOAN", JobInfoParams)
                        End If
                        Exit For
                    Next
                End If
            Next

            For Each diffVA As DictionaryEntry In HashDiffContropartitaFatVA
                ArrColleg = RecuperaListaRecordCoAnDaKRegistrazioneConto(DBdata, DBdataTran, ResultKReg, diffVA.Key.ToString.Split(";"c)(0), CInt(diffVA.Key.ToString.Split(";"c)(1)))
                If Not ArrColleg Is Nothing AndAlso ArrColleg.Count > 0 Then
                    For Each RecordCoAnUpd As RecordGiornaleCoAn In ArrColleg
                        ' The currency pass changes only ImportoVa of the first record and keeps
                        ' Importo as it was read.
                        If Not ModificaRecordCOAN(DBdata, DBdataTran, RecordCoAnUpd.Chiave, RecordCoAnUpd.Importo, CDec(RecordCoAnUpd.ImportoVa + (diffVA.Value * -1))) Then
                            JobInfoParams.Add(New JobInfoParam("KRECORD", RecordCoAnUpd.Chiave))
                            Throw New JobException("er_ModificaRecordCOAN", JobInfoParams)
                        End If
                        Exit For
                    Next
                End If
            Next

            'SCRIVO ANCHE IL RECORD DI RITENUTA 
            'SOLO SE PRESENTE LA RITENUTA 
            If TestataFattura.TotRitenuta <> 0 Then
                Dim objRitAcc As New RitenutaAcconto
                Dim CodRitAcc As String = ""
                Dim ContoRit As String = ""
                'RECUPERO LA PRIMA RIGA DELLA FATTURA CHE ABBIA UNA RITENUTA ASSOCIATA
                Dim arrRgFatt As ArrayList = FunFatt.RecuperaRigheFatturaVendita(DBdata, DBdataTran, TestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
                ' The withholding code is taken from the first invoice row that has one. When no
                ' row has a code, the lookup below runs with a blank code.
                If Not arrRgFatt Is Nothing AndAlso arrRgFatt IsNot DBNull.Value AndAlso arrRgFatt.Count > 0 Then
                    For Each rg As RigaFattura In arrRgFatt
                        If Not rg.CodRitenuta Is Nothing AndAlso rg.CodRitenuta.Trim <> "" Then
                            CodRitAcc = rg.CodRitenuta.Trim
                            Exit For
                        End If
                    Next
                End If

                ' The withholding must resolve to a record with a code. Its own ledger account is
                ' used, with the CIRPEF default as fallback, and a blank result stops the job.
                objRitAcc = Me.FunzioniAnagrafiche.RecuperaRitenutaAccontoDaCodice(DBDataRead, If(CodRitAcc, "").Trim)
                If objRitAcc.Codice Is Nothing OrElse objRitAcc.Codice.Trim = "" Then
                    JobInfoParams.Add(New JobInfoParam("RITAC", CodRitAcc))
                    Throw New JobException("er_RecuperaRitenutaAccontoDaCodice", JobInfoParams)
                End If
                ContoRit = If(objRitAcc.ContoCOGE, "").Trim
                If If(ContoRit, "").Trim = "" Then
                    If HashVal.ContainsKey("CIRPEF") AndAlso (HashVal("CIRPEF") & "").trim <> "" Then
                        ContoRit = (HashVal("CIRPEF") & "").trim
                    End If
                    If If(ContoRit, "").Trim = "" Then
                        Throw New JobException("er_RecuperaValoreContoDefault_CIRPEF", JobInfoParams)
                    End If
                End If

                ' Withholding runs against the invoice's direction: the customer now gets the sign
                ' opposite to the causale, and the withholding account gets the causale's own
                ' sign. These values persist, and the transfer section resets them from the
                ' causale before using them again.
                Select Case TipoSegnoCliente
                    Case SegnoRecord.Positivo
                        TipoSegnoCliente = SegnoRecord.Negativo
                        TipoSegnoContropartita = SegnoRecord.Positivo
                    Case SegnoRecord.Negativo
                        TipoSegnoCliente = SegnoRecord.Positivo
                        TipoSegnoContropartita = SegnoRecord.Negativo
                End Select

                NumPartita = ""
                TotaleImporto = 0
                TotaleImportoVA = 0
                ' The note changes to the withholding text, naming the holder (ObjIntestatario)
                ' instead of the invoiced customer.
                NoteTestata = "Ritenuta VS. FT. " & ObjIntestatario.RagioneSociale & ""
                ' TotRitenuta is in company currency. When the currencies differ, its currency
                ' value is divided by the invoice rate; for example, 100 at a rate of 1.25 gives
                ' 80.00.
                Dim TotRitenutaVA As Decimal = TestataFattura.TotRitenuta
                If Me.Login.ValutaAzienda <> CodValuta Then
                    TotRitenutaVA = Math.Round(TestataFattura.TotRitenuta / CambioFattura, 2, MidpointRounding.AwayFromZero)
                End If
                DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(ContoCliente, "").Trim)

                ' Both withholding records ("R") carry the full TotRitenuta. One goes on the last
                ' customer account from the COGE loop and the other on the withholding account;
                ' both link to ResultKReg and carry no VAT data.
                If Not InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoCliente, False, ContaRegistrazioni, NumRecord, _
                                      If(ObjCauscont.Codice, "").Trim, "R", NoteTestata, CodValuta, _
                                      TestataFattura.TotRitenuta, TotRitenutaVA, _
                                      TestataFattura.Cambio, ContoCliente, _
                                      TestataFattura.DataFattura, _
                                      TestataFattura.NumeroFattura, _
                                      TestataFattura.DataFattura, DataCompIva, ModPagRegistraz, TestataFattura.Chiave, NumProtocolloIva, If(TestataFattura.IdSdi, "").Trim, _
                                      "", ObjRegIva.Codice, ObjRegIva.TipoRegistro, _
                                      0, 0, 0, 0, "", 0, ResultKReg, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCauscont.CodContatoreNumProto, "").Trim) > 0 Then
                    'INSERIMENTO FALLITO
                    Throw New JobException("er_inserisciRecordGiornale_RitenutaTESTATA", JobInfoParams)
                End If
                NumRecord += 1
                DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(ContoRit, "").Trim)
                If Not InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoContropartita, False, ContaRegistrazioni, NumRecord, _
                                          If(ObjCauscont.Codice, "").Trim, "R", NoteTestata, CodValuta, _
                                          TestataFattura.TotRitenuta, TotRitenutaVA, _
                                          TestataFattura.Cambio, If(ContoRit, "").Trim, _
                                          TestataFattura.DataFattura, _
                                          TestataFattura.NumeroFattura, _
                                          TestataFattura.DataFattura, DataCompIva, ModPagRegistraz, TestataFattura.Chiave, NumProtocolloIva, If(TestataFattura.IdSdi, "").Trim, _
                                          "", ObjRegIva.Codice, ObjRegIva.TipoRegistro, _
                                          0, 0, 0, 0, "", 0, ResultKReg, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCauscont.CodContatoreNumProto, "").Trim) > 0 Then
                    'INSERIMENTO FALLITO
                    Throw New JobException("er_inserisciRecordGiornale__RitenutaCONTROPARTITA", JobInfoParams)
                End If

                NumRecord += 1
            End If 'ritenuta

            'Gestione ratei/risconti da fatture di vendita
            If IsSottocosto Then
                ' Each accrual/deferral gets its own header, linked to the main registration. The
                ' header is read back, and its instalments are computed from the invoice date
                ' before any analytic split or monthly entries are produced.
                If Not ListaRateiRiscontiIn Is Nothing AndAlso ListaRateiRiscontiIn.Count > 0 Then
                    For Each rateo As RateoRiscontoFatVen In ListaRateiRiscontiIn
                        Dim objConto1 As Conto = FunCont.RecuperaConto(DBDataRead, rateo.Conto, False)
                        If objConto1.Codice Is Nothing OrElse objConto1.Codice.Trim = "" Then
                            JobInfoParams.Add(New JobInfoParam("CONTO", rateo.Conto))
                            Throw New JobException("er_RecuperaConto", JobInfoParams)
                        End If

                        ' InserisciTestataRateoRisconto returns the key of the new header, and any
                        ' value of 0 or less means failure.
                        KRatRisSottocosto = InserisciTestataRateoRisconto(DBDataRead, DBdata, DBdataTran, rateo.Tipo, rateo.DataIniComp, _
                                                                         rateo.DataFineComp, rateo.Conto, rateo.Valuta, rateo.Cambio, rateo.Importo, rateo.ImportoVA, _
                                                                         rateo.KFatt, ResultKReg, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita, TestataFattura.NumeroFattura, rateo.Descrizione, rateo.UsaAnalitica)

                        If KRatRisSottocosto <= 0 Then
                            Throw New JobException("er_InserisciTestataRateoRisconto", JobInfoParams)
                        End If

                        ' Reading the header back by key gives the full object that the
                        ' instalment, analytic and monthly routines need. A key of 0 or less on it
                        ' means it was not found.
                        Dim objRatRisTestata As TestataRateoRisconto = RecuperaTestataRateoRisconto(DBdata, DBdataTran, KRatRisSottocosto)
                        If objRatRisTestata.Chiave <= 0 Then
                            JobInfoParams.Add(New JobInfoParam("RATRIS", KRatRisSottocosto))
                            Throw New JobException("er_RecuperaTestataRateoRisconto", JobInfoParams)
                        End If

                        If Not CalcolaScaglioniRigheRateoRisconto(DBdata, DBdataTran, objRatRisTestata, TestataFattura.DataFattura) Then
                            JobInfoParams.Add(New JobInfoParam("RATRIS", KRatRisSottocosto))
                            Throw New JobException("er_CalcolaScaglioniRigheRateoRisconto", JobInfoParams)
                        End If

                        'PER RIGA
                        If rateo.UsaAnalitica AndAlso objConto1.UsaAnalitica Then
                            'COSTRUISCO RIPARTIZIONE ANALITICA E SALVO
                            If PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis(DBdata, DBdataTran, DBDataRead, objRatRisTestata, ContaRegistrazioni, objConto1, HashVal, ChiaveTask, JobInfoParams) <= 0 Then
                                JobInfoParams.Add(New JobInfoParam("RATRIS", KRatRisSottocosto))
                                Throw New JobException("er_PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis", JobInfoParams)
                            End If
                        End If
                        ' Monthly entries are written only when the header's mode is
                        ' MensilePrimaNota or MensileExtraCont.
                        If objRatRisTestata.ModRilevazRatRis = ModRilevazRatRis.MensilePrimaNota OrElse objRatRisTestata.ModRilevazRatRis = ModRilevazRatRis.MensileExtraCont Then
                            If Not PegasoWeb_Transf_InserisciRilevazioniMensiliRatRis(DBdata, DBdataTran, DBDataRead, _
                                                                                      objRatRisTestata, ContaRegistrazioni, objConto1, HashVal) Then
                                Throw New JobException("er_PegasoWeb_Transf_InserisciRilevazioneMensileRatRis", JobInfoParams)
                            End If
                        End If
                    Next  'ogni rateo/risconto  
                End If
            End If

            'PEGASOWEB MODIFICA 4835
            '_________________________________________________________________________________________________________
            'GESTIONE FATTURA DA EMETTERE: GIROCONTO DELLE CONTROPARTITE
            If TestataFattura.FattDaEmettere AndAlso Not If(ContoNoteDaEmet, "").Trim = "" Then

                ' The transfer is a separate registration: its number is one past the invoice's,
                ' and record numbering restarts at 1. Signs are reset from ObjCauscont, which
                ' still points at the original causale after ObjCausaleCont is reassigned below.
                ContaRegistrazioni += 1
                NumRecord = 1
                TipoSegnoCliente = ObjCauscont.Segno
                TipoSegnoContropartita = ObjCauscont.Segno
                Select Case TipoSegnoCliente
                    Case SegnoRecord.Positivo
                        TipoSegnoContropartita = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        TipoSegnoContropartita = SegnoRecord.Positivo
                End Select
                Dim KRegTestataFatDAEm As Integer = 0
                Dim CausaleContabileFatDaEm As String = ""
                ' The transfer causale comes from the CAUSCONTFATTDAEMET default and must resolve
                ' to a causale with a code. Otherwise the job stops.
                If HashVal.ContainsKey("CAUSCONTFATTDAEMET") AndAlso (HashVal("CAUSCONTFATTDAEMET") & "").trim <> "" Then
                    CausaleContabileFatDaEm = (HashVal("CAUSCONTFATTDAEMET") & "").trim
                End If
                If If(CausaleContabileFatDaEm, "").Trim = "" Then
                    Throw New JobException("er_RecuperaCausaleContabileFattEmet_" & If(CausaleContabileFatDaEm, "").Trim, JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                End If

                ObjCausaleCont = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, If(CausaleContabileFatDaEm, "").Trim)
                If ObjCausaleCont.Codice Is Nothing OrElse ObjCausaleCont.Codice.Trim = "" Then
                    JobInfoParams.Add(New JobInfoParam("CAUSALE", CausaleContabileFatDaEm))
                    Throw New JobException("er_RecuperaCausaleContabile", JobInfoParams)
                End If

                ' Every transfer record is dated with DataFattDaEmettere, as both its registration
                ' date and its competence date.
                Dim dataFattDaEm As Integer = TestataFattura.DataFattDaEmettere

                Dim ListaProtoIn3 As ArrayList = Nothing
                Dim NumProtocolloIVA3 As String = ""
                ' A protocol is computed up front only for an automatic counter. Otherwise
                ' NumProtocolloIVA3 stays blank until the records are written, and it is then
                ' built from the causale's default text.
                If ObjCausaleCont.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                    NumProtocolloIVA3 = CalcolaNumProtocollo(DBdata, DBdataTran, ObjCausaleCont, CStr(dataFattDaEm), "", 0, "", True, False, ListaProtoIn3, "")
                End If

                ' At least one redirected counterpart is required. The header ("T") posts the
                ' to-be-issued account with the customer sign for the whole of ImportoDaSC, with
                ' no payment, VAT or SDI data.
                If Not HashTotContrFatDaEmettere Is Nothing AndAlso HashTotContrFatDaEmettere.Count > 0 Then
                    ContoCliente = ContoNoteDaEmet
                    DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(ContoCliente, "").Trim)
                    KRegTestataFatDAEm = InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoCliente, False, ContaRegistrazioni, NumRecord, _
                                             If(ObjCausaleCont.Codice, "").Trim, "T", "", _
                                             CodValuta, ImportoDaSC, _
                                             ImportoVADaSC, _
                                             TestataFattura.Cambio, ContoCliente, _
                                             TestataFattura.DataFattura, _
                                             TestataFattura.NumeroFattura, _
                                             dataFattDaEm, dataFattDaEm, "", 0, NumProtocolloIVA3, "", "", "", "", _
                                             0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCausaleCont.CodContatoreNumProto, "").Trim)
                    If KRegTestataFatDAEm <= 0 Then
                        'INSERIMENTO FALLITO
                        Throw New JobException("er_inserisciRecordGiornale_TESTATA", JobInfoParams)
                    End If
                    'ATTRIBUISCO LA CHIAVE DELLA REGISTRAZIONE
                    If Not AttribuisciKregTestata(DBdata, DBdataTran, KRegTestataFatDAEm, KRegTestataFatDAEm) Then
                        'ATTRIBUISCI CHIAVI DELLA REGISTRAZIONE FALLITO
                        JobInfoParams.Add(New JobInfoParam("KREG", KRegTestataFatDAEm))
                        Throw New JobException("er_AttribuisciKregTestata", JobInfoParams)
                    End If

                    NumRecord += 1
                    'INSERISCO LE CONTROPARTITE
                    Dim NoteReg As String
                    ' Each original account gets one counterpart record with the opposite sign and
                    ' its summed amount. The currency amount is read from the parallel VA table
                    ' under the same key.
                    For Each rigacontrop As DictionaryEntry In HashTotContrFatDaEmettere
                        Dim ContoControp As String = (rigacontrop.Key & "").Trim
                        DescContoCliente = FunCont.RecuperaDescrizioneConto(DBDataRead, If(ContoControp, "").Trim)
                        Dim KRegConFatDaEm As Integer = InserisciRecordGiornale(DBdata, DBdataTran, TipoSegnoContropartita, False, ContaRegistrazioni, NumRecord, _
                                             If(ObjCausaleCont.Codice, "").Trim, "C", "", _
                                             CodValuta, CDec(rigacontrop.Value), _
                                             CDec(HashTotContrFatDaEmettereVA(rigacontrop.Key)), _
                                             TestataFattura.Cambio, ContoControp, _
                                             TestataFattura.DataFattura, _
                                             TestataFattura.NumeroFattura, _
                                             dataFattDaEm, dataFattDaEm, "", 0, NumProtocolloIVA3, "", "", "", "", _
                                             0, 0, 0, 0, "", 0, KRegTestataFatDAEm, False, SezRegistrazione.PrimaNota, DescContoCliente, 0, If(ObjCausaleCont.CodContatoreNumProto, "").Trim)
                        If KRegConFatDaEm <= 0 Then
                            'INSERIMENTO FALLITO
                            Throw New JobException("er_inserisciRecordGiornale_CONTROPARTITA", JobInfoParams)
                        End If
                        NumRecord += 1
                        'IMP 5866 associo la chiave del giroconto alla chiave del costo nella fattura da emettere
                        If hashTotContrAllaFatDaEmettere.ContainsKey((rigacontrop.Key & "").Trim) Then
                            ' Only accounts that have stored invoice record keys are linked: those
                            ' keys are tied to the key of the transfer record just written.
                            If Not AttribuisciChiaviGiroDaRice(DBdata, DBdataTran, hashTotContrAllaFatDaEmettere((rigacontrop.Key & "").Trim), CStr(KRegConFatDaEm)) Then
                                JobInfoParams.Add(New JobInfoParam("CONTOVAL", rigacontrop.Key))
                                Throw New JobException("er_AttribuisciChiaviGiroDaRice", JobInfoParams)
                            End If
                        End If
                    Next

                    ' The header note is built from the causale's default row description, using
                    ' the invoice number, the holder's name and the year of the to-be-issued date.
                    ' It is then written on the transfer header.
                    NoteReg = ObjCausaleCont.DescRigaDefCont
                    PegasoWeb_CostruisciTestoRegistrazione(NoteReg, ObjCausaleCont, TestataFattura.NumeroFattura, ObjIntestatario.RagioneSociale, TipoSostituzioneTxtDef.DescRiga, CInt(dataFattDaEm.ToString.Substring(0, 4)))
                    If Not ModificaNotaRegistrazione(DBdata, DBdataTran, KRegTestataFatDAEm, NoteReg) Then
                        JobInfoParams.Add(New JobInfoParam("KTESTATA", KRegTestataFatDAEm))
                        Throw New JobException("er_ModificaNotaRegistrazione", JobInfoParams)
                    End If
                    ' With an automatic counter, the counter is advanced to the protocol already
                    ' used. Otherwise the protocol text is built from the default and written on
                    ' the header, together with the causale's counter code.
                    If ObjCausaleCont.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                        'SETTO IL CONTATORE DEL NUM PROTOCOLLO 
                        If Not SettaContatoreProtocollo(DBdata, DBdataTran, ObjCausaleCont.CodContatoreNumProto, NumProtocolloIVA3, CStr(dataFattDaEm)) Then
                            JobInfoParams.Add(New JobInfoParam("NUMPROTO", ObjCausaleCont.CodContatoreNumProto))
                            Throw New JobException("er_SettaContatoreNumDoc", JobInfoParams)
                        End If
                    Else
                        'COSTRUISCO IL PROTOCOLLO DAL TESTO DI DEFAULT E LO ASSEGNO ALLA REGISTRAZIONE
                        PegasoWeb_CostruisciTestoRegistrazione(NumProtocolloIVA3, ObjCausaleCont, TestataFattura.NumeroFattura, ObjIntestatario.RagioneSociale, TipoSostituzioneTxtDef.Protocollo, CInt(dataFattDaEm.ToString.Substring(0, 4)))
                        If Not ModificaNumProtoTestata(DBdata, DBdataTran, KRegTestataFatDAEm, NumProtocolloIVA3, If(ObjCausaleCont.CodContatoreNumProto, "").Trim) Then
                            JobInfoParams.Add(New JobInfoParam("KTESTATA", KRegTestataFatDAEm))
                            Throw New JobException("er_ModificaNumProtoTestata", JobInfoParams)
                        End If
                    End If
                Else
                    ' When the transfer is enabled (a target account is set) but no counterpart
                    ' was redirected, the job stops.
                    Throw New JobException("er_TotFatDaEmett", JobInfoParams)
                End If
            End If
            'FINE GESTIONE FATTURA DA EMETTERE

            PegasoWeb_Transf_Dati = ResultKReg

        Catch ex As JobException
            ' The exception is rethrown as is, so the caller receives the message key and the
            ' parameters gathered so far.
            Utility.LogRecord(ex, "PegasoWeb_Transf_Dati")
            Throw ex
        Catch ex As Exception
            ' Unexpected errors never reach the caller as exceptions; the caller must treat -1 as
            ' failure and roll back.
            Utility.LogRecord(ex, "PegasoWeb_Transf_Dati")
            PegasoWeb_Transf_Dati = -1
        End Try

    End Function

End Class
