' Posts one sales invoice into the general-ledger journal inside the caller's ODBC transaction,
' then adds analytic, withholding-tax and accrual/deferral records tied to it. The function first
' checks the payment mode, the VAT register and the currency. It then writes a client-account row
' whose key, Kreg, links every later row, followed by a single counterpart row, the VAT rows and
' the remaining sections, in that order. A running row number, Rigo, and the Kreg key are shared
' by all sections, so the client-account row has to come first. A reverse-charge or intra-EU VAT
' line also gets a second, mirrored VAT row on a separate register with its own protocol number.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Exceptions
Imports System.Math

Partial Public Class FunzioniContabilita

#Region "Pegaso Web transfert"

    ''' <summary>
    ''' Writes go through DBdata and DBdataTran, while plain lookups use DBDataRead. JobInfoParams
    ''' collects the parameters attached to each JobException thrown below, so it keeps growing as
    ''' errors are reported. Errore is set only when a required VAT register is missing. The method
    ''' returns the journal key Kreg, or -1 when an exception other than JobException is caught.
    ''' </summary>
    Private Function PegasoWeb_Transf_DatiAutoFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, HashAssoggettamentoFiscale As SortedList, hashNazioni As SortedList, HashRegIva As Generic.Dictionary(Of String, PWKernel.FunzioniAnagrafiche.RegistroIVA), ObjClieFatt As FunzioniElementi.AnagraficaElementi, ObjIntestatario As FunzioniElementi.AnagraficaElementi, ContaRegistrazioni As Integer, ObjCausaleVendita As FunzioniAnagrafiche.CausaleVendita, ObjCausaleCont As FunzioniAnagrafiche.CausaleContabile, NumProtocolloIva As String, ByRef Errore As String, ChiaveTask As Integer, JobInfoParams As List(Of JobInfoParam)) As Integer

        Try

            Dim Kreg As Integer = 0
            Dim ParamDictionaryCoge As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim ParamDictionaryFattureVendita As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim ObjFattureVendita As New FunzioniFattureVendita(Me.Login)
            Dim ObjModalitaPagamento As New FunzioniModalitaPagamento(Me.Login)
            Dim ObjElementi As New FunzioniElementi(Me.Login)
            Dim ObjProdotti As New FunzioniProdotti(Me.Login)
            Dim ObjDDTVendita As New FunzioniDDTVendita(Me.Login)
            Dim ObjOrdini As New FunzioniOrdiniVendita(Me.Login)
            Dim ObjFunzioniPegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim ObjFAnagraficheCoge As New FunzioniAnagraficheCoge(Me.Login)
            Dim Cmd As OdbcCommand = Nothing
            ' Default-account table used as a fallback by key. "CIVAACQ" supplies the credit VAT
            ' account for the mirrored reverse-charge row and "CIRPEF" the withholding account,
            ' each only when the more specific account is blank.
            Dim HashValoriDefConta As Hashtable = ObjFunzioniPegasoWeb.RecuperaHashValoriDefConta(DBDataRead)
            Dim rc As PWKernel.FunzioniModalitaPagamento.ModalitaPagamento
            Dim AcquistoObj As FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim RegIvaObj As FunzioniAnagrafiche.RegistroIVA
            Dim CausObj As FunzioniAnagrafiche.CausaleContabile
            Dim NazioneAzienda As FunzioniAnagrafiche.Nazione


            ' The company nation is required because it is the key used below to fetch
            ' NazioneAzienda from hashNazioni, whose currency is the fallback when the invoice has
            ' none.
            If Login.NazioneAzienda = "" Then
                Throw New JobException("IMPOSTA login.NAZIONE!", JobInfoParams)
            End If

            ' An empty Codice in the returned payment mode means the invoice's payment mode was
            ' not found. The found code is stamped on every journal row written below.
            rc = ObjModalitaPagamento.RecuperaModalitaPagamento(DBDataRead, TestataFattura.ModalitaPagamento, False)
            If (rc.Codice & "").Trim = "" Then
                JobInfoParams.Add(New JobInfoParam("MODPAG", TestataFattura.ModalitaPagamento))
                Throw New JobException("er_ModalitaPagamento", JobInfoParams)
            End If

            AcquistoObj = New FunzioniAnagrafiche.AssoggettamentoFiscale
            RegIvaObj = New FunzioniAnagrafiche.RegistroIVA

            CausObj = ObjCausaleCont

            ' The register is taken from the dictionary only when the causal's register code is
            ' present. Otherwise RegIvaObj stays an empty instance, and the next check turns that
            ' into an error only for causals that require a register.
            If HashRegIva.ContainsKey(CausObj.CodRegIva) Then
                RegIvaObj = HashRegIva(CausObj.CodRegIva)
                If (RegIvaObj.Codice & "").Trim = "" Then
                    JobInfoParams.Add(New JobInfoParam("CODREGIVA", CausObj.CodRegIva))
                    Throw New JobException("er_HashRegistri", JobInfoParams)
                End If
            End If

            ' Besides the warning-level exception, Errore is set so the caller also receives the
            ' reason through the ByRef argument.
            If CausObj.ObbRegIvainRegi = True Then
                If (RegIvaObj.Codice & "").Trim = "" Then
                    Errore = "at_obbligatorioregiva"
                    JobInfoParams.Add(New JobInfoParam("CAUSCONT", CausObj.Codice))
                    Throw New JobException("er_ObbligatorioRegIVA", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                End If
            End If

            NazioneAzienda = hashNazioni(Login.NazioneAzienda)

            'Costruisco il giroconto della fattura per i clienti
            Dim ListaCoGeFattura As ArrayList = ObjFattureVendita.RecuperaListaCoGeFattura(DBdata, DBdataTran, TestataFattura.Chiave)

            ' Missing general-ledger lines, missing tax lines, or missing analytic lines when
            ' analytics apply all stop the transfer at warning level rather than error level.
            If ListaCoGeFattura Is Nothing OrElse ListaCoGeFattura.Count <= 0 Then
                Throw New JobException("er_RecuperaListaCoGeFattura", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If

            Dim ListaImposteFat As ArrayList = ObjFattureVendita.RecuperaListaCoGeImposteFat(DBdata, DBdataTran, TestataFattura.Chiave)

            If ListaImposteFat Is Nothing OrElse ListaImposteFat.Count <= 0 Then
                Throw New JobException("er_RecuperaListaCoGeImposteFat", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If

            Dim ListaCoAnFattura As ArrayList = Nothing
            ' Analytic lines are loaded only when the causal does not exclude analytics. When
            ' excluded, ListaCoAnFattura stays Nothing and the whole analytic section further down
            ' is skipped.
            If CausObj.EscludiAnalitica = False Then

                ListaCoAnFattura = ObjFattureVendita.RecuperaListaCoAnFattura(DBdata, DBdataTran, TestataFattura.Chiave)

                If ListaCoAnFattura Is Nothing OrElse ListaCoAnFattura.Count <= 0 Then
                    Throw New JobException("er_RecuperaListaCOANFattura", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                End If

            End If

            Dim ObjFatImComp As FunzioniFattureVendita.CoGeImposteFat
            Dim ObjFatCoGe As FunzioniFattureVendita.CoGeFattura
            Dim ObjImposta As FunzioniFattureVendita.CoGeImposteFat
            Dim CausArt13Trovata As Boolean = False
            If Not ListaImposteFat Is Nothing AndAlso ListaImposteFat.Count > 0 Then

                ' Pre-scan of the tax lines. The first line whose VAT code is reverse charge, or
                ' has an intra operation code other than blank or "N", sets CausArt13Trovata and
                ' ends the scan. Every code reached before that point must exist in
                ' HashAssoggettamentoFiscale.
                For Each ObjItem As Object In ListaImposteFat

                    ObjFatImComp = CType(ObjItem, FunzioniFattureVendita.CoGeImposteFat)

                    AcquistoObj = HashAssoggettamentoFiscale(ObjFatImComp.CodIva)
                    If (AcquistoObj.Codice & "").Trim = "" Then
                        JobInfoParams.Add(New JobInfoParam("CODIVA", ObjFatImComp.CodIva))
                        Throw New JobException("er_RecuperaAssoggettamentoFiscale", JobInfoParams)
                    End If

                    If AcquistoObj.ReverseCharge = True OrElse (AcquistoObj.OperazIntra <> "" AndAlso AcquistoObj.OperazIntra <> "N") Then
                        CausArt13Trovata = True
                        Exit For
                    End If

                Next

            End If

            '---------SE E' CAUSALE ART13 CERCO LA CORRISPONDENTE CAUSALE FISCALE per intracomuniatria ---------------------------
            Dim CausFiscIntra As New FunzioniAnagrafiche.CausaleContabile
            If CausArt13Trovata = True Then

                ' The intra fiscal causal is loaded only when a reverse-charge or intra line was
                ' found. Its counter type and counter code drive the protocol number of the
                ' mirrored VAT row. When it is not needed it stays an empty instance.
                CausFiscIntra = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, (ObjCausaleCont.CausaleFiscIntra & "").Trim)
                If (CausFiscIntra.Codice & "").Trim = "" Then
                    JobInfoParams.Add(New JobInfoParam("CAUSALEFISCINTRA", ObjCausaleCont.CausaleFiscIntra))
                    Throw New JobException("er_RecuperaCausaleContabile", JobInfoParams)
                End If

            End If
            '---------------------------------------------------------------------------------------------------------------------------

            Dim Segno As SegnoRecord = CType(CausObj.Segno, SegnoRecord)
            Dim SegnoControp As SegnoRecord = CType(CausObj.Segno, SegnoRecord)
            Dim ContoClie As String = ""
            Dim Giroconto As RecordGiornale = Nothing
            ' SegnoControp is the opposite of the causal's sign; for example, Positivo gives
            ' Negativo. A sign that matches neither case leaves SegnoControp equal to Segno.
            Select Case Segno
                Case SegnoRecord.Positivo
                    SegnoControp = SegnoRecord.Negativo
                Case SegnoRecord.Negativo
                    SegnoControp = SegnoRecord.Positivo
            End Select

            ' Rigo numbers the journal rows of this registration, starting at 1 and advancing
            ' after each row.
            Dim Rigo As Integer = 1
            Dim Riga As String = ""
            Dim ImportoMov As Decimal = 0
            Dim ImportoMovValAz As Decimal = 0
            Dim ImportoIva As Decimal = 0
            Dim ImportoIvaValAz As Decimal = 0
            Dim Valuta As String = ""
            Dim DescContoIva As String = ""
            ' Row description shared by every row up to the withholding section, which replaces it
            ' with its own text.
            Dim Descrizione As String = "NS. FT. " & ObjClieFatt.RagioneSociale & ""
            Dim CodModalitaPagamento As String = rc.Codice

            ' Currency preference is the invoice's own currency, then the company nation's
            ' currency; with neither, the transfer stops.
            If (TestataFattura.Valuta & "").Trim <> "" Then
                Valuta = TestataFattura.Valuta
            ElseIf (NazioneAzienda.CodiceValuta & "").Trim <> "" Then
                Valuta = NazioneAzienda.CodiceValuta
            Else
                Throw New JobException("er_Valuta", JobInfoParams)
            End If

            Dim Cambio As Decimal = TestataFattura.Cambio
            Dim DataCompetenzaIvaCoge As Integer = TestataFattura.DataCompetenza
            ' When the DATACOMPIVACOGE parameter is set, its trimmed value chooses which header
            ' date becomes the competence date passed to every journal row. A missing, blank or
            ' unmatched value keeps the header competence date assigned just above.
            If ParamDictionaryFattureVendita.ContainsKey("DATACOMPIVACOGE") AndAlso (ParamDictionaryFattureVendita("DATACOMPIVACOGE") & "").Trim <> "" Then
                Select Case (ParamDictionaryFattureVendita("DATACOMPIVACOGE") & "").Trim
                    Case FunzioniFattureVendita.DataCompetenzaIvaCoge.DataCompetenzaDocumento
                        ''L'IVA NEL PIANO DEI CONTI HA LA DATA COMPETENZA DELLA TESTATA
                        DataCompetenzaIvaCoge = TestataFattura.DataCompetenza
                    Case FunzioniFattureVendita.DataCompetenzaIvaCoge.DataDocumento
                        ''L'IVA NEL PIANO DEI CONTI HA LA DATA DOCUMENTO DELLA TESTATA
                        DataCompetenzaIvaCoge = TestataFattura.DataFattura
                    Case FunzioniFattureVendita.DataCompetenzaIvaCoge.DataDiRegistrazione
                        ''L'IVA NEL PIANO DEI CONTI HA LA DATA COMPETENZA DELLA TESTATA
                        DataCompetenzaIvaCoge = TestataFattura.DataCompetenza
                End Select
            End If

            ' The accruals/deferrals predefined for this invoice are read up front. Their presence
            ' is passed to the client-account row, and it later gates the section that writes
            ' them.
            Dim ListaRateiRiscontiKFatt As ArrayList = ObjFattureVendita.RecuperaListaRateiRiscontiDaKFatt(DBDataRead, TestataFattura.Chiave)
            Dim ChiaveTestataRatRis As Integer = 0
            Dim GiaInseritaTestataRatRis As Boolean = False
            Dim ContoIntestazioneInserito As Boolean = False

            If Not ListaRateiRiscontiKFatt Is Nothing AndAlso ListaRateiRiscontiKFatt.Count > 0 Then
                GiaInseritaTestataRatRis = True
            End If

            ' A CoGe line with a client account produces a client-account row. A line without one
            ' produces the counterpart row, but only the first such line does. Rigo advances for
            ' every line, including lines that write nothing once the counterpart exists, so row
            ' numbers can skip values.
            If ListaCoGeFattura.Count > 0 Then
                For Each ObjItem As Object In ListaCoGeFattura
                    ObjFatCoGe = CType(ObjItem, FunzioniFattureVendita.CoGeFattura)
                    If (ObjFatCoGe.ContoClie & "").Trim <> "" Then
                        'Inserisco il record del conto del cliente/fornitore.(Cliente/Fornitore/.....)
                        ContoClie = (ObjFatCoGe.ContoClie & "").Trim

                        ' The account description is fetched so it can be stored on the row
                        ' alongside the account code.
                        DescContoIva = ObjFAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ObjFatCoGe.ContoClie & "").Trim)

                        ' Type "T" row on the client account, with the causal's sign and the
                        ' line's amounts in document and company currency. It passes 0 in the
                        ' position where every later row passes Kreg, and the key it returns
                        ' becomes Kreg for all of them.
                        Kreg = InserisciRecordGiornale(DBdata, DBdataTran, Segno, False, ContaRegistrazioni, Rigo, (CausObj.Codice & "").Trim, "T", Descrizione, Valuta, ObjFatCoGe.Importo, ObjFatCoGe.ImportoVa, TestataFattura.Cambio, ObjFatCoGe.ContoClie, TestataFattura.DataFattura, TestataFattura.NumeroFattura, TestataFattura.DataFattura, DataCompetenzaIvaCoge, CodModalitaPagamento, TestataFattura.Chiave, NumProtocolloIva, (TestataFattura.IdSdi & "").Trim, "", RegIvaObj.Codice, RegIvaObj.TipoRegistro, 0, 0, 0, 0, "", 0, 0, GiaInseritaTestataRatRis, SezRegistrazione.PrimaNota, DescContoIva, 0, (CausObj.CodContatoreNumProto & "").Trim)

                        If Kreg <= 0 Then
                            Throw New JobException("er_inserisciRecordGiornale_TESTATA", JobInfoParams)
                        End If

                        ' Called with the new key in both positions. A False result stops the
                        ' transfer with the key attached to the job parameters.
                        If AttribuisciKregTestata(DBdata, DBdataTran, Kreg, Kreg) = False Then
                            JobInfoParams.Add(New JobInfoParam("KREG", Kreg))
                            Throw New JobException("er_AttribuisciKregTestata", JobInfoParams)
                        End If

                        ' The row is read back so the counterpart can copy its stored amounts,
                        ' account and account description.
                        Giroconto = RecuperaRecordGiornale(DBdata, DBdataTran, Kreg)
                        If Giroconto.Chiave <= 0 Then
                            JobInfoParams.Add(New JobInfoParam("KTESTATA", Kreg))
                            Throw New JobException("er_RecuperaRecordGiornale", JobInfoParams)
                        End If

                    Else
                        'inserisco la controparietà clie/forn
                        If ContoIntestazioneInserito = False Then
                            ' Type "C" counterpart row, using the same account and amounts as the
                            ' client-account row held in Giroconto but the opposite sign, linked
                            ' through Kreg. The flag set after it makes this row appear at most
                            ' once per invoice.
                            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, Rigo, (CausObj.Codice & "").Trim, "C", Descrizione, Valuta, Giroconto.ImportoMov, Giroconto.ImportoMovValAz, TestataFattura.Cambio, Giroconto.CodConto, TestataFattura.DataFattura, TestataFattura.NumeroFattura, TestataFattura.DataFattura, DataCompetenzaIvaCoge, CodModalitaPagamento, TestataFattura.Chiave, NumProtocolloIva, (TestataFattura.IdSdi & "").Trim, ObjFatCoGe.CodIva, RegIvaObj.Codice, RegIvaObj.TipoRegistro, 0, 0, 0, 0, "", 0, Kreg, False, SezRegistrazione.PrimaNota, Giroconto.DescConto, 0, (CausObj.CodContatoreNumProto & "").Trim) <= 0 Then
                                Throw New JobException("er_inserisciRecordGiornale_CONTROPARTITA", JobInfoParams)
                            End If
                            ContoIntestazioneInserito = True
                        End If
                    End If

                    Rigo = Rigo + 1
                Next

                If ListaImposteFat.Count > 0 Then
                    ImportoIva = 0
                    ImportoIvaValAz = ImportoIva

                    'Imposte con dettaglio
                    For Each ObjItem As Object In ListaImposteFat
                        ObjImposta = CType(ObjItem, FunzioniFattureVendita.CoGeImposteFat)

                        ' The sign pair is reset for each tax line because the reverse-charge
                        ' branch flips SegnoControp again. Without the reset, that flip would
                        ' carry over to the next tax line.
                        Select Case Segno
                            Case SegnoRecord.Positivo
                                SegnoControp = SegnoRecord.Negativo
                            Case SegnoRecord.Negativo
                                SegnoControp = SegnoRecord.Positivo
                        End Select

                        ' Codes are looked up again here because the pre-scan may have stopped
                        ' early without checking every line. Codes flagged NoIva then write no VAT
                        ' row at all and do not advance Rigo.
                        AcquistoObj = HashAssoggettamentoFiscale(ObjImposta.CodIva)
                        If (AcquistoObj.Codice & "").Trim = "" Then
                            JobInfoParams.Add(New JobInfoParam("CODIVA", ObjImposta.CodIva))
                            Throw New JobException("er_RecuperaAssoggettamentoFiscale", JobInfoParams)
                        End If
                        'Se il codice IVA è "FUORI LEVA" tutto ciò non deve essere versato
                        If Not AcquistoObj.NoIva Then

                            'Aggiunta 20080528 -------------------------------------------------------------------------
                            If AcquistoObj.ReverseCharge = True OrElse (AcquistoObj.OperazIntra <> "" AndAlso AcquistoObj.OperazIntra <> "N") Then

                                '-----------Caso di fattura reverse charge / intracomunitaria --------

                                ImportoIva = Decimal.Divide(Decimal.Multiply(ObjImposta.Importo, AcquistoObj.Aliquota), 100)
                                ' The VAT just computed comes from the taxable amount and the rate
                                ' rather than from the tax line. For example, a taxable 1000 at
                                ' rate 22 gives 220. When the company currency differs from the
                                ' row currency, that amount is divided by the exchange rate and
                                ' rounded to 2 decimals away from zero; for example, 220 / 1.1
                                ' gives 200.00.
                                ImportoIvaValAz = ImportoIva
                                If Login.ValutaAzienda <> Valuta Then
                                    ImportoIvaValAz = Math.Round(Decimal.Divide(ImportoIva, Cambio), 2, MidpointRounding.AwayFromZero)
                                End If

                                DescContoIva = ObjFAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ObjImposta.ContoIva & "").Trim)

                                ' Type "I" row on the tax line's VAT account with SegnoControp, on
                                ' the causal's register. It carries the taxable amount, the VAT,
                                ' their company-currency values and the non-deductible percentage,
                                ' and is linked through Kreg.
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, Rigo, (CausObj.Codice & "").Trim, "I", Descrizione, Valuta, ImportoIva, ImportoIvaValAz, TestataFattura.Cambio, ObjImposta.ContoIva, TestataFattura.DataFattura, TestataFattura.NumeroFattura, TestataFattura.DataFattura, DataCompetenzaIvaCoge, CodModalitaPagamento, TestataFattura.Chiave, NumProtocolloIva, (TestataFattura.IdSdi & "").Trim, ObjImposta.CodIva, RegIvaObj.Codice, RegIvaObj.TipoRegistro, ObjImposta.Importo, ImportoIva, ObjImposta.ImportoVa, ImportoIvaValAz, "", AcquistoObj.PercIndetr, Kreg, False, SezRegistrazione.PrimaNota, DescContoIva, 0, (CausObj.CodContatoreNumProto & "").Trim) <= 0 Then
                                    ' Unlike the JobExceptions elsewhere, a plain Exception is
                                    ' caught by the general handler, so this failure makes the
                                    ' method return -1 instead of rethrowing.
                                    Throw New Exception("er_inserisciRecordGiornale_IVA")
                                End If

                                Rigo = Rigo + 1

                                'Inserisco la riga dell'iva a credito immediatamente a credito
                                'Imposto il segno del record di segno contrario 

                                Select Case SegnoControp
                                    ' Flipping SegnoControp again gives the mirrored row the
                                    ' causal's own sign. For example, with a Positivo causal the
                                    ' first VAT row is Negativo and the mirrored row Positivo, so
                                    ' the two VAT rows offset each other.
                                    Case SegnoRecord.Positivo
                                        SegnoControp = SegnoRecord.Negativo
                                    Case SegnoRecord.Negativo
                                        SegnoControp = SegnoRecord.Positivo
                                End Select


                                Dim RegIvaDeduc As New FunzioniAnagrafiche.RegistroIVA
                                Dim CodRegIVADeduc As String
                                ' The mirrored row goes on the register named by the causal's
                                ' CodRegIvaVenditeXIntra. A blank code stops the transfer at
                                ' warning level, and an unknown code at error level.
                                CodRegIVADeduc = (ObjCausaleCont.CodRegIvaVenditeXIntra & "").Trim

                                If CodRegIVADeduc.Trim = "" Then
                                    JobInfoParams.Add(New JobInfoParam("CAUSCONT", ObjCausaleCont.CodRegIvaVenditeXIntra))
                                    Throw New JobException("er_NoCodRegIvaIntra", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                                End If

                                ' A code missing from HashRegIva yields a new, empty register, so
                                ' the Codice check that follows reports it.
                                RegIvaDeduc = If(HashRegIva.ContainsKey(CodRegIVADeduc.Trim), HashRegIva.Item(CodRegIVADeduc.Trim), New FunzioniAnagrafiche.RegistroIVA)

                                If (RegIvaDeduc.Codice & "").Trim = "" Then
                                    JobInfoParams.Add(New JobInfoParam("CODREGIVA", CodRegIVADeduc))
                                    Throw New JobException("er_RecuperaRegistroIVA", JobInfoParams)
                                End If


                                'AcquistoObj.ContoStandardAcquisti - Il conto parametrizzato nell'aliquota IVA (Assoggettamento Fiscale) per la generazione in COGE! 
                                Dim ContoIvaCre As String
                                ' Account for the mirrored row: the VAT code's
                                ' ContoStandardAcquisti, falling back to the "CIVAACQ" default.
                                ' With neither, the transfer stops at warning level.
                                ContoIvaCre = AcquistoObj.ContoStandardAcquisti

                                If ContoIvaCre.Trim = "" Then
                                    If HashValoriDefConta.ContainsKey("CIVAACQ") AndAlso (HashValoriDefConta.Item("CIVAACQ") & "").trim <> "" Then
                                        ContoIvaCre = (HashValoriDefConta.Item("CIVAACQ") & "").trim
                                    End If
                                End If

                                If (ContoIvaCre & "").Trim = "" Then
                                    Throw New JobException("er_NOContoIvaAcquisto", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
                                End If

                                Dim ListaRegistrazioniIVA As ArrayList = Nothing

                                Dim NumProtoConto As String = ""


                                'Se è automatico allora lo verifica
                                If CausFiscIntra.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then

                                    ' With an automatic counter on the intra causal, a new
                                    ' protocol number is computed for the invoice date. It is then
                                    ' checked for uniqueness within the year taken from the first
                                    ' four characters of DataFattura, excluding the current Kreg.
                                    NumProtoConto = CalcolaNumProtocollo(DBdata, DBdataTran, CausFiscIntra, TestataFattura.DataFattura, "", 0, "", True, False, ListaRegistrazioniIVA, "")


                                    ' A blank computed number skips both uniqueness checks and is
                                    ' still used on the row. Purchase-invoice causals get an extra
                                    ' uniqueness check against invoices through the read
                                    ' connection.
                                    If (NumProtoConto & "").Trim <> "" Then
                                        If Not ControllaProtocolloUnivoco(DBdata, DBdataTran, NumProtoConto, CausFiscIntra.CodContatoreNumProto, TestataFattura.DataFattura.ToString.Substring(0, 4), "DATAREGISTRAZIONE", Kreg) Then
                                            Throw New JobException("er_ControllaProtocolloUnivocoIntra", JobInfoParams)
                                        End If

                                        If CausFiscIntra.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattAcquisto Then
                                            If Not ControllaProtocolloUnivocoFattura(DBDataRead, (NumProtoConto & "").Trim, CausFiscIntra, 0, CausFiscIntra.CodContatoreNumProto, "DATAREGISTRAZIONE", TestataFattura.DataFattura.ToString.Substring(0, 4)) Then
                                                Throw New JobException("er_ControllaProtocolloUnivocoFatturaIntra", JobInfoParams)
                                            End If
                                        End If
                                    End If

                                Else
                                    'Qui va bene il valore passato come NumeroProtoccolloIva
                                    NumProtoConto = NumProtocolloIva

                                End If

                                'Prelevo il la descrizione conto dell'iva
                                DescContoIva = ObjFAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoIvaCre & "").Trim)

                                ' Mirrored type "I" row with the same VAT amounts as the first
                                ' one, posted on ContoIvaCre. It uses the deduction register, the
                                ' protocol number chosen above and the intra causal's counter code
                                ' instead of the sale causal's.
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, Rigo, (CausObj.Codice & "").Trim, "I", Descrizione, Valuta, ImportoIva, ImportoIvaValAz, TestataFattura.Cambio, ContoIvaCre, TestataFattura.DataFattura, TestataFattura.NumeroFattura, TestataFattura.DataFattura, DataCompetenzaIvaCoge, CodModalitaPagamento, TestataFattura.Chiave, NumProtoConto, (TestataFattura.IdSdi & "").Trim, ObjImposta.CodIva, RegIvaDeduc.Codice, RegIvaDeduc.TipoRegistro, ObjImposta.Importo, ImportoIva, ObjImposta.ImportoVa, ImportoIvaValAz, "", AcquistoObj.PercIndetr, Kreg, False, SezRegistrazione.PrimaNota, DescContoIva, 0, (CausFiscIntra.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If

                                Rigo = Rigo + 1

                                ' The counter is advanced only after the row using the number has
                                ' been written. A failed insert therefore throws before the
                                ' counter is touched.
                                If CausFiscIntra.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                                    If Not SettaContatoreProtocollo(DBdata, DBdataTran, CausFiscIntra.CodContatoreNumProto, NumProtoConto, TestataFattura.DataFattura) Then
                                        JobInfoParams.Add(New JobInfoParam("CODCONT", CausFiscIntra.CodContatoreNumProto))
                                        Throw New JobException("er_SettaContatoreProtocollo", JobInfoParams)
                                    End If

                                End If

                            Else
                                'CASO OR ALTRI CASI (IVA NON DEDUCIBILE)
                                'Inserisco la riga dell'IVA a debito con segno rovesciato ( CREDITO )

                                DescContoIva = ObjFAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ObjImposta.ContoIva & "").Trim)

                                ' Ordinary VAT line: the tax line's stored tax and its
                                ' company-currency value are posted on its VAT account with
                                ' SegnoControp, using the causal's register and the protocol
                                ' number passed in.
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, Rigo, (CausObj.Codice & "").Trim, "I", Descrizione, Valuta, ObjImposta.Imposta, ObjImposta.ImpostaVA, TestataFattura.Cambio, ObjImposta.ContoIva, TestataFattura.DataFattura, TestataFattura.NumeroFattura, TestataFattura.DataFattura, DataCompetenzaIvaCoge, CodModalitaPagamento, TestataFattura.Chiave, NumProtocolloIva, (TestataFattura.IdSdi & "").Trim, ObjImposta.CodIva, RegIvaObj.Codice, RegIvaObj.TipoRegistro, ObjImposta.Importo, ObjImposta.Imposta, ObjImposta.ImportoVa, ObjImposta.ImpostaVA, "", AcquistoObj.PercIndetr, Kreg, False, SezRegistrazione.PrimaNota, DescContoIva, 0, (CausObj.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If

                                Rigo = Rigo + 1

                            End If

                        End If
                    Next

                End If

                ' The invoice client's nation must be a key in hashNazioni; otherwise the transfer
                ' stops with that nation attached to the job parameters.
                If hashNazioni.ContainsKey((CStr(ObjClieFatt.Nazione) & "").Trim) = False Then
                    JobInfoParams.Add(New JobInfoParam("NAZIONE", CStr(ObjClieFatt.Nazione)))
                    Throw New JobException("er_hashNazioni", JobInfoParams)
                End If

                Dim NazioneIntestatario As FunzioniAnagrafiche.Nazione = hashNazioni((CStr(ObjClieFatt.Nazione) & "").Trim)

                If NazioneIntestatario.UE AndAlso NazioneIntestatario.Codice <> CDbl(Login.NazioneAzienda) AndAlso Not ObjCausaleVendita.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                End If

            Else
                Throw New JobException("er_TotFatRic", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.Warning)
            End If


            'DELIRIO ANALITICA CON CONTI ANALITICI.......
            If ListaCoAnFattura IsNot Nothing AndAlso ListaCoAnFattura.Count > 0 Then

                ' Analytic rows use the counter sign; for example, a Negativo causal gives
                ' Positivo.
                Select Case Segno
                    Case SegnoRecord.Positivo
                        SegnoControp = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        SegnoControp = SegnoRecord.Positivo
                End Select

                Dim ObjFatAnImComp As FunzioniFattureVendita.CoAnFattura
                Dim ObjContoFatt As FunzioniAnagraficheCoge.Conto = Nothing

                For Each ObjItem As Object In ListaCoAnFattura

                    ObjFatAnImComp = CType(ObjItem, FunzioniFattureVendita.CoAnFattura)

                    ' Only analytic lines with no client account and a non-blank counterpart are
                    ' candidates. A counterpart account that cannot be found is skipped without
                    ' error.
                    If (ObjFatAnImComp.ContoClie & "").Trim = "" AndAlso (ObjFatAnImComp.Contropartita & "").Trim <> "" Then

                        ObjContoFatt = ObjFAnagraficheCoge.RecuperaConto(DBDataRead, (ObjFatAnImComp.Contropartita & "").Trim, False)

                        If (ObjContoFatt.Codice & "").Trim = "" Then
                            Continue For
                        End If

                        ' Only counterpart accounts flagged UsaAnalitica get an analytic row. The
                        ' row links to Kreg, passes the counterpart in both account positions, and
                        ' uses today's date as a yyyyMMdd integer together with the header
                        ' competence date. A failure reports the counterpart, cost centre and cost
                        ' item.
                        If ObjContoFatt.UsaAnalitica = True Then
                            'Riinserisce sempre il conto della contropartita in analitica
                            If InserisciRecordGiornaleCoAn(DBdata, DBdataTran, Kreg, (ObjFatAnImComp.Contropartita & "").Trim, (ObjFatAnImComp.Contropartita & "").Trim, (ObjFatAnImComp.CentroDiCosto & "").Trim, (ObjFatAnImComp.VoceDiCosto & "").Trim, ObjFatAnImComp.Importo, ObjFatAnImComp.ImportoVa, CInt(System.DateTime.Now.ToString("yyyyMMdd")), TestataFattura.DataCompetenza, SegnoControp, "", "") <= 0 Then
                                JobInfoParams.Add(New JobInfoParam("CONTROP", ObjFatAnImComp.Contropartita))
                                JobInfoParams.Add(New JobInfoParam("CENTRO", ObjFatAnImComp.CentroDiCosto))
                                JobInfoParams.Add(New JobInfoParam("VOCE", ObjFatAnImComp.VoceDiCosto))
                                Throw New JobException("er_InserisciRecordGiornaleCoAn", JobInfoParams)
                            End If
                        End If

                    End If

                Next

            End If


            '''' IN CASO DI RITENUTA inserisco le 2 righe di contabilità generale!!!!!

            If TestataFattura.TotRitenuta <> 0 Then

                ' Runs only for a non-zero withholding total on the invoice. It writes two "R"
                ' rows that move that total between the client account and the withholding
                ' account.
                Dim RitAcconto As New FunzioniAnagrafiche.RitenutaAcconto
                Dim CodRitenuta As String = ""
                Dim ContoRitenuta As String = ""

                '**** recupero del codice ritenuta d'acconto preso in carico dalla prima riga
                Dim ListaRigheFatVen As ArrayList = ObjFattureVendita.RecuperaRigheFatturaVendita(DBdata, DBdataTran, TestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
                ' The withholding code comes from the first invoice row that has one. If no row
                ' has a code, it stays blank and is looked up as such.
                If Not ListaRigheFatVen Is Nothing AndAlso Not ListaRigheFatVen Is System.DBNull.Value Then
                    If ListaRigheFatVen.Count > 0 Then

                        Dim RigaFat As FunzioniFattureVendita.RigaFattura
                        For Each ObjRiga As Object In ListaRigheFatVen
                            RigaFat = CType(ObjRiga, FunzioniFattureVendita.RigaFattura)
                            If (RigaFat.CodRitenuta & "").Trim <> "" Then
                                CodRitenuta = (RigaFat.CodRitenuta & "").Trim
                                Exit For
                            End If
                        Next
                    End If
                End If

                RitAcconto = Me.FunzioniAnagrafiche.RecuperaRitenutaAccontoDaCodice(DBDataRead, (CodRitenuta & "").Trim)
                If (RitAcconto.Codice & "").Trim = "" Then
                    JobInfoParams.Add(New JobInfoParam("RITAC", CodRitenuta))
                    Throw New JobException("er_RecuperaRitenutaAccontoDaCodice", JobInfoParams)
                End If

                ' Account from the withholding record, falling back to the "CIRPEF" default; with
                ' neither, the transfer stops.
                ContoRitenuta = (RitAcconto.ContoCOGE & "").Trim
                'se è vuoto imposto il conto con valore default
                If (ContoRitenuta & "").Trim = "" Then
                    If HashValoriDefConta.ContainsKey("CIRPEF") AndAlso (HashValoriDefConta.Item("CIRPEF") & "").trim <> "" Then
                        ContoRitenuta = (HashValoriDefConta.Item("CIRPEF") & "").trim
                    End If

                    If (ContoRitenuta & "").Trim = "" Then Throw New JobException("er_RecuperaValoreContoDefault_CIRPEF", JobInfoParams)
                End If

                ' Both signs swap here. The client row takes the opposite of the causal's sign and
                ' the withholding account takes the causal's own sign; for example, a Positivo
                ' causal gives client Negativo and withholding Positivo.
                Select Case Segno
                    Case SegnoRecord.Positivo
                        Segno = SegnoRecord.Negativo
                        SegnoControp = SegnoRecord.Positivo
                    Case SegnoRecord.Negativo
                        Segno = SegnoRecord.Positivo
                        SegnoControp = SegnoRecord.Negativo
                End Select

                Riga = ""
                ImportoMov = 0
                ImportoMovValAz = 0

                Descrizione = "Ritenuta VS. FT. " & ObjIntestatario.RagioneSociale & ""
                ' Company-currency amount of the withholding. For example, a total of 200 at
                ' exchange rate 1.25 gives 160.00; with matching currencies it equals the total.
                Dim TmpImportoRit As Decimal = TestataFattura.TotRitenuta
                If Login.ValutaAzienda <> Valuta Then
                    TmpImportoRit = Math.Round(Decimal.Divide(TestataFattura.TotRitenuta, Cambio), 2, MidpointRounding.AwayFromZero)
                End If

                '1° riga
                DescContoIva = ObjFAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoClie & "").Trim)

                ' First withholding row, on ContoClie, which holds the client account of the last
                ' client-account line in the CoGe loop. It is linked through Kreg.
                If InserisciRecordGiornale(DBdata, DBdataTran, Segno, False, ContaRegistrazioni, Rigo, (CausObj.Codice & "").Trim, "R", Descrizione, Valuta, TestataFattura.TotRitenuta, TmpImportoRit, TestataFattura.Cambio, ContoClie, TestataFattura.DataFattura, TestataFattura.NumeroFattura, TestataFattura.DataFattura, DataCompetenzaIvaCoge, CodModalitaPagamento, TestataFattura.Chiave, NumProtocolloIva, (TestataFattura.IdSdi & "").Trim, "", RegIvaObj.Codice, RegIvaObj.TipoRegistro, 0, 0, 0, 0, "", 0, Kreg, False, SezRegistrazione.PrimaNota, DescContoIva, 0, (CausObj.CodContatoreNumProto & "").Trim) <= 0 Then
                    Throw New JobException("er_inserisciRecordGiornale_RitenutaTESTATA", JobInfoParams)
                End If

                Rigo += 1

                '2° riga
                DescContoIva = ObjFAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoRitenuta & "").Trim)

                ' Second withholding row on the withholding account with the counter sign and the
                ' same amounts, taking the next Rigo.
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, Rigo, (CausObj.Codice & "").Trim, "R", Descrizione, Valuta, TestataFattura.TotRitenuta, TmpImportoRit, TestataFattura.Cambio, (ContoRitenuta & "").Trim, TestataFattura.DataFattura, TestataFattura.NumeroFattura, TestataFattura.DataFattura, DataCompetenzaIvaCoge, CodModalitaPagamento, TestataFattura.Chiave, NumProtocolloIva, (TestataFattura.IdSdi & "").Trim, "", RegIvaObj.Codice, RegIvaObj.TipoRegistro, 0, 0, 0, 0, "", 0, Kreg, False, SezRegistrazione.PrimaNota, DescContoIva, 0, (CausObj.CodContatoreNumProto & "").Trim) <= 0 Then
                    Throw New JobException("er_inserisciRecordGiornale__RitenutaCONTROPARTITA", JobInfoParams)
                End If

                Rigo += 1

            End If

            '' ABBIAMO TROVATO DEI RATEI RISCONTI PREDEFINITI DA SCRIVERE
            If GiaInseritaTestataRatRis = True Then
                ' For each predefined accrual/deferral: its account must exist; a header linked to
                ' Kreg and the invoice number is inserted and read back; then its installments are
                ' calculated from the invoice date. The read-back header is what the later steps
                ' receive.
                If Not ListaRateiRiscontiKFatt Is Nothing AndAlso ListaRateiRiscontiKFatt.Count > 0 Then
                    For Each ObjRatRis As FunzioniFattureVendita.RateoRiscontoFatVen In ListaRateiRiscontiKFatt

                        Dim ObjContoPredef As FunzioniAnagraficheCoge.Conto = ObjFAnagraficheCoge.RecuperaConto(DBDataRead, ObjRatRis.Conto, False)
                        If (ObjContoPredef.Codice & "").Trim = "" Then
                            JobInfoParams.Add(New JobInfoParam("CONTO", ObjRatRis.Conto))
                            Throw New JobException("er_RecuperaConto", JobInfoParams)
                        End If

                        ChiaveTestataRatRis = InserisciTestataRateoRisconto(DBDataRead, DBdata, DBdataTran, ObjRatRis.Tipo, ObjRatRis.DataIniComp, ObjRatRis.DataFineComp, ObjRatRis.Conto, ObjRatRis.Valuta, ObjRatRis.Cambio, ObjRatRis.Importo, ObjRatRis.ImportoVA, ObjRatRis.KFatt, Kreg, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita, TestataFattura.NumeroFattura, ObjRatRis.Descrizione, ObjRatRis.UsaAnalitica)
                        If ChiaveTestataRatRis <= 0 Then
                            Throw New JobException("er_InserisciTestataRateoRisconto", JobInfoParams)
                        End If

                        Dim ObjTestataRatRis As TestataRateoRisconto = RecuperaTestataRateoRisconto(DBdata, DBdataTran, ChiaveTestataRatRis)
                        If ObjTestataRatRis.Chiave <= 0 Then
                            JobInfoParams.Add(New JobInfoParam("RATRIS", ChiaveTestataRatRis))
                            Throw New JobException("er_RecuperaTestataRateoRisconto", JobInfoParams)
                        End If

                        If Not CalcolaScaglioniRigheRateoRisconto(DBdata, DBdataTran, ObjTestataRatRis, TestataFattura.DataFattura) Then
                            JobInfoParams.Add(New JobInfoParam("RATRIS", ChiaveTestataRatRis))
                            Throw New JobException("er_CalcolaScaglioniRigheRateoRisconto", JobInfoParams)
                        End If

                        'Costruisco la ripartizione analitica predefinita dei conti del rateo\risconto

                        If ObjRatRis.UsaAnalitica = True AndAlso ObjContoPredef.UsaAnalitica = True Then
                            If PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis(DBdata, DBdataTran, DBDataRead, ObjTestataRatRis, ContaRegistrazioni, ObjContoPredef, HashValoriDefConta, ChiaveTask, JobInfoParams) <= 0 Then
                                JobInfoParams.Add(New JobInfoParam("RATRIS", ChiaveTestataRatRis))
                                Throw New JobException("er_PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis", JobInfoParams)
                            End If
                        End If

                        'Costruisco la lista delle rilevazione mensile per conto del rateo\risconto

                        If ObjTestataRatRis.ModRilevazRatRis = FunzioniContabilita.ModRilevazRatRis.MensilePrimaNota OrElse ObjTestataRatRis.ModRilevazRatRis = FunzioniContabilita.ModRilevazRatRis.MensileExtraCont Then
                            ' Monthly postings are written only for the two monthly detection
                            ' modes, prima nota and extra-accounting.
                            If PegasoWeb_Transf_InserisciRilevazioniMensiliRatRis(DBdata, DBdataTran, DBDataRead, ObjTestataRatRis, ContaRegistrazioni, ObjContoPredef, HashValoriDefConta) = False Then
                                Throw New JobException("er_PegasoWeb_Transf_InserisciRilevazioneMensileRatRis", JobInfoParams)
                            End If
                        End If

                    Next
                End If
            End If

            ' Returns Kreg, the key of the last client-account row, which every other row written
            ' above references.
            Return Kreg

        Catch exJob As JobException
            ' Job exceptions are logged and rethrown, so the caller keeps the message key, the
            ' level and the parameters collected in JobInfoParams.
            Utility.LogRecord(exJob, "PegasoWeb_Transf_DatiAutoFatt")
            Throw exJob
        Catch ex As Exception
            ' Any other exception is logged and reported to the caller as -1 instead of being
            ' rethrown.
            Utility.LogRecord(ex, "PegasoWeb_Transf_DatiAutoFatt")
            Return -1
        End Try


    End Function

#End Region

End Class
