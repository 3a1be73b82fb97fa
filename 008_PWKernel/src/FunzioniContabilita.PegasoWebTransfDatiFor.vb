' Posts one supplier invoice into the general journal, inside the caller's ODBC transaction, as a
' single private function of the accounting class. It reads the invoice's ledger lines, tax lines,
' analytic lines, asset lines and accrual/deferral lines, and writes journal rows in a fixed
' order: header, counter-entries, VAT, non-deductible VAT, analytic splits, withholdings, assets
' and accruals. For invoices flagged as still to be received, it then adds a second registration
' that moves the amounts off the transit accounts. Local hashtables keyed by "account;sign" or
' "account;tax code" carry running totals from one phase to the next. These totals drive the
' rounding corrections applied at the end of the VAT and analytic phases.
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

#Region "FUNZIONI Pegasoweb - trasferimento dati"

    ''' <summary>
    ''' Returns the journal key of the invoice header row, which later rows use as their parent key.
    ''' Writes go through DBdata/DBdataTran, while lookups of accounts, descriptions and master data
    ''' use DBDataRead. Validation failures are raised as job exceptions carrying JobInfoParams; the
    ''' function adds entries to the caller's list before throwing, so the list grows across calls.
    ''' The causale, register, tax-code and nation lookups passed in are read by key and are never
    ''' modified here.
    ''' </summary>
    Private Function PegasoWeb_Transf_DatiFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, TestataFattura As FunzioniFattureFornitore.TestataFatturaFornitore,
                                              HashCausaliVendita As SortedList, HashAssoggettamentoFiscale As SortedList, hashNazioni As SortedList,
                                              HashRegIva As Generic.Dictionary(Of String, FunzioniAnagrafiche.RegistroIVA), ObjIntestatario As FunzioniElementi.AnagraficaElementi,
                                              ContaRegistrazioni As Integer, ObjCausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto, objCausaleCont As FunzioniAnagrafiche.CausaleContabile,
                                              ChiaveTask As Integer, JobInfoParams As List(Of TelnoVan.Exceptions.JobInfoParam)) As Integer
        ' Job exceptions are logged and re-thrown, so the caller can roll back and report them.
        ' Any other exception, such as a date that fails to parse or a Boolean.Parse on a bad
        ' parameter, is logged and turned into a return value of -1, so the caller must check for
        ' it.
        Try
            Dim HashParamCOGE As Generic.Dictionary(Of String, String)
            Dim HashParamFatFor As Generic.Dictionary(Of String, String)
            Dim UsaDitta As Boolean
            Dim HashGestCespiti As Generic.Dictionary(Of String, String)

            HashParamCOGE = Utility.GetParameters("Coge", "", True)
            ' HashParamFatFor is read only later, for the DATACOMPIVACOGE option that chooses the
            ' VAT competence date.
            HashParamFatFor = Utility.GetParameters("GestioneFattureFornitore", "", True)
            ' UsaDitta defaults to True and only changes when the GestioneCespiti parameter
            ' USADITTA is non-blank. Boolean.Parse accepts only "True"/"False" text; anything else
            ' ends in the generic catch with -1. The flag is passed only to the asset-cost lookup
            ' and linking calls near the end.
            UsaDitta = True

            'parametri usaditta
            HashGestCespiti = Utility.GetParameters("GestioneCespiti", "", True)

            If (HashGestCespiti.ContainsKey("USADITTA") AndAlso HashGestCespiti("USADITTA") <> "") Then
                UsaDitta = Boolean.Parse(HashGestCespiti("USADITTA"))
            End If

            Dim Chiaveregistrazione As Integer = 0
            Dim ObjFattureFor As New FunzioniFattureFornitore(Login)
            Dim ObjModPag As New FunzioniModalitaPagamento(Login)
            Dim ObjElementi As New FunzioniElementi(Login)
            Dim ObjProdotti As New FunzioniProdotti(Login)
            Dim ObjPW As New FunzioniPegasoWeb(Login)
            Dim ObjCoge As New FunzioniAnagraficheCoge(Login)
            Dim ObjCespiti As New FunzioniCespiti(Login)
            Dim ComandoOdbc As OdbcCommand = Nothing
            Dim HashParamConta As Hashtable

            ' HashParamConta is the source of every fallback account and causale used below: the
            ' transit accounts for invoices to be received, CIVAVEN, CIRPEF, CONTOENASARCO and
            ' CAUSCONTFATTRICE. Keys are probed with ContainsKey and blank values count as
            ' missing.
            HashParamConta = ObjPW.RecuperaHashValoriDefConta(DBDataRead)

            ' The company nation is required because it is the key into hashNazioni, whose
            ' currency is the fallback when the invoice has none.
            If Login.NazioneAzienda = "" Then
                Throw New TelnoVan.Exceptions.JobException("er_login.NAZIONE", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
            End If

            'leggo parametri finanziari legati all'intestatario
            Dim ParametriFinanz As FunzioniElementi.ParametriFinanziari
            ParametriFinanz = ObjIntestatario.AttributiFinanziari
            ' The supplier's financial attributes must exist; a blank code stops the posting with
            ' a warning-level job exception that names the supplier code.
            If If(CStr(ParametriFinanz.Codice), "").Trim = "" Then
                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("INTESTATARIO", ObjIntestatario.Codice))
                Throw New TelnoVan.Exceptions.JobException("er_PrelevaPfin", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
            End If
            Dim ContoDefAnaliticaCOGE As String
            ContoDefAnaliticaCOGE = ""
            ' Uses the supplier's standard account when present and otherwise the invoice's
            ' element code.
            If If(ParametriFinanz.ContoStandard, "").Trim <> "" Then
                ContoDefAnaliticaCOGE = ParametriFinanz.ContoStandard
            Else
                ContoDefAnaliticaCOGE = TestataFattura.CodiceElemento
            End If

            Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento
            ' The payment method is looked up on the read connection, and its code is copied into
            ' every row of the main registration. A blank code means the invoice's method was not
            ' found.
            ModalitaPagamento = ObjModPag.RecuperaModalitaPagamento(DBDataRead, TestataFattura.ModalitaPagamento, False)
            If If(ModalitaPagamento.Codice, "").Trim = "" Then
                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("MODPAG", TestataFattura.ModalitaPagamento))
                Throw New TelnoVan.Exceptions.JobException("er_ModalitaPagamento", JobInfoParams)
            End If

            Dim ValoriAssoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
            Dim ObjRegIva As FunzioniAnagrafiche.RegistroIVA = Nothing
            Dim NazioneEsteraIva As Boolean = False

            ' The ledger lines hold one row carrying ContoClie, which becomes the header, plus one
            ' row per counter-entry account. An empty list aborts because there would be nothing
            ' to balance.
            Dim ListaImponibileFatt As ArrayList = ObjFattureFor.RecuperaListaCoGeFattura(DBdata, DBdataTran, TestataFattura.Chiave)
            If (ListaImponibileFatt Is Nothing OrElse ListaImponibileFatt.Count <= 0) Then
                Throw New TelnoVan.Exceptions.JobException("er_RecuperaListaCoGeFattura", JobInfoParams)
            End If
            'recupero imposte della fattura
            Dim ListaImposteFatt As ArrayList = ObjFattureFor.RecuperaListaCoGeImposteFat(DBdata, DBdataTran, TestataFattura.Chiave)
            If (ListaImposteFatt Is Nothing OrElse ListaImposteFatt.Count <= 0) Then
                Throw New TelnoVan.Exceptions.JobException("er_RecuperaListaCoGeImposteFat", JobInfoParams)
            End If

            Dim ListaRigheFatt As ArrayList = Nothing

            ' Analytic lines are loaded, and required to be non-empty, only when the causale does
            ' not exclude analytics. Otherwise ListaRigheFatt stays Nothing, and both the analytic
            ' split and the difference correction below do nothing.
            If Not objCausaleCont.EscludiAnalitica Then
                'recupero righe fattura
                ListaRigheFatt = ObjFattureFor.RecuperaListaCoAnFattura(DBdata, DBdataTran, TestataFattura.Chiave)
                If (ListaRigheFatt Is Nothing OrElse ListaRigheFatt.Count <= 0) Then
                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaListaCOANFattura", JobInfoParams)
                End If
            End If

            Dim listaCespiti As ArrayList = Nothing
            ' Asset lines are optional: when the causale excludes assets, or the list comes back
            ' empty, the asset phase is skipped.
            If Not objCausaleCont.EscludiCespiti Then
                listaCespiti = ObjFattureFor.RecuperaListaCespDaKFattura(DBdata, DBdataTran, TestataFattura.Chiave)
            End If
            ' Scans the tax lines and stops at the first code that is reverse charge or has an
            ' intra-community operation other than blank or "N". A single such line is enough to
            ' require the second causale loaded next.
            If (Not ListaImposteFatt Is Nothing AndAlso ListaImposteFatt.Count > 0) Then
                For Each CoGeImp As FunzioniFattureFornitore.CoGeImposteFat In ListaImposteFatt
                    ValoriAssoggettamentoFiscale = HashAssoggettamentoFiscale(CoGeImp.CodIva)
                    If If(ValoriAssoggettamentoFiscale.Codice, "").Trim = "" Then
                        JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CODIVA", CoGeImp.CodIva))
                        Throw New TelnoVan.Exceptions.JobException("er_RecuperaAssoggettamentoFiscale", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
                    End If
                    If (ValoriAssoggettamentoFiscale.ReverseCharge OrElse (ValoriAssoggettamentoFiscale.OperazIntra <> "" AndAlso ValoriAssoggettamentoFiscale.OperazIntra <> "N")) Then
                        NazioneEsteraIva = True
                        Exit For
                    End If
                Next
            End If

            Dim CausaleOrigini1 As FunzioniAnagrafiche.CausaleContabile = objCausaleCont
            Dim CausaleOrigini2 As FunzioniAnagrafiche.CausaleContabile = Nothing
            ' The intra causale named by CausaleFiscIntra supplies the protocol counter for the
            ' sales-register VAT row that mirrors each reverse-charge tax line. It must exist
            ' whenever NazioneEsteraIva is set.
            If NazioneEsteraIva Then
                CausaleOrigini2 = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, If(objCausaleCont.CausaleFiscIntra, "").Trim)
                If If(CausaleOrigini2.Codice, "").Trim = "" Then
                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALEFISCINTRA", objCausaleCont.CausaleFiscIntra))
                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaCausaleContabile", JobInfoParams)
                End If
            End If

            'gestione valori registri
            If HashRegIva.ContainsKey(CausaleOrigini1.CodRegIva) Then
                ObjRegIva = HashRegIva(CausaleOrigini1.CodRegIva)
                If If(ObjRegIva.Codice, "").Trim = "" Then
                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CODREGIVA", CausaleOrigini1.CodRegIva))
                    Throw New TelnoVan.Exceptions.JobException("er_HashRegistri", JobInfoParams)
                End If
            End If

            ' Causales flagged ObbRegIvainRegi refuse to post without a VAT register, raising a
            ' warning that names the causale code.
            If (CausaleOrigini1.ObbRegIvainRegi AndAlso If(ObjRegIva.Codice, "").Trim = "") Then
                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSCONT", CausaleOrigini1.Codice))
                Throw New TelnoVan.Exceptions.JobException("er_ObbligatorioRegIva", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
            End If

            Dim HashRigheIva As New Hashtable
            Dim HashRigheIvaInv As New Hashtable
            Dim HashTotIndetr As New Hashtable

            Dim ObjNazione As FunzioniAnagrafiche.Nazione
            ObjNazione = hashNazioni(Login.NazioneAzienda)

            Dim TotaleFattura As Decimal = 0
            Dim ImponibileFattura As Decimal = 0
            Dim ImponibileFatturaValAz As Decimal = 0
            Dim HashTotIva As New Hashtable
            Dim HashTotIvaVa As New Hashtable
            Dim NoteOrdine As String = ""
            Dim OsservazioniTestata As String = ""
            Dim AliquotaIva As Decimal = 0
            Dim ContiDefault As FunzioniPegasoWeb.ContiContDefault = Nothing
            Dim CodContoIvaCOGE As String = ""
            Dim ValoriDef As New Hashtable
            Dim ArrayScadenze As New ArrayList

            Dim SegnoReg As SegnoRecord
            Dim SegnoRegOpp As SegnoRecord
            ' SegnoReg is the causale's sign and goes on the header row. SegnoRegOpp is its
            ' opposite and goes on the counter-entries. A causale sign that is neither Positivo
            ' nor Negativo leaves both equal. Later phases recompute SegnoRegOpp from SegnoReg
            ' before use, because the intra VAT branch toggles it.
            SegnoReg = CType(CausaleOrigini1.Segno, SegnoRecord)
            SegnoRegOpp = CType(CausaleOrigini1.Segno, SegnoRecord)
            Select Case SegnoReg
                Case SegnoRecord.Positivo
                    SegnoRegOpp = SegnoRecord.Negativo
                Case SegnoRecord.Negativo
                    SegnoRegOpp = SegnoRecord.Positivo
            End Select

            Dim NumRiga As Integer = 1
            Dim CodiceElementoResoVenditrice As String = ""
            Dim ContoClieInvio As String = ""
            Dim CodContAppoggio As String = ""
            Dim HashTotaleIvaCoAn As New Hashtable
            Dim CodPartita As String = ""
            Dim TotaleIndetVal As Decimal = 0
            Dim TotIndetVA As Decimal = 0
            Dim TotaleIvaVal As Decimal = 0
            Dim TotaleIvaValVa As Decimal = 0
            Dim TotaleRegVal As Decimal = 0
            Dim TotaleRegValVA As Decimal = 0
            'importi iva indetraibile per contropartita;codice iva
            Dim HashTotaleIndetrConto As New Hashtable
            Dim HashTotaleIndetrVaConto As New Hashtable
            'importi iva indetraibile per conto iva;codice iva
            Dim HashTotaleIndetrIva As New Hashtable
            Dim HashTotaleIndetrVaIva As New Hashtable
            Dim Valuta As String = ""
            Dim DescrizioneConto As String = ""
            ' Default row description: the fixed prefix plus the supplier's company name. The
            ' withholding phase rebuilds it.
            Dim DescrizioneRegistrazione As String = "VS. FT. " & ObjIntestatario.RagioneSociale
            Dim CodModPag As String = ModalitaPagamento.Codice

            ' The invoice currency wins. Otherwise the company nation's currency is used, and with
            ' neither present the posting stops with a warning.
            If If(TestataFattura.Valuta, "").Trim <> "" Then
                Valuta = TestataFattura.Valuta
            ElseIf If(ObjNazione.CodiceValuta, "").Trim <> "" Then
                Valuta = ObjNazione.CodiceValuta
            Else
                Throw New TelnoVan.Exceptions.JobException("er_Valuta", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
            End If

            ' Company-currency amounts are obtained by dividing by this rate. For example, 110.00
            ' at a rate of 1.1 gives 100.00, rounded to two decimals away from zero. The division
            ' only happens when Valuta differs from the company currency.
            Dim CambioFattura As Decimal = CDec(TestataFattura.Cambio)
            Dim DataRegistrStr As String = CStr(TestataFattura.DataRegistrazione)
            Dim DataCompetenzaInserimento As Integer = TestataFattura.DataCompetenza
            ' Invoice dates are stored as yyyyMMdd integers. ParseExact throws on any other shape,
            ' which the generic catch turns into -1.
            Dim DataRegistrazione As Date = System.DateTime.ParseExact(TestataFattura.DataRegistrazione.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataDocFornitore As Date = System.DateTime.ParseExact(TestataFattura.Data.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataFattDaRice As Date = DataDocFornitore
            ' DataFattDaRice defaults to the document date, so the year comparison used to pick
            ' the transit accounts only differs for invoices flagged FattDaRice.
            If TestataFattura.FattDaRice Then
                DataFattDaRice = System.DateTime.ParseExact(TestataFattura.DataFattDaRice.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If
            Dim ImponibileTot As Decimal = 0
            Dim ImponibileTotValAz As Decimal = 0
            'importi da girare per le fatture da ricevere
            Dim HashContropFattRice As New Hashtable
            Dim HashContropFattRiceVa As New Hashtable

            'data competenza iva
            If DataRegistrazione.Year <> DataDocFornitore.Year Then
                DataCompetenzaInserimento = CInt(DataRegistrStr)
            Else
                ' With DATAREGFUORILEGGE true: a registration up to the 15th of the month after
                ' the document gets the last day of the document's month, and a later one gets the
                ' last day of its own month. For example, a document in month M registered on the
                ' 12th of M+1 competes on the last day of M; registered on the 20th, it competes
                ' on the last day of M+1.
                If Login.ParametriAziendali.ContainsKey("DATAREGFUORILEGGE") AndAlso (Login.ParametriAziendali("DATAREGFUORILEGGE") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("DATAREGFUORILEGGE"))) Then
                    ' The limit is built as a yyyyMMdd string with zero-padded month. Both sides
                    ' are eight-digit strings, so the string comparison orders them the same way
                    ' as the dates. AddMonths(1) carries December over into January of the next
                    ' year.
                    If DataRegistrStr <= DataDocFornitore.AddMonths(1).Year & DataDocFornitore.AddMonths(1).Month.ToString.PadLeft(2, "0"c) & "15" Then
                        DataCompetenzaInserimento = CInt(DataDocFornitore.Year & DataDocFornitore.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(DataDocFornitore.Year, DataDocFornitore.Month).ToString.PadLeft(2, "0"c))
                    Else
                        DataCompetenzaInserimento = CInt(DataRegistrazione.Year & DataRegistrazione.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(DataRegistrazione.Year, DataRegistrazione.Month).ToString.PadLeft(2, "0"c))
                    End If
                ElseIf HashParamFatFor.ContainsKey("DATACOMPIVACOGE") AndAlso If(HashParamFatFor("DATACOMPIVACOGE"), "").Trim <> "" Then
                    ' DATACOMPIVACOGE options: -1 or 0 use the document date; 1 the registration
                    ' date; 2 and 3 the document date when registered by the 10th of the following
                    ' month; 5 the same with the 15th; 6 the last day of the registration month; 4
                    ' the same rule as DATAREGFUORILEGGE. Any other value leaves the invoice's own
                    ' DataCompetenza.
                    Dim ParDataCompIva As String = If(HashParamFatFor("DATACOMPIVACOGE"), "").Trim
                    Select Case ParDataCompIva
                        Case -1, 0
                            DataCompetenzaInserimento = TestataFattura.Data
                        Case 1
                            DataCompetenzaInserimento = CInt(DataRegistrStr)
                        Case 3, 2
                            ' Options 2 and 3 share the 10th-of-next-month limit: registering on
                            ' the 10th still keeps the document date, registering on the 11th
                            ' switches to the registration date.
                            If DataRegistrStr <= DataDocFornitore.AddMonths(1).Year & DataDocFornitore.AddMonths(1).Month.ToString.PadLeft(2, "0"c) & "10" Then
                                DataCompetenzaInserimento = TestataFattura.Data
                            Else
                                DataCompetenzaInserimento = CInt(DataRegistrStr)
                            End If
                        Case 5
                            If DataRegistrStr <= DataDocFornitore.AddMonths(1).Year & DataDocFornitore.AddMonths(1).Month.ToString.PadLeft(2, "0"c) & "15" Then
                                DataCompetenzaInserimento = TestataFattura.Data
                            Else
                                DataCompetenzaInserimento = CInt(DataRegistrStr)
                            End If
                        Case 6
                            ' Date.DaysInMonth supplies the last day, so for example February gets
                            ' 28 or 29 depending on the year and the result is still a valid
                            ' yyyyMMdd integer.
                            DataCompetenzaInserimento = CInt(DataRegistrazione.Year & DataRegistrazione.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(DataRegistrazione.Year, DataRegistrazione.Month).ToString.PadLeft(2, "0"c))
                        Case 4
                            ' Option 4 repeats the DATAREGFUORILEGGE rule through the module
                            ' parameter instead of the company parameter.
                            If DataRegistrStr <= DataDocFornitore.AddMonths(1).Year & DataDocFornitore.AddMonths(1).Month.ToString.PadLeft(2, "0"c) & "15" Then
                                DataCompetenzaInserimento = CInt(DataDocFornitore.Year & DataDocFornitore.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(DataDocFornitore.Year, DataDocFornitore.Month).ToString.PadLeft(2, "0"c))
                            Else
                                DataCompetenzaInserimento = CInt(DataRegistrazione.Year & DataRegistrazione.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(DataRegistrazione.Year, DataRegistrazione.Month).ToString.PadLeft(2, "0"c))
                            End If
                    End Select
                Else
                    DataCompetenzaInserimento = CInt(DataRegistrStr)
                End If
            End If

            'ratei e risconti legati alla fattura
            Dim ListaRateiRisconti As ArrayList = ObjFattureFor.RecuperaListaRateiRiscontiDaKFatt(DBDataRead, TestataFattura.Chiave)
            Dim ChiaveRatRis As Integer = 0
            Dim ConRateiRisconti As Boolean = False
            If ListaRateiRisconti IsNot Nothing AndAlso ListaRateiRisconti.Count > 0 Then
                ConRateiRisconti = True
            End If

            'totali coge e coan per conto;segno
            Dim HashTotaleCoge As New Hashtable
            Dim HashTotaleCogeVa As New Hashtable
            Dim HashTotaleCoAn As New Hashtable
            Dim HashTotaleCoAnVa As New Hashtable
            Dim ContoControp As FunzioniAnagraficheCoge.Conto = Nothing
            Dim ContoFattDaRice As String = ""
            Dim ContoFattDaRiceNA As String = ""

            ' Chooses the transit accounts used for invoices still to be received. The "LP"
            ' variants apply when the receipt date falls in another year than the document.
            ' Positive-sign causales read the NOTE keys, others the FATT keys. The NA account is
            ' used for counter-entries that do not carry analytics. A missing parameter leaves the
            ' account blank.
            If DataDocFornitore.Year <> DataFattDaRice.Year Then
                If SegnoReg = SegnoRecord.Positivo Then
                    If HashParamConta.ContainsKey("CONTONOTEDARICELP") AndAlso (HashParamConta("CONTONOTEDARICELP") & "").trim <> "" Then
                        ContoFattDaRice = CStr((HashParamConta("CONTONOTEDARICELP") & "").trim)
                    End If
                Else
                    If HashParamConta.ContainsKey("CONTOFATTDARICELP") AndAlso (HashParamConta("CONTOFATTDARICELP") & "").trim <> "" Then
                        ContoFattDaRice = CStr((HashParamConta("CONTOFATTDARICELP") & "").trim)
                    End If
                End If
                If SegnoReg = SegnoRecord.Positivo Then
                    If HashParamConta.ContainsKey("CONTONOTEDARICENALP") AndAlso (HashParamConta("CONTONOTEDARICENALP") & "").trim <> "" Then
                        ContoFattDaRiceNA = CStr((HashParamConta("CONTONOTEDARICENALP") & "").trim)
                    End If
                Else
                    If HashParamConta.ContainsKey("CONTOFATTDARICENALP") AndAlso (HashParamConta("CONTOFATTDARICENALP") & "").trim <> "" Then
                        ContoFattDaRiceNA = CStr((HashParamConta("CONTOFATTDARICENALP") & "").trim)
                    End If
                End If
            Else
                If SegnoReg = SegnoRecord.Positivo Then
                    If HashParamConta.ContainsKey("CONTONOTEDARICE") AndAlso (HashParamConta("CONTONOTEDARICE") & "").trim <> "" Then
                        ContoFattDaRice = CStr((HashParamConta("CONTONOTEDARICE") & "").trim)
                    End If
                Else
                    If HashParamConta.ContainsKey("CONTOFATTDARICE") AndAlso (HashParamConta("CONTOFATTDARICE") & "").trim <> "" Then
                        ContoFattDaRice = CStr((HashParamConta("CONTOFATTDARICE") & "").trim)
                    End If
                End If
                If SegnoReg = SegnoRecord.Positivo Then
                    If HashParamConta.ContainsKey("CONTONOTEDARICENA") AndAlso (HashParamConta("CONTONOTEDARICENA") & "").trim <> "" Then
                        ContoFattDaRiceNA = CStr((HashParamConta("CONTONOTEDARICENA") & "").trim)
                    End If
                Else
                    If HashParamConta.ContainsKey("CONTOFATTDARICENA") AndAlso (HashParamConta("CONTOFATTDARICENA") & "").trim <> "" Then
                        ContoFattDaRiceNA = CStr((HashParamConta("CONTOFATTDARICENA") & "").trim)
                    End If
                End If
            End If

            Dim CodConto As String = ""
            ' Collects, for each original counter-entry account, the keys of its journal rows as a
            ' comma-separated string, e.g. "101,105". The second registration later uses these
            ' keys to link the rows it reverses.
            Dim HashCodiciTot As New Generic.Dictionary(Of String, String)

            ' One pass over the ledger lines writes the header and counter-entry rows and builds
            ' every total used later. NumRiga advances once per ledger line, whichever branch
            ' runs.
            If ListaImponibileFatt.Count > 0 Then
                For Each CoGeFatto As FunzioniFattureFornitore.CoGeFattura In ListaImponibileFatt
                    ' The line carrying a client/supplier account is the header. Its account is
                    ' kept in ContoClieInvio because the withholding rows post against it again.
                    If If(CoGeFatto.ContoClie, "").Trim <> "" Then
                        'record di testata
                        ContoClieInvio = If(CoGeFatto.ContoClie, "").Trim
                        DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(CoGeFatto.ContoClie, "").Trim)
                        ' The header row has parent key 0, is the only row carrying the accrual
                        ' flag, and takes its amount and company-currency amount straight from the
                        ' ledger line. A non-positive key means the insert failed.
                        Chiaveregistrazione = InserisciRecordGiornale(DBdata, DBdataTran, SegnoReg, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "T", DescrizioneRegistrazione, Valuta, CoGeFatto.Importo, CoGeFatto.ImportoVa, CDec(TestataFattura.Cambio), CoGeFatto.ContoClie, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, "", ObjRegIva.Codice, ObjRegIva.TipoRegistro, 0, 0, 0, 0, "", 0, 0, ConRateiRisconti, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim)
                        If Not Chiaveregistrazione > 0 Then
                            Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_TESTATA", JobInfoParams)
                        End If
                        ' Sets the header's own registration key to itself. Every later row of
                        ' this registration refers to the same key as its parent, so
                        ' counter-entries reached before the header line would carry 0 as parent.
                        If Not AttribuisciKregTestata(DBdata, DBdataTran, Chiaveregistrazione, Chiaveregistrazione) Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KREGTESTATA", CStr(TestataFattura.Chiave)))
                            Throw New TelnoVan.Exceptions.JobException("er_AttribuisciKregTestata", JobInfoParams)
                        End If
                    Else
                        'record di contropartita
                        Dim ContoGiroFattRice As String = ""
                        ' For invoices still to be received, the counter-entry is redirected to a
                        ' transit account. Plain accounts with analytics go to ContoFattDaRice,
                        ' accounts without analytics and elements go to ContoFattDaRiceNA. Any
                        ' other result of RecuperaContoGeEle leaves CodConto as the previous line
                        ' set it.
                        If TestataFattura.FattDaRice Then
                            Dim TipoContoGeEle As String = ""
                            Dim ObjContoGeEle As Object
                            ObjContoGeEle = ObjCoge.RecuperaContoGeEle(DBDataRead, If(CoGeFatto.Contropartita, "").Trim, TipoContoGeEle, False)
                            If If(TipoContoGeEle, "").Trim = "conto" Then
                                If (ObjContoGeEle.Codice & "").Trim <> "" AndAlso ObjContoGeEle.UsaAnalitica Then
                                    CodConto = If(ContoFattDaRice, "").Trim
                                    ContoGiroFattRice = If(ContoFattDaRice, "").Trim
                                ElseIf (ObjContoGeEle.Codice & "").Trim <> "" AndAlso Not ObjContoGeEle.UsaAnalitica Then
                                    CodConto = If(ContoFattDaRiceNA, "").Trim
                                    ContoGiroFattRice = If(ContoFattDaRiceNA, "").Trim
                                End If
                            ElseIf If(TipoContoGeEle, "").Trim = "elemento" Then
                                CodConto = If(ContoFattDaRiceNA, "").Trim
                                ContoGiroFattRice = If(ContoFattDaRiceNA, "").Trim
                            End If
                            DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(CodConto, "").Trim)
                            ' ImponibileTot totals what was parked on transit accounts and becomes
                            ' the header amount of the second registration.
                            ImponibileTot = ImponibileTot + CoGeFatto.Importo
                            ImponibileTotValAz = ImponibileTotValAz + CoGeFatto.ImportoVa
                        Else
                            CodConto = If(CoGeFatto.Contropartita, "").Trim
                            DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(CoGeFatto.Contropartita, "").Trim)
                        End If

                        Dim ChiaveRecordControp As Integer
                        ' Counter-entries carry the opposite sign, the line's tax code and the
                        ' header key as parent, so each one is tied to both the VAT breakdown and
                        ' the registration.
                        ChiaveRecordControp = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "C", DescrizioneRegistrazione, Valuta, CoGeFatto.Importo, CoGeFatto.ImportoVa, CDec(TestataFattura.Cambio), CodConto, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, CoGeFatto.CodIva, ObjRegIva.Codice, ObjRegIva.TipoRegistro, 0, 0, 0, 0, "", 0, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim)
                        If Not ChiaveRecordControp > 0 Then
                            Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_CONTROPARTITA", JobInfoParams)
                        End If

                        If TestataFattura.FattDaRice Then
                            ' The Integer row key is stored as text. A repeated counter-entry
                            ' account appends ",key" to the existing entry instead of adding a new
                            ' entry.
                            If Not HashCodiciTot.ContainsKey(If(CoGeFatto.Contropartita, "").Trim) Then
                                HashCodiciTot.Add(If(CoGeFatto.Contropartita, "").Trim, ChiaveRecordControp)
                            Else
                                HashCodiciTot(If(CoGeFatto.Contropartita, "").Trim) &= "," & ChiaveRecordControp
                            End If
                        End If

                        ' Ledger totals are collected only for accounts that exist and use
                        ' analytics, and only when the causale allows analytics. These are the
                        ' only keys against which analytic totals can later be reconciled.
                        ContoControp = ObjCoge.RecuperaConto(DBDataRead, If(CoGeFatto.Contropartita, "").Trim, False)
                        If If(Not objCausaleCont.EscludiAnalitica AndAlso If(ContoControp.Codice, "").Trim <> "", ContoControp.UsaAnalitica, False) Then
                            If Not HashTotaleCoge.ContainsKey(If(ContoControp.Codice, "").Trim & ";" & CInt(SegnoRegOpp)) Then
                                HashTotaleCoge.Add(If(ContoControp.Codice, "").Trim & ";" & CInt(SegnoRegOpp), CoGeFatto.Importo)
                            Else
                                HashTotaleCoge(If(ContoControp.Codice, "").Trim & ";" & CInt(SegnoRegOpp)) += CoGeFatto.Importo
                            End If
                            If Not HashTotaleCogeVa.ContainsKey(If(ContoControp.Codice, "").Trim & ";" & CInt(SegnoRegOpp)) Then
                                HashTotaleCogeVa.Add(If(ContoControp.Codice, "").Trim & ";" & CInt(SegnoRegOpp), CoGeFatto.ImportoVa)
                            Else
                                HashTotaleCogeVa(If(ContoControp.Codice, "").Trim & ";" & CInt(SegnoRegOpp)) += CoGeFatto.ImportoVa
                            End If
                        End If

                        ' When the line was redirected to a transit account, its amount is
                        ' remembered under the original counter-entry account. The second
                        ' registration posts one row per key in this map.
                        If TestataFattura.FattDaRice AndAlso If(ContoGiroFattRice, "").Trim <> "" Then
                            If Not HashContropFattRice.ContainsKey(If(CoGeFatto.Contropartita, "").Trim) Then
                                HashContropFattRice.Add(If(CoGeFatto.Contropartita, "").Trim, CoGeFatto.Importo)
                            Else
                                HashContropFattRice(If(CoGeFatto.Contropartita, "").Trim) += CoGeFatto.Importo
                            End If
                            If Not HashContropFattRiceVa.ContainsKey(If(CoGeFatto.Contropartita, "").Trim) Then
                                HashContropFattRiceVa.Add(If(CoGeFatto.Contropartita, "").Trim, CoGeFatto.ImportoVa)
                            Else
                                HashContropFattRiceVa(If(CoGeFatto.Contropartita, "").Trim) += CoGeFatto.ImportoVa
                            End If
                        End If

                        ' The tax code of each counter-entry must exist in
                        ' HashAssoggettamentoFiscale; a blank code in the returned entry aborts.
                        ValoriAssoggettamentoFiscale = HashAssoggettamentoFiscale(If(CoGeFatto.CodIva, "").Trim)
                        If If(ValoriAssoggettamentoFiscale.Codice, "").Trim = "" Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CODIVA", CoGeFatto.CodIva))
                            Throw New TelnoVan.Exceptions.JobException("er_RecuperaAssoggettamentoFiscale", JobInfoParams)
                        End If

                        'quota di iva indetraibile sulla contropartita
                        If ValoriAssoggettamentoFiscale.PercIndetr > 0 Then
                            Dim ContoIndetr As String
                            Dim ImpostaRiga As Decimal
                            Dim ImpostaRigaVa As Decimal
                            ContoIndetr = If(CoGeFatto.Contropartita, "").Trim
                            If TestataFattura.FattDaRice AndAlso If(ContoGiroFattRice, "").Trim <> "" Then
                                ContoIndetr = If(ContoGiroFattRice, "").Trim
                            End If
                            ImpostaRiga = Math.Round(CoGeFatto.Importo * ValoriAssoggettamentoFiscale.Aliquota / 100, 2, MidpointRounding.AwayFromZero)
                            ImpostaRigaVa = Math.Round(CoGeFatto.ImportoVa * ValoriAssoggettamentoFiscale.Aliquota / 100, 2, MidpointRounding.AwayFromZero)
                            If Not HashTotaleIndetrConto.ContainsKey(If(ContoIndetr, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) Then
                                HashTotaleIndetrConto.Add(If(ContoIndetr, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim, Math.Round(ImpostaRiga * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero))
                            Else
                                HashTotaleIndetrConto(If(ContoIndetr, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) += Math.Round(ImpostaRiga * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                            End If
                            If Not HashTotaleIndetrVaConto.ContainsKey(If(ContoIndetr, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) Then
                                HashTotaleIndetrVaConto.Add(If(ContoIndetr, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim, Math.Round(ImpostaRigaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero))
                            Else
                                HashTotaleIndetrVaConto(If(ContoIndetr, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) += Math.Round(ImpostaRigaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                            End If

                            ' Adds the non-deductible share to the ledger total of an analytic
                            ' account only when that key already exists. The ledger key uses the
                            ' counter-entry code, which matches the key set above only when
                            ' RecuperaConto returns the same code.
                            If If(Not objCausaleCont.EscludiAnalitica AndAlso If(ContoControp.Codice, "").Trim <> "", ContoControp.UsaAnalitica, False) Then
                                If HashTotaleCoge.ContainsKey(If(CoGeFatto.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) Then
                                    HashTotaleCoge(If(CoGeFatto.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) += Math.Round(ImpostaRiga * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                End If
                                If HashTotaleCogeVa.ContainsKey(If(CoGeFatto.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) Then
                                    HashTotaleCogeVa(If(CoGeFatto.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) += Math.Round(ImpostaRigaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                End If
                            End If

                            ' For redirected lines, the non-deductible share is moved on too. It
                            ' is added both to the per-account amount the second registration will
                            ' reverse and to ImponibileTot, so that registration stays balanced.
                            If TestataFattura.FattDaRice AndAlso If(ContoGiroFattRice, "").Trim <> "" Then
                                If Not HashContropFattRice.ContainsKey(If(CoGeFatto.Contropartita, "").Trim) Then
                                    HashContropFattRice.Add(If(CoGeFatto.Contropartita, "").Trim, Math.Round(ImpostaRiga * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero))
                                Else
                                    HashContropFattRice(If(CoGeFatto.Contropartita, "").Trim) += Math.Round(ImpostaRiga * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                End If
                                If Not HashContropFattRiceVa.ContainsKey(If(CoGeFatto.Contropartita, "").Trim) Then
                                    HashContropFattRiceVa.Add(If(CoGeFatto.Contropartita, "").Trim, Math.Round(ImpostaRigaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero))
                                Else
                                    HashContropFattRiceVa(If(CoGeFatto.Contropartita, "").Trim) += Math.Round(ImpostaRigaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                End If
                                ImponibileTot = ImponibileTot + Math.Round(ImpostaRiga * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                ImponibileTotValAz = ImponibileTotValAz + Math.Round(ImpostaRigaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                            End If
                        End If
                    End If
                    NumRiga += 1
                Next

                'righe iva
                If ListaImposteFatt.Count > 0 Then
                    ' Writes one VAT row per tax line, skipping codes flagged NoIva entirely,
                    ' including their non-deductible part. The sign is reset at the top of each
                    ' pass because the reverse-charge branch flips it.
                    For Each ImpostaFatt As FunzioniFattureFornitore.CoGeImposteFat In ListaImposteFatt
                        Select Case SegnoReg
                            Case SegnoRecord.Positivo
                                SegnoRegOpp = SegnoRecord.Negativo
                            Case SegnoRecord.Negativo
                                SegnoRegOpp = SegnoRecord.Positivo
                        End Select

                        ValoriAssoggettamentoFiscale = HashAssoggettamentoFiscale(ImpostaFatt.CodIva)
                        If If(ValoriAssoggettamentoFiscale.Codice, "").Trim = "" Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CODIVA", ImpostaFatt.CodIva))
                            Throw New TelnoVan.Exceptions.JobException("er_RecuperaAssoggettamentoFiscale", JobInfoParams)
                        End If

                        Dim ImpostaIntra As Decimal = 0
                        Dim ImpostaIntraValAz As Decimal = ImpostaIntra
                        If Not ValoriAssoggettamentoFiscale.NoIva Then
                            ' Reverse-charge and intra codes get two VAT rows of equal amount and
                            ' opposite sign: one on the purchase register and one on the sales
                            ' register taken from the causale. The tax is recomputed from the
                            ' taxable amount instead of using the stored Imposta.
                            If (ValoriAssoggettamentoFiscale.ReverseCharge OrElse (ValoriAssoggettamentoFiscale.OperazIntra <> "" AndAlso ValoriAssoggettamentoFiscale.OperazIntra <> "N")) Then
                                'iva sul registro acquisti
                                ImpostaIntra = ImpostaFatt.Importo * ValoriAssoggettamentoFiscale.Aliquota / 100
                                ImpostaIntraValAz = ImpostaIntra
                                If Login.ValutaAzienda <> Valuta Then
                                    ImpostaIntraValAz = Math.Round(ImpostaIntra / CambioFattura, 2, MidpointRounding.AwayFromZero)
                                End If
                                DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ImpostaFatt.ContoIva, "").Trim)
                                ' The purchase-register row uses the main register and the
                                ' invoice's own protocol, passing the taxable and tax amounts in
                                ' both currencies plus the non-deductible percentage.
                                If Not InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "I", DescrizioneRegistrazione, Valuta, ImpostaIntra, ImpostaIntraValAz, CDec(TestataFattura.Cambio), ImpostaFatt.ContoIva, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, ImpostaFatt.CodIva, ObjRegIva.Codice, ObjRegIva.TipoRegistro, ImpostaFatt.Importo, ImpostaIntra, ImpostaFatt.ImportoVa, ImpostaIntraValAz, "", ValoriAssoggettamentoFiscale.PercIndetr, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim) > 0 Then
                                    Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If
                                NumRiga += 1

                                ' Flipping here gives the sales-register row the opposite sign of
                                ' the purchase-register row, so the two cancel in the ledger.
                                Select Case SegnoRegOpp
                                    Case SegnoRecord.Positivo
                                        SegnoRegOpp = SegnoRecord.Negativo
                                    Case SegnoRecord.Negativo
                                        SegnoRegOpp = SegnoRecord.Positivo
                                End Select

                                'iva sul registro vendite intra
                                Dim RegIvaIntra As FunzioniAnagrafiche.RegistroIVA = Nothing
                                ' The causale must name a sales register for intra operations, and
                                ' that register must be present in HashRegIva with a code;
                                ' otherwise the posting stops.
                                Dim CodRegIvaIntra As String = If(objCausaleCont.CodRegIvaVenditeXIntra, "").Trim
                                If If(CodRegIvaIntra, "").Trim = "" Then
                                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSCONT", objCausaleCont.Codice))
                                    Throw New TelnoVan.Exceptions.JobException("er_NoCodRegIvaIntra", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
                                End If
                                RegIvaIntra = If(Not HashRegIva.ContainsKey(If(CodRegIvaIntra, "").Trim), Nothing, HashRegIva(If(CodRegIvaIntra, "").Trim))
                                If If(RegIvaIntra.Codice, "").Trim = "" Then
                                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CODREGIVA", CodRegIvaIntra))
                                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaRegistroIVA", JobInfoParams)
                                End If

                                ' The tax code's sales account is preferred, with CIVAVEN from the
                                ' accounting defaults as fallback. With neither, a warning stops
                                ' the posting.
                                Dim ContoIvaVendite As String = ValoriAssoggettamentoFiscale.ContoStandardVendite
                                If ContoIvaVendite.Trim = "" Then
                                    If HashParamConta.ContainsKey("CIVAVEN") AndAlso (HashParamConta("CIVAVEN") & "").trim <> "" Then
                                        ContoIvaVendite = CStr((HashParamConta("CIVAVEN") & "").trim)
                                    End If
                                End If
                                If If(ContoIvaVendite, "").Trim = "" Then
                                    Throw New TelnoVan.Exceptions.JobException("er_NOContoIvaVendite", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
                                End If

                                Dim ArrayProtoIntra As ArrayList = Nothing
                                Dim NumProtoIntra As String = ""
                                ' With an automatic counter, the intra causale's next protocol is
                                ' computed from the registration date. It is then checked for
                                ' uniqueness within the registration year, taken from the first
                                ' four digits of the yyyyMMdd date. Sales-invoice causales also
                                ' check it against invoice protocols. Manual counters reuse the
                                ' invoice protocol.
                                If CausaleOrigini2.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                                    NumProtoIntra = CalcolaNumProtocollo(DBdata, DBdataTran, CausaleOrigini2, CStr(TestataFattura.DataRegistrazione), "", 0, "", True, False, ArrayProtoIntra, "")
                                    If If(NumProtoIntra, "").Trim <> "" Then
                                        If Not ControllaProtocolloUnivoco(DBdata, DBdataTran, NumProtoIntra, CausaleOrigini2.CodContatoreNumProto, CInt(TestataFattura.DataRegistrazione.ToString.Substring(0, 4)), "DATAREGISTRAZIONE", Chiaveregistrazione) Then
                                            Throw New TelnoVan.Exceptions.JobException("er_ControllaProtocolloUnivocoIntra", JobInfoParams)
                                        End If
                                        If CausaleOrigini2.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattVendita Then
                                            If Not ControllaProtocolloUnivocoFattura(DBDataRead, If(NumProtoIntra, "").Trim, CausaleOrigini2, 0, "", "DATAFATTURA", CInt(TestataFattura.DataRegistrazione.ToString.Substring(0, 4))) Then
                                                Throw New TelnoVan.Exceptions.JobException("er_ControllaProtocolloUnivocoFatturaIntra", JobInfoParams)
                                            End If
                                        End If
                                    End If
                                Else
                                    NumProtoIntra = TestataFattura.Protocollo
                                End If

                                DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ContoIvaVendite, "").Trim)
                                ' The mirror row goes to the sales register with the intra
                                ' protocol and the intra causale's counter code, but still under
                                ' the main causale code, so it belongs to the same registration as
                                ' the purchase row.
                                If Not InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "I", DescrizioneRegistrazione, Valuta, ImpostaIntra, ImpostaIntraValAz, CDec(TestataFattura.Cambio), ContoIvaVendite, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, NumProtoIntra, If(TestataFattura.IdSdi, "").Trim, ImpostaFatt.CodIva, RegIvaIntra.Codice, RegIvaIntra.TipoRegistro, ImpostaFatt.Importo, ImpostaIntra, ImpostaFatt.ImportoVa, ImpostaIntraValAz, "", ValoriAssoggettamentoFiscale.PercIndetr, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini2.CodContatoreNumProto, "").Trim) > 0 Then
                                    Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If
                                NumRiga += 1

                                ' The counter is advanced only after the row is written. A failed
                                ' insert therefore leaves the counter untouched, and a failed
                                ' advance aborts the whole posting.
                                If CausaleOrigini2.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                                    If Not SettaContatoreProtocollo(DBdata, DBdataTran, CausaleOrigini2.CodContatoreNumProto, NumProtoIntra, DataRegistrStr) Then
                                        JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CODCONT", CausaleOrigini2.CodContatoreNumProto))
                                        Throw New TelnoVan.Exceptions.JobException("er_SettaContatoreProtocollo_", JobInfoParams)
                                    End If
                                End If
                            Else
                                DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ImpostaFatt.ContoIva, "").Trim)
                                ' Ordinary tax codes post the tax already stored on the invoice's
                                ' tax line, in both currencies, on that line's VAT account.
                                If Not InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "I", DescrizioneRegistrazione, Valuta, ImpostaFatt.Imposta, ImpostaFatt.ImpostaVA, CDec(TestataFattura.Cambio), ImpostaFatt.ContoIva, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, ImpostaFatt.CodIva, ObjRegIva.Codice, ObjRegIva.TipoRegistro, ImpostaFatt.Importo, ImpostaFatt.Imposta, ImpostaFatt.ImportoVa, ImpostaFatt.ImpostaVA, "", ValoriAssoggettamentoFiscale.PercIndetr, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim) > 0 Then
                                    Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_IVA", JobInfoParams)
                                End If
                                NumRiga += 1
                            End If

                            'quota di iva indetraibile sul conto iva
                            If ValoriAssoggettamentoFiscale.PercIndetr > 0 Then
                                Dim ImpostaIva As Decimal
                                Dim ImpostaIvaVa As Decimal
                                ImpostaIva = Math.Round(ImpostaFatt.Importo * ValoriAssoggettamentoFiscale.Aliquota / 100, 2, MidpointRounding.AwayFromZero)
                                ImpostaIvaVa = Math.Round(ImpostaFatt.ImportoVa * ValoriAssoggettamentoFiscale.Aliquota / 100, 2, MidpointRounding.AwayFromZero)
                                If Not HashTotaleIndetrIva.ContainsKey(If(ImpostaFatt.ContoIva, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) Then
                                    HashTotaleIndetrIva.Add(If(ImpostaFatt.ContoIva, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim, Math.Round(ImpostaIva * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero))
                                Else
                                    HashTotaleIndetrIva(If(ImpostaFatt.ContoIva, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) += Math.Round(ImpostaIva * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                End If
                                If Not HashTotaleIndetrVaIva.ContainsKey(If(ImpostaFatt.ContoIva, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) Then
                                    HashTotaleIndetrVaIva.Add(If(ImpostaFatt.ContoIva, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim, Math.Round(ImpostaIvaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero))
                                Else
                                    HashTotaleIndetrVaIva(If(ImpostaFatt.ContoIva, "").Trim & ";" & If(ValoriAssoggettamentoFiscale.Codice, "").Trim) += Math.Round(ImpostaIvaVa * CDec(ValoriAssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                End If
                            End If
                        End If
                    Next
                End If
            Else
                Throw New TelnoVan.Exceptions.JobException("er_TotFatRic", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
            End If

            'iva indetraibile
            Dim TotaleIndetrDaStornare As Decimal = 0
            Dim TotaleIndetrDaStornareVa As Decimal = 0
            Dim RecordIndetr As RecordGiornale = Nothing

            If HashTotaleIndetrConto IsNot Nothing AndAlso HashTotaleIndetrConto.Count > 0 Then
                Dim ContoIndetrRec As String = ""
                Dim CodIvaIndetrRec As String = ""
                Dim ImportoIndetrRec As Decimal = 0
                Dim ImportoIndetrRecVa As Decimal = 0
                Dim ChiaveRecordIndetr As Integer = 0
                Select Case SegnoReg
                    Case SegnoRecord.Positivo
                        SegnoRegOpp = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        SegnoRegOpp = SegnoRecord.Positivo
                End Select
                ' Keys are split back into account and tax code on ";". An account code containing
                ' ";" would shift the tax code to the wrong part. A missing company-currency entry
                ' counts as 0.
                For Each ElementoIndetr As DictionaryEntry In HashTotaleIndetrConto
                    ContoIndetrRec = CStr((ElementoIndetr.Key & "").trim.split(";")(0))
                    CodIvaIndetrRec = CStr((ElementoIndetr.Key & "").trim.split(";")(1))
                    ImportoIndetrRec = CDec(ElementoIndetr.Value)
                    If HashTotaleIndetrVaConto.ContainsKey(ElementoIndetr.Key) Then
                        ImportoIndetrRecVa = CDec(HashTotaleIndetrVaConto(ElementoIndetr.Key))
                    Else
                        ImportoIndetrRecVa = 0
                    End If
                    DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ContoIndetrRec, "").Trim)
                    ChiaveRecordIndetr = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "D", DescrizioneRegistrazione, Valuta, ImportoIndetrRec, ImportoIndetrRecVa, CDec(TestataFattura.Cambio), ContoIndetrRec, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, CodIvaIndetrRec, ObjRegIva.Codice, ObjRegIva.TipoRegistro, 0, 0, 0, 0, "", 0, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim)
                    If Not ChiaveRecordIndetr > 0 Then
                        Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_CONTROPARTITAINDETR", JobInfoParams)
                    End If
                    NumRiga += 1
                    ' Each "D" row is read back after insertion. Only the last one read is kept,
                    ' and it absorbs the rounding correction below.
                    RecordIndetr = RecuperaRecordGiornale(DBdata, DBdataTran, ChiaveRecordIndetr)
                    If Not RecordIndetr.Chiave > 0 Then
                        JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KRECORD", CStr(ChiaveRecordIndetr)))
                        Throw New TelnoVan.Exceptions.JobException("er_RecuperaRecordGiornale", JobInfoParams)
                    End If
                    TotaleIndetrDaStornare = TotaleIndetrDaStornare + ImportoIndetrRec
                    TotaleIndetrDaStornareVa = TotaleIndetrDaStornareVa + ImportoIndetrRecVa
                Next
            End If

            If HashTotaleIndetrIva IsNot Nothing AndAlso HashTotaleIndetrIva.Count > 0 Then
                Dim ContoIvaIndetrRec As String = ""
                Dim CodIvaIvaIndetrRec As String = ""
                Dim ImportoIvaIndetrRec As Decimal = 0
                Dim ImportoIvaIndetrRecVa As Decimal = 0
                Select Case SegnoReg
                    Case SegnoRecord.Positivo
                        SegnoRegOpp = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        SegnoRegOpp = SegnoRecord.Positivo
                End Select
                For Each ElementoIvaIndetr As DictionaryEntry In HashTotaleIndetrIva
                    ContoIvaIndetrRec = (ElementoIvaIndetr.Key & "").trim.ToString.Split(";"c)(0)
                    CodIvaIvaIndetrRec = (ElementoIvaIndetr.Key & "").trim.ToString.Split(";"c)(1)
                    ImportoIvaIndetrRec = CDec(ElementoIvaIndetr.Value)
                    If HashTotaleIndetrVaIva.ContainsKey(ElementoIvaIndetr.Key) Then
                        ImportoIvaIndetrRecVa = CDec(HashTotaleIndetrVaIva(ElementoIvaIndetr.Key))
                    Else
                        ImportoIvaIndetrRecVa = 0
                    End If
                    ' Amounts are negated so that the "L" rows cancel the non-deductible part on
                    ' the VAT accounts while using the same sign as the "D" rows. This also makes
                    ' the running total equal the "D" sum minus the "L" sum.
                    ImportoIvaIndetrRec = ImportoIvaIndetrRec * -1
                    ImportoIvaIndetrRecVa = ImportoIvaIndetrRecVa * -1
                    DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ContoIvaIndetrRec, "").Trim)
                    If Not InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "L", DescrizioneRegistrazione, Valuta, ImportoIvaIndetrRec, ImportoIvaIndetrRecVa, CDec(TestataFattura.Cambio), ContoIvaIndetrRec, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, CodIvaIvaIndetrRec, ObjRegIva.Codice, ObjRegIva.TipoRegistro, 0, ImportoIvaIndetrRec, 0, ImportoIvaIndetrRecVa, "", ValoriAssoggettamentoFiscale.PercIndetr, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim) > 0 Then
                        Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_IVAINDETR", JobInfoParams)
                    End If
                    NumRiga += 1
                    TotaleIndetrDaStornare = TotaleIndetrDaStornare + ImportoIvaIndetrRec
                    TotaleIndetrDaStornareVa = TotaleIndetrDaStornareVa + ImportoIvaIndetrRecVa
                Next
            End If

            ' A non-zero remainder is pure rounding. For example, three lines of 33.35 at 22% give
            ' 7.34 each, and at 40% 2.94 each, so the "D" row is 8.82. The tax line gives 100.05
            ' at 22% = 22.01, and 40% of that is 8.80. The remainder is 0.02, so the "D" row
            ' becomes 8.80 and the registration balances.
            If TotaleIndetrDaStornare <> 0 OrElse TotaleIndetrDaStornareVa <> 0 Then
                If Not ModificaRecord(DBdata, DBdataTran, RecordIndetr.Chiave, RecordIndetr.ImportoMov + TotaleIndetrDaStornare * -1, RecordIndetr.ImportoMovValAz + TotaleIndetrDaStornareVa * -1) Then
                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KRECORD", CStr(RecordIndetr.Chiave)))
                    Throw New TelnoVan.Exceptions.JobException("er_ModificaRecord", JobInfoParams)
                End If
                ' The same correction is applied to the ledger total of the corrected row's
                ' account, when it uses analytics, so the analytic reconciliation compares against
                ' the amount actually posted.
                ContoControp = ObjCoge.RecuperaConto(DBDataRead, If(RecordIndetr.CodConto, "").Trim, False)
                If If(Not objCausaleCont.EscludiAnalitica AndAlso If(ContoControp.Codice, "").Trim <> "", ContoControp.UsaAnalitica, False) Then
                    If Not HashTotaleCoge.ContainsKey(If(RecordIndetr.CodConto, "").Trim & ";" & CInt(RecordIndetr.SegnoRecord)) Then
                        HashTotaleCoge.Add(If(RecordIndetr.CodConto, "").Trim & ";" & CInt(RecordIndetr.SegnoRecord), TotaleIndetrDaStornare * -1)
                    Else
                        HashTotaleCoge(If(RecordIndetr.CodConto, "").Trim & ";" & CInt(RecordIndetr.SegnoRecord)) += TotaleIndetrDaStornare * -1
                    End If
                    If Not HashTotaleCogeVa.ContainsKey(If(RecordIndetr.CodConto, "").Trim & ";" & CInt(RecordIndetr.SegnoRecord)) Then
                        HashTotaleCogeVa.Add(If(RecordIndetr.CodConto, "").Trim & ";" & CInt(RecordIndetr.SegnoRecord), TotaleIndetrDaStornareVa * -1)
                    Else
                        HashTotaleCogeVa(If(RecordIndetr.CodConto, "").Trim & ";" & CInt(RecordIndetr.SegnoRecord)) += TotaleIndetrDaStornareVa * -1
                    End If
                End If
            End If

            'ripartizioni analitiche
            If ListaRigheFatt IsNot Nothing AndAlso ListaRigheFatt.Count > 0 Then
                Select Case SegnoReg
                    Case SegnoRecord.Positivo
                        SegnoRegOpp = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        SegnoRegOpp = SegnoRecord.Positivo
                End Select
                Dim ContoAnalitica As FunzioniAnagraficheCoge.Conto = Nothing
                Dim ContoCoAnDaGen As String = ""
                Dim DataRegCoAn As Integer = CInt(DataRegistrStr)
                Dim DataCompCoAn As Integer = TestataFattura.DataCompetenza
                For Each CoAnFatt As FunzioniFattureFornitore.CoAnFattura In ListaRigheFatt
                    If TestataFattura.FattDaRice Then
                        Dim TipoContoGeEleCoAn As String = ""
                        Dim ObjContoGeEleCoAn As Object
                        ObjContoGeEleCoAn = ObjCoge.RecuperaContoGeEle(DBDataRead, If(CoAnFatt.Contropartita, "").Trim, TipoContoGeEleCoAn, False)
                        If If(TipoContoGeEleCoAn, "").Trim = "conto" Then
                            If (ObjContoGeEleCoAn.Codice & "").Trim <> "" AndAlso ObjContoGeEleCoAn.UsaAnalitica Then
                                ContoCoAnDaGen = If(ContoFattDaRice, "").Trim
                            ElseIf (ObjContoGeEleCoAn.Codice & "").Trim <> "" AndAlso Not ObjContoGeEleCoAn.UsaAnalitica Then
                                ContoCoAnDaGen = If(ContoFattDaRiceNA, "").Trim
                            End If
                        ElseIf If(TipoContoGeEleCoAn, "").Trim = "elemento" Then
                            ContoCoAnDaGen = If(ContoFattDaRiceNA, "").Trim
                        End If
                        DataRegCoAn = TestataFattura.DataFattDaRice
                        DataCompCoAn = TestataFattura.DataFattDaRice
                    Else
                        ContoCoAnDaGen = If(CoAnFatt.Contropartita, "").Trim
                        DataCompCoAn = CoAnFatt.DataCompetenza
                    End If
                    ' Lines carrying ContoClie are skipped, and so are lines whose target account
                    ' is blank, missing or not analytic. This mirrors the ledger phase, which only
                    ' totalled analytic accounts.
                    If If(CoAnFatt.ContoClie, "").Trim = "" AndAlso If(ContoCoAnDaGen, "").Trim <> "" Then
                        ContoAnalitica = ObjCoge.RecuperaConto(DBDataRead, If(ContoCoAnDaGen, "").Trim, False)
                        If If(ContoAnalitica.Codice, "").Trim <> "" AndAlso ContoAnalitica.UsaAnalitica Then
                            If Not InserisciRecordGiornaleCoAn(DBdata, DBdataTran, Chiaveregistrazione, If(CoAnFatt.Contropartita, "").Trim, If(ContoCoAnDaGen, "").Trim, If(CoAnFatt.CentroDiCosto, "").Trim, If(CoAnFatt.VoceDiCosto, "").Trim, CoAnFatt.Importo, CoAnFatt.ImportoVa, DataRegCoAn, DataCompCoAn, SegnoRegOpp, TestataFattura.Cig, TestataFattura.Cup) > 0 Then
                                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CONTROP", CoAnFatt.Contropartita))
                                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CENTRO", CoAnFatt.CentroDiCosto))
                                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("VOCE", CoAnFatt.VoceDiCosto))
                                Throw New TelnoVan.Exceptions.JobException("er_InserisciRecordGiornaleCoAn", JobInfoParams)
                            End If
                            ' Analytic totals are keyed by the original counter-entry code and the
                            ' opposite sign, matching the ledger keys built earlier.
                            If Not HashTotaleCoAn.ContainsKey(If(CoAnFatt.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) Then
                                HashTotaleCoAn.Add(If(CoAnFatt.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp), CoAnFatt.Importo)
                            Else
                                HashTotaleCoAn(If(CoAnFatt.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) += CoAnFatt.Importo
                            End If
                            If Not HashTotaleCoAnVa.ContainsKey(If(CoAnFatt.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) Then
                                HashTotaleCoAnVa.Add(If(CoAnFatt.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp), CoAnFatt.ImportoVa)
                            Else
                                HashTotaleCoAnVa(If(CoAnFatt.Contropartita, "").Trim & ";" & CInt(SegnoRegOpp)) += CoAnFatt.ImportoVa
                            End If
                        End If
                    End If
                Next
            End If

            'differenze tra totali analitica e contabilità generale
            Dim HashDiffTotCoAnDaGen As New Hashtable
            Dim HashDiffTotCoAnVADaGen As New Hashtable
            ' Every analytic total must have a matching ledger total, otherwise the posting stops
            ' and names the key. Only keys whose totals differ are kept, with the difference
            ' computed as analytic minus ledger.
            For Each ElementoCoAn As DictionaryEntry In HashTotaleCoAn
                If Not HashTotaleCoge.ContainsKey(ElementoCoAn.Key) Then
                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CONTOV", CStr(ElementoCoAn.Key)))
                    Throw New TelnoVan.Exceptions.JobException("er_HashTotContiAnaliticaDaContr", JobInfoParams)
                End If
                If ElementoCoAn.Value <> HashTotaleCoge(ElementoCoAn.Key) Then
                    HashDiffTotCoAnDaGen.Add(ElementoCoAn.Key, ElementoCoAn.Value - HashTotaleCoge(ElementoCoAn.Key))
                End If
            Next
            For Each ElementoCoAnVa As DictionaryEntry In HashTotaleCoAnVa
                If Not HashTotaleCogeVa.ContainsKey(ElementoCoAnVa.Key) Then
                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CONTOV", CStr(ElementoCoAnVa.Key)))
                    Throw New TelnoVan.Exceptions.JobException("er_HashTotContiAnaliticaVADaContr", JobInfoParams)
                End If
                If ElementoCoAnVa.Value <> HashTotaleCogeVa(ElementoCoAnVa.Key) Then
                    HashDiffTotCoAnVADaGen.Add(ElementoCoAnVa.Key, ElementoCoAnVa.Value - HashTotaleCogeVa(ElementoCoAnVa.Key))
                End If
            Next

            'la differenza viene imputata sul primo record di analitica del conto
            Dim ArrayRecordCoAn As ArrayList = Nothing
            ' Each difference is pushed entirely onto the first analytic row returned for that
            ' account and sign. For example, a ledger total of 108.80 against analytic rows of
            ' 60.00 and 48.78 gives a difference of -0.02, and the first row becomes 60.02.
            For Each ElementoDiff As DictionaryEntry In HashDiffTotCoAnDaGen
                ArrayRecordCoAn = RecuperaListaRecordCoAnDaKRegistrazioneConto(DBdata, DBdataTran, Chiaveregistrazione, ElementoDiff.Key.ToString.Split(";"c)(0), CType(CInt(ElementoDiff.Key.ToString.Split(";"c)(1)), SegnoRecord))
                If ArrayRecordCoAn IsNot Nothing AndAlso ArrayRecordCoAn.Count > 0 Then
                    For Each RecordCoAn As RecordGiornaleCoAn In ArrayRecordCoAn
                        If Not ModificaRecordCOAN(DBdata, DBdataTran, RecordCoAn.Chiave, RecordCoAn.Importo + ElementoDiff.Value * -1, RecordCoAn.ImportoVa) Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KRECORD", CStr(RecordCoAn.Chiave)))
                            Throw New TelnoVan.Exceptions.JobException("er_ModificaRecordCOAN", JobInfoParams)
                        End If
                        Exit For
                    Next
                End If
            Next
            For Each ElementoDiffVa As DictionaryEntry In HashDiffTotCoAnVADaGen
                ArrayRecordCoAn = RecuperaListaRecordCoAnDaKRegistrazioneConto(DBdata, DBdataTran, Chiaveregistrazione, ElementoDiffVa.Key.ToString.Split(";"c)(0), CType(CInt(ElementoDiffVa.Key.ToString.Split(";"c)(1)), SegnoRecord))
                If ArrayRecordCoAn IsNot Nothing AndAlso ArrayRecordCoAn.Count > 0 Then
                    For Each RecordCoAnVa As RecordGiornaleCoAn In ArrayRecordCoAn
                        ' The company-currency pass corrects only ImportoVa and keeps Importo as
                        ' read. The transaction-currency pass above does the reverse, so the two
                        ' corrections do not overwrite each other.
                        If Not ModificaRecordCOAN(DBdata, DBdataTran, RecordCoAnVa.Chiave, RecordCoAnVa.Importo, RecordCoAnVa.ImportoVa + ElementoDiffVa.Value * -1) Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KRECORD", CStr(RecordCoAnVa.Chiave)))
                            Throw New TelnoVan.Exceptions.JobException("er_ModificaRecordCOAN", JobInfoParams)
                        End If
                        Exit For
                    Next
                End If
            Next

            'CONTABILIZZAZIONE RITENUTE
            If (TestataFattura.TotRitenuta <> 0 OrElse TestataFattura.TotEnasarco <> 0) Then

                'Gestione ritenuta
                Dim valoriRitenutaAltraF As FunzioniAnagrafiche.RitenutaAcconto
                valoriRitenutaAltraF = Nothing

                Dim CodRitenuta As String = ""
                Dim ContoCOGE As String = ""
                Dim valoriEnasarcoNuova As FunzioniAnagrafiche.Enasarco
                valoriEnasarcoNuova = Nothing
                Dim CodEnasarco As String = ""
                Dim ContoEnasarco As String = ""

                'recupero righe fattura fornitore
                Dim righeFatt As ArrayList

                righeFatt = ObjFattureFor.RecuperaRigheFatturaFornitore(DBdata, DBdataTran, TestataFattura.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

                If righeFatt IsNot Nothing AndAlso righeFatt IsNot DBNull.Value AndAlso righeFatt.Count > 0 Then
                    For Each RigaFattura As FunzioniFattureFornitore.RigaFattura In righeFatt
                        ' The scan stops as soon as both a withholding code and a contribution
                        ' code have been found. Later rows cannot replace the first code found.
                        If If(CodRitenuta, "").Trim <> "" AndAlso If(CodEnasarco, "").Trim <> "" Then
                            Exit For
                        Else
                            If If(CodRitenuta, "").Trim = "" AndAlso If(RigaFattura.CodRitenuta, "").Trim <> "" Then
                                CodRitenuta = If(RigaFattura.CodRitenuta, "").Trim
                            End If
                            If If(CodEnasarco, "").Trim = "" AndAlso If(RigaFattura.CodEnasarco, "").Trim <> "" Then
                                CodEnasarco = If(RigaFattura.CodEnasarco, "").Trim
                            End If
                        End If
                    Next

                End If

                If TestataFattura.TotRitenuta <> 0 Then
                    ' The withholding account comes from the withholding master record, with
                    ' CIRPEF from the accounting defaults as fallback. The contribution account
                    ' below follows the same pattern with CONTOENASARCO. A blank result stops the
                    ' posting with a warning.
                    valoriRitenutaAltraF = FunzioniAnagrafiche.RecuperaRitenutaAccontoDaCodice(DBDataRead, If(CodRitenuta, "").Trim)

                    If If(valoriRitenutaAltraF.Codice, "").Trim = "" Then
                        JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("RITAC", CodRitenuta))
                        Throw New TelnoVan.Exceptions.JobException("er_RecuperaRitenutaAccontoDaCodice", JobInfoParams)
                    End If

                    ContoCOGE = If(valoriRitenutaAltraF.ContoCOGE, "").Trim

                    If If(ContoCOGE, "").Trim = "" Then
                        'il campo conto COGE è vuoto
                        If HashParamConta.ContainsKey("CIRPEF") AndAlso (HashParamConta("CIRPEF") & "").trim <> "" Then
                            ContoCOGE = CStr((HashParamConta("CIRPEF") & "").trim)
                        End If
                        If If(ContoCOGE, "").Trim = "" Then
                            Throw New TelnoVan.Exceptions.JobException("er_RecuperaValoreDefConfConta_CIRPEF", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
                        End If
                    End If
                End If

                If TestataFattura.TotEnasarco <> 0 Then
                    valoriEnasarcoNuova = FunzioniAnagrafiche.RecuperaEnasarcoDaCodice(DBDataRead, If(CodEnasarco, "").Trim)

                    If If(valoriEnasarcoNuova.Codice, "").Trim = "" Then
                        JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("ENASARCO", CodEnasarco))
                        Throw New TelnoVan.Exceptions.JobException("er_RecuperaEnasarcoDaCodice", JobInfoParams)
                    End If
                    ContoEnasarco = If(valoriEnasarcoNuova.ContoCOGE, "").Trim

                    If If(ContoEnasarco, "").Trim = "" Then
                        'il campo conto COGE è vuoto
                        If HashParamConta.ContainsKey("CONTOENASARCO") AndAlso (HashParamConta("CONTOENASARCO") & "").trim <> "" Then
                            ContoEnasarco = CStr((HashParamConta("CONTOENASARCO") & "").trim)
                        End If
                        If If(ContoEnasarco, "").Trim = "" Then
                            Throw New TelnoVan.Exceptions.JobException("er_RecuperaValoreDefConfConta_CONTOENASARCO", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
                        End If
                    End If
                End If

                'Devo gestire i segni opposti rispetto alla TESTATA
                Select Case SegnoReg
                    Case SegnoRecord.Positivo
                        SegnoReg = SegnoRecord.Negativo
                        SegnoRegOpp = SegnoRecord.Positivo
                    Case SegnoRecord.Negativo
                        SegnoReg = SegnoRecord.Positivo
                        SegnoRegOpp = SegnoRecord.Negativo
                End Select

                CodiceElementoResoVenditrice = ""
                TotaleIndetVal = 0
                TotIndetVA = 0

                ' Produces "Ritenuta", "Enasarco" or "Ritenuta,Enasarco", followed by the supplier
                ' description.
                DescrizioneRegistrazione = ""
                If TestataFattura.TotRitenuta <> 0 Then
                    DescrizioneRegistrazione = "Ritenuta"
                End If
                If If(DescrizioneRegistrazione, "").Trim <> "" Then
                    If TestataFattura.TotEnasarco <> 0 Then
                        DescrizioneRegistrazione &= ",Enasarco"
                    End If
                Else
                    DescrizioneRegistrazione = "Enasarco"
                End If
                DescrizioneRegistrazione &= " VS. FT. " & ObjIntestatario.RagioneSociale

                'conversione in valuta aziendale
                Dim ImportoRitEnaValAz As Decimal
                Dim ImportoRitenutaValAz As Decimal
                Dim ImportoEnasarcoValAz As Decimal
                ' Each amount is converted separately. For example, a withholding of 200.00 plus a
                ' contribution of 50.00 at a rate of 1.1 gives a combined 227.27, while 181.82 and
                ' 45.45 converted separately sum to 227.27 as well. In other cases cent rounding
                ' can make the parts differ from the combined amount.
                ImportoRitEnaValAz = TestataFattura.TotRitenuta + TestataFattura.TotEnasarco
                If Login.ValutaAzienda <> Valuta Then
                    ImportoRitEnaValAz = Math.Round(ImportoRitEnaValAz / CambioFattura, 2, MidpointRounding.AwayFromZero)
                End If
                ImportoRitenutaValAz = TestataFattura.TotRitenuta
                If Login.ValutaAzienda <> Valuta Then
                    ImportoRitenutaValAz = Math.Round(ImportoRitenutaValAz / CambioFattura, 2, MidpointRounding.AwayFromZero)
                End If
                ImportoEnasarcoValAz = TestataFattura.TotEnasarco
                If Login.ValutaAzienda <> Valuta Then
                    ImportoEnasarcoValAz = Math.Round(ImportoEnasarcoValAz / CambioFattura, 2, MidpointRounding.AwayFromZero)
                End If

                DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ContoClieInvio, "").Trim)
                ' One "R" row on the header's supplier account for the combined amount, then one
                ' row per non-zero component on its own account.
                If Not InserisciRecordGiornale(DBdata, DBdataTran, SegnoReg, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "R", DescrizioneRegistrazione, Valuta, TestataFattura.TotRitenuta + TestataFattura.TotEnasarco, ImportoRitEnaValAz, CDec(TestataFattura.Cambio), ContoClieInvio, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, "", ObjRegIva.Codice, ObjRegIva.TipoRegistro, 0, 0, 0, 0, "", 0, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim) > 0 Then
                    Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_RitenutaTESTATA", JobInfoParams)
                End If
                NumRiga += 1

                If TestataFattura.TotRitenuta <> 0 OrElse ImportoRitenutaValAz <> 0 Then
                    DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ContoCOGE, "").Trim)
                    If Not InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "R", DescrizioneRegistrazione, Valuta, TestataFattura.TotRitenuta, ImportoRitenutaValAz, CDec(TestataFattura.Cambio), If(ContoCOGE, "").Trim, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, "", ObjRegIva.Codice, ObjRegIva.TipoRegistro, 0, 0, 0, 0, "", 0, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim) > 0 Then
                        Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_RitenutaCONTROPARTITA", JobInfoParams)
                    End If
                    NumRiga += 1
                End If

                If TestataFattura.TotEnasarco <> 0 OrElse ImportoEnasarcoValAz <> 0 Then
                    DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ContoEnasarco, "").Trim)
                    If Not InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(CausaleOrigini1.Codice, "").Trim, "R", DescrizioneRegistrazione, Valuta, TestataFattura.TotEnasarco, ImportoEnasarcoValAz, CDec(TestataFattura.Cambio), If(ContoEnasarco, "").Trim, TestataFattura.Data, TestataFattura.Numero, CInt(DataRegistrStr), DataCompetenzaInserimento, CodModPag, TestataFattura.Chiave, TestataFattura.Protocollo, If(TestataFattura.IdSdi, "").Trim, "", ObjRegIva.Codice, ObjRegIva.TipoRegistro, 0, 0, 0, 0, "", 0, Chiaveregistrazione, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(CausaleOrigini1.CodContatoreNumProto, "").Trim) > 0 Then
                        Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_RitenutaCONTROPARTITA", JobInfoParams)
                    End If
                    NumRiga += 1
                End If
            End If

            '******************
            'GESTIONE CESPITI
            '******************
            If listaCespiti IsNot Nothing AndAlso listaCespiti.Count > 0 Then
                Select Case SegnoReg
                    Case SegnoRecord.Positivo
                        SegnoRegOpp = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        SegnoRegOpp = SegnoRecord.Positivo
                End Select
                Dim ContoCespite As FunzioniAnagraficheCoge.Conto = Nothing
                Dim ImportoCespite As Decimal = 0
                Dim ImportoUnitCespite As Decimal = 0
                Dim ImportoCespiteValAz As Decimal = 0
                Dim ImportoUnitCespiteValAz As Decimal = 0
                Dim CespitiInseriti As Boolean = False
                For Each CespFatt As FunzioniFattureFornitore.CespFattura In listaCespiti
                    If If(CespFatt.Contropartita, "").Trim <> "" Then
                        ImportoCespite = CespFatt.Importo
                        ' Unit cost is the line amount divided by quantity. A zero quantity raises
                        ' a division error that ends in the generic catch and returns -1.
                        ImportoUnitCespite = CespFatt.Importo / CespFatt.Qta
                        ' Company-currency values are assigned only when the invoice currency
                        ' differs from the company currency.
                        If Login.ValutaAzienda <> Valuta Then
                            ImportoCespiteValAz = Math.Round(ImportoCespite / CambioFattura, 2, MidpointRounding.AwayFromZero)
                        End If
                        If Login.ValutaAzienda <> Valuta Then
                            ImportoUnitCespiteValAz = Math.Round(ImportoUnitCespite / CambioFattura, 2, MidpointRounding.AwayFromZero)
                        End If
                        ' Only asset lines with a counter-entry account are written, each under
                        ' the header key. A failed insert stops the posting and names the account
                        ' and the referenced asset.
                        If Not InserisciRecordGiornaleCesp(DBdata, DBdataTran, Chiaveregistrazione, If(CespFatt.Contropartita, "").Trim, If(CespFatt.CespiteRif, "").Trim, CespFatt.Qta, ImportoUnitCespite, ImportoUnitCespiteValAz, ImportoCespite, ImportoCespiteValAz, SegnoRegOpp, CespFatt.CostoAgg) > 0 Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CONTROP", CespFatt.Contropartita))
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CESPRIF", CespFatt.CespiteRif))
                            Throw New TelnoVan.Exceptions.JobException("er_InserisciRecordGiornaleCesp", JobInfoParams)
                        End If
                        CespitiInseriti = True
                    End If
                Next
                ' Once at least one asset row exists, every cost recorded for this invoice is
                ' linked to the header key, so the asset register can trace each cost to its
                ' registration.
                If CespitiInseriti Then
                    Dim ListaCostiFattura As ArrayList = ObjCespiti.RecuperaListaCostiFatturaDaChiaveFattura(DBdata, DBdataTran, TestataFattura.Chiave, "", UsaDitta)
                    If ListaCostiFattura IsNot Nothing AndAlso ListaCostiFattura.Count > 0 Then
                        For Each CostoFatt As FunzioniCespiti.CostoFattura In ListaCostiFattura
                            If Not ObjCespiti.AssegnaLegameRegistrazioneACostoCespite(DBdata, DBdataTran, CostoFatt.Chiave, Chiaveregistrazione, UsaDitta) Then
                                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("COSTOFAT", CStr(CostoFatt.Chiave)))
                                Throw New TelnoVan.Exceptions.JobException("er_AssegnaLegameRegistrazioneACostoCespite", JobInfoParams)
                            End If
                        Next
                    End If
                End If
            End If

            '******************************************
            'GESTIONE RATEI RISCONTI
            '******************************************
            If ConRateiRisconti Then
                If ListaRateiRisconti IsNot Nothing AndAlso ListaRateiRisconti.Count > 0 Then
                    For Each RatRis As FunzioniFattureFornitore.RateoRiscontoFatFor In ListaRateiRisconti
                        Dim ContoRatRis As FunzioniAnagraficheCoge.Conto = ObjCoge.RecuperaConto(DBDataRead, RatRis.Conto, False)
                        If If(ContoRatRis.Codice, "").Trim = "" Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CONTO", RatRis.Conto))
                            Throw New TelnoVan.Exceptions.JobException("er_RecuperaConto", JobInfoParams)
                        End If
                        ChiaveRatRis = InserisciTestataRateoRisconto(DBDataRead, DBdata, DBdataTran, RatRis.Tipo, RatRis.DataIniComp, RatRis.DataFineComp, RatRis.Conto, RatRis.Valuta, RatRis.Cambio, RatRis.Importo, RatRis.ImportoVA, RatRis.KFatt, Chiaveregistrazione, PWKernel.FunzioniAnagrafiche.TipoCausale.Acquisto, TestataFattura.Numero, RatRis.Descrizione, RatRis.UsaAnalitica)
                        If Not ChiaveRatRis > 0 Then
                            Throw New TelnoVan.Exceptions.JobException("er_InserisciTestataRateoRisconto", JobInfoParams)
                        End If
                        Dim TestataRatRis As TestataRateoRisconto = RecuperaTestataRateoRisconto(DBdata, DBdataTran, ChiaveRatRis)
                        If Not TestataRatRis.Chiave > 0 Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("RATRIS", CStr(ChiaveRatRis)))
                            Throw New TelnoVan.Exceptions.JobException("er_RecuperaTestataRateoRisconto", JobInfoParams)
                        End If
                        If Not CalcolaScaglioniRigheRateoRisconto(DBdata, DBdataTran, TestataRatRis, CInt(DataRegistrStr)) Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("RATRIS", CStr(ChiaveRatRis)))
                            Throw New TelnoVan.Exceptions.JobException("er_CalcolaScaglioniRigheRateoRisconto", JobInfoParams)
                        End If
                        If RatRis.UsaAnalitica AndAlso ContoRatRis.UsaAnalitica Then
                            ' The analytic split runs after the periods are computed because it
                            ' works on the header just read back. A non-positive result stops the
                            ' posting.
                            If Not PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis(DBdata, DBdataTran, DBDataRead, TestataRatRis, ContaRegistrazioni, ContoRatRis, HashParamConta, ChiaveTask, JobInfoParams) > 0 Then
                                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("RATRIS", CStr(ChiaveRatRis)))
                                Throw New TelnoVan.Exceptions.JobException("er_PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis", JobInfoParams)
                            End If
                        End If
                        If TestataRatRis.ModRilevazRatRis = FunzioniContabilita.ModRilevazRatRis.MensilePrimaNota OrElse TestataRatRis.ModRilevazRatRis = FunzioniContabilita.ModRilevazRatRis.MensileExtraCont Then
                            If Not PegasoWeb_Transf_InserisciRilevazioniMensiliRatRis(DBdata, DBdataTran, DBDataRead, TestataRatRis, ContaRegistrazioni, ContoRatRis, HashParamConta) Then
                                Throw New TelnoVan.Exceptions.JobException("er_PegasoWeb_Transf_InserisciRilevazioneMensileRatRis", JobInfoParams)
                            End If
                        End If
                    Next
                End If
            End If

            '******************************************
            'GIRO FATTURE DA RICEVERE
            '******************************************
            If TestataFattura.FattDaRice AndAlso If(ContoFattDaRice, "").Trim <> "" Then
                ' ContaRegistrazioni is passed by value, so this increment only numbers the second
                ' registration's rows and is not seen by the caller.
                ContaRegistrazioni += 1
                NumRiga = 1
                SegnoReg = CType(CausaleOrigini1.Segno, SegnoRecord)
                SegnoRegOpp = CType(CausaleOrigini1.Segno, SegnoRecord)
                Select Case SegnoReg
                    Case SegnoRecord.Positivo
                        SegnoRegOpp = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        SegnoRegOpp = SegnoRecord.Positivo
                End Select

                Dim ChiaveTestataFattRice As Integer = 0
                Dim CausaleFattRice As String = ""
                If HashParamConta.ContainsKey("CAUSCONTFATTRICE") AndAlso (HashParamConta("CAUSCONTFATTRICE") & "").trim <> "" Then
                    CausaleFattRice = CStr((HashParamConta("CAUSCONTFATTRICE") & "").trim)
                End If
                If If(CausaleFattRice, "").Trim = "" Then
                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaCausaleContabileFattRice", JobInfoParams, TelnoVan.TelnoVan.jobResultLevel.warning)
                End If
                ' Reassigning the parameter replaces the main causale locally. From here on,
                ' codes, protocol counters and descriptions come from the causale for invoices to
                ' be received.
                objCausaleCont = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, If(CausaleFattRice, "").Trim)
                If If(objCausaleCont.Codice, "").Trim = "" Then
                    JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", CausaleFattRice))
                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaCausaleContabile", JobInfoParams)
                End If

                Dim DataFattRice As Integer = TestataFattura.DataFattDaRice
                Dim ArrayProtoFattRice As ArrayList = Nothing
                Dim NumProtoFattRice As String = ""
                ' With an automatic counter, the protocol is computed from the receipt date and
                ' written to every row. The counter itself is advanced only after all rows exist.
                If objCausaleCont.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                    NumProtoFattRice = CalcolaNumProtocollo(DBdata, DBdataTran, objCausaleCont, CStr(DataFattRice), "", 0, "", True, False, ArrayProtoFattRice, "")
                End If

                ' An empty map means nothing was redirected to a transit account, which is treated
                ' as an error.
                If HashContropFattRice IsNot Nothing AndAlso HashContropFattRice.Count > 0 Then
                    ContoClieInvio = ContoFattDaRice
                    DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(ContoClieInvio, "").Trim)
                    ' The header sits on ContoFattDaRice for the total parked amount, without
                    ' payment method, invoice key or VAT register, and it is made its own parent
                    ' as in the main registration.
                    ChiaveTestataFattRice = InserisciRecordGiornale(DBdata, DBdataTran, SegnoReg, False, ContaRegistrazioni, NumRiga, If(objCausaleCont.Codice, "").Trim, "T", "", Valuta, ImponibileTot, ImponibileTotValAz, CDec(TestataFattura.Cambio), ContoClieInvio, TestataFattura.Data, TestataFattura.Numero, DataFattRice, DataFattRice, "", 0, NumProtoFattRice, "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(objCausaleCont.CodContatoreNumProto, "").Trim)
                    If Not ChiaveTestataFattRice > 0 Then
                        Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_TESTATA", JobInfoParams)
                    End If
                    If Not AttribuisciKregTestata(DBdata, DBdataTran, ChiaveTestataFattRice, ChiaveTestataFattRice) Then
                        JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KREG", CStr(ChiaveTestataFattRice)))
                        Throw New TelnoVan.Exceptions.JobException("er_AttribuisciKregTestata", JobInfoParams)
                    End If
                    NumRiga += 1

                    ' Errore aborts. OK enables linking each new row to the original counter-entry
                    ' rows listed in HashCodiciTot. Any other result posts the rows without
                    ' linking them.
                    Dim EsitoGiro As TelnoVan.TelnoVan.stResult = VerificaPresenzaGiroDaRiceDaEffettuare(DBdata, DBdataTran, If(ContoFattDaRice, "").Trim, Chiaveregistrazione)
                    If EsitoGiro = TelnoVan.TelnoVan.stResult.Errore Then
                        Throw New TelnoVan.Exceptions.JobException("er_VerificaPresenzaGiroDaRiceDaEffettuare", JobInfoParams)
                    End If

                    Dim DescRigaFattRice As String
                    For Each ElementoGiro As DictionaryEntry In HashContropFattRice
                        CodConto = CStr((ElementoGiro.Key & "").Trim)
                        DescrizioneConto = ObjCoge.RecuperaDescrizioneConto(DBDataRead, If(CodConto, "").Trim)
                        ' Each original counter-entry account gets back the amount parked for it,
                        ' with the opposite sign to this registration's header. The
                        ' company-currency amount is read from the parallel map under the same
                        ' key.
                        Dim ChiaveRecordGiro As Integer = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegOpp, False, ContaRegistrazioni, NumRiga, If(objCausaleCont.Codice, "").Trim, "C", "", Valuta, CDec(ElementoGiro.Value), CDec(HashContropFattRiceVa(ElementoGiro.Key)), CDec(TestataFattura.Cambio), CodConto, TestataFattura.Data, TestataFattura.Numero, DataFattRice, DataFattRice, "", 0, NumProtoFattRice, "", "", "", "", 0, 0, 0, 0, "", 0, ChiaveTestataFattRice, False, SezRegistrazione.PrimaNota, DescrizioneConto, 0, If(objCausaleCont.CodContatoreNumProto, "").Trim)
                        If Not ChiaveRecordGiro > 0 Then
                            Throw New TelnoVan.Exceptions.JobException("er_inserisciRecordGiornale_CONTROPARTITA", JobInfoParams)
                        End If
                        NumRiga += 1
                        If EsitoGiro = TelnoVan.TelnoVan.stResult.OK AndAlso HashCodiciTot.ContainsKey(CStr((ElementoGiro.Key & "").Trim)) Then
                            If Not AttribuisciChiaviGiroDaRice(DBdata, DBdataTran, HashCodiciTot(CStr((ElementoGiro.Key & "").Trim)), CStr(ChiaveRecordGiro)) Then
                                JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("CONTOVAL", CStr(ElementoGiro.Key)))
                                Throw New TelnoVan.Exceptions.JobException("er_AttribuisciChiaviGiroDaRice", JobInfoParams)
                            End If
                        End If
                    Next

                    ' The description is built from the causale template only after the rows
                    ' exist, then written onto the header.
                    DescRigaFattRice = objCausaleCont.DescRigaDefCont
                    PegasoWeb_CostruisciTestoRegistrazione(DescRigaFattRice, objCausaleCont, TestataFattura.Numero, ObjIntestatario.RagioneSociale, TipoSostituzioneTxtDef.DescRiga, CInt(DataFattRice.ToString.Substring(0, 4)))
                    If Not ModificaNotaRegistrazione(DBdata, DBdataTran, ChiaveTestataFattRice, DescRigaFattRice) Then
                        JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KTESTATA", CStr(ChiaveTestataFattRice)))
                        Throw New TelnoVan.Exceptions.JobException("er_ModificaNotaRegistrazione", JobInfoParams)
                    End If

                    ' Automatic counters are advanced now. Manual protocols are built from the
                    ' causale template and written onto the header instead.
                    If objCausaleCont.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                        If Not SettaContatoreProtocollo(DBdata, DBdataTran, objCausaleCont.CodContatoreNumProto, NumProtoFattRice, CStr(DataFattRice)) Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("NUMPROTO", objCausaleCont.CodContatoreNumProto))
                            Throw New TelnoVan.Exceptions.JobException("er_SettaContatoreNumDoc", JobInfoParams)
                        End If
                    Else
                        PegasoWeb_CostruisciTestoRegistrazione(NumProtoFattRice, objCausaleCont, TestataFattura.Numero, ObjIntestatario.RagioneSociale, TipoSostituzioneTxtDef.Protocollo, CInt(DataFattRice.ToString.Substring(0, 4)))
                        If Not ModificaNumProtoTestata(DBdata, DBdataTran, ChiaveTestataFattRice, NumProtoFattRice, If(objCausaleCont.CodContatoreNumProto, "").Trim) Then
                            JobInfoParams.Add(New TelnoVan.Exceptions.JobInfoParam("KTESTATA", CStr(ChiaveTestataFattRice)))
                            Throw New TelnoVan.Exceptions.JobException("er_ModificaNumProtoTestata", JobInfoParams)
                        End If
                    End If
                Else
                    Throw New TelnoVan.Exceptions.JobException("er_TotFatRic", JobInfoParams)
                End If
            End If

            ' The key of the main registration's header is returned even when a second
            ' registration was written.
            Return Chiaveregistrazione

        Catch ex As TelnoVan.Exceptions.JobException
            ' Job exceptions are logged and passed on unchanged in meaning, so the caller sees the
            ' message key and its parameters.
            Utility.LogRecord(ex, "PegasoWeb_Transf_DatiFor")
            Throw ex
        Catch ex As Exception
            ' Any other failure is logged and reported only as -1, which lets the caller tell it
            ' apart from a real header key.
            Utility.LogRecord(ex, "PegasoWeb_Transf_DatiFor")
            Return -1
        End Try
    End Function

#End Region

End Class
