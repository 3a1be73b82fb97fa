' Posts one sales invoice into the destination accounting tables, using the caller's ODBC
' connections and transactions. The function first resolves the invoice holder, its financial
' attributes, the payment mode and the sales causal. It then groups the invoice rows by account,
' cost voice and VAT code. It refuses to post unless the grouped taxable total equals the invoice
' total in company currency. When the totals match, it writes the header row, then one detail row
' per account/VAT bucket with its cost-centre splits and optional payment-discount rows, and
' finally the instalment rows. Every failure is thrown, logged and returned as False; the function
' never commits or rolls back DBDestTran itself.
#If Not PocketPC Then
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Math
Imports System.Data.Odbc
Imports System.Data.Odbc.OdbcConnection
Imports System.Data.Odbc.OdbcDataReader
Imports TelnoVan.TelnoVan.StringHelper
Imports System.Security.Cryptography

#End If
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' DBDataRead serves reference lookups, DBdata/DBdataTran read the invoice rows and
    ''' instalments, and DBDest/DBDestTran receive every write. contaRegistrazioni becomes PROG on
    ''' every row written for this invoice. HashAssoggettamentoFiscale is keyed by VAT code and read
    ''' late-bound for Aliquota and SplitPayment. HashConvImp maps a VAT code to the CODTRIB tax
    ''' code. HashconvValute maps a currency code to NUMDOC. Returns True only when all three
    ''' writing phases finish without an exception.
    ''' </summary>
    Private Function GARROREL_WinLine_TransferToContabilita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal contaRegistrazioni As Integer, ByVal HashCausaliVendita As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), HashAssoggettamentoFiscale As SortedList, ByVal HashConvImp As Hashtable, ByVal HashconvValute As Hashtable) As Boolean
        Try
            Dim fattureVendita As New FunzioniFattureVendita(Login)
            Dim fmodalita As New FunzioniModalitaPagamento(Login)

            '---------------------------------------------------------------------------------------------
            '   CODICE COMUNE A TUTTE LE PROCEDURE DI CONTABILIZZAZIONE TRANSCODIFICA ANAGRAFICHE
            '---------------------------------------------------------------------------------------------

            'RECUPERO L'ANAGRAFICA DELL'INTESTATARIO ORIGINALE DEL DOCUMENTO PER IL DERCODIFY
            Dim Intestatario As FunzioniElementi.AnagraficaElementi
            Dim Fornitori As New FunzioniElementi(Login)
            Dim Prodotti As New FunzioniProdotti(Login)
            Dim DDTVendita As New FunzioniDDTVendita(Login)
            Dim OrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim Causalicont As New FunzioniPegasoWeb(Login)
            Dim cmdRead As OdbcCommand = Nothing
            ' An anagraphic record whose Codice is blank is treated as not found, and the posting
            ' stops before anything is written.
            Intestatario = Fornitori.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (Intestatario.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
            End If

            'RECUPERO LA NAZIONE DELL'AZIENDA
            If Login.NazioneAzienda = "" Then
                ' Only emptiness of the company nation is checked; its value is not read anywhere
                ' else in this method.
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If

            'RECUPERO L'ATTRIBUTO FINANZIARIO DELL'ANAGRAFICA PER IL DERCODIFY
            Dim AttributoFinanziario As FunzioniElementi.ParametriFinanziari = Intestatario.AttributiFinanziari
            If (AttributoFinanziario.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaPfin_" & Intestatario.Codice)
            End If

            Dim ContoCliDes As String = ""
            ' A standard account on the financial attributes wins. Otherwise, for the company code
            ' tested below and a CLIENTE holder, "L" is inserted after the first character of the
            ' code, so "C123" becomes "CL123". A non-client holder of that company leaves
            ' ContoCliDes empty. Any other company uses the original holder code as is.
            If (AttributoFinanziario.ContoStandard & "").Trim() <> "" Then
                ContoCliDes = AttributoFinanziario.ContoStandard
            Else
                Select Case Login.Azienda
                    Case "GARROREL"
                        If Intestatario.Tipo = "CLIENTE" Then
                            ContoCliDes = Intestatario.Codice.Substring(0, 1) & "L" & Intestatario.Codice.Substring(1, Intestatario.Codice.Length - 1)
                        End If
                        Exit Select
                    Case Else
                        ContoCliDes = TestataFattura.IntestatarioOriginale
                        Exit Select
                End Select
            End If

            'RECUPERO LA MODALITA' DI PAGAMENTO
            Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento = fmodalita.RecuperaModalitaPagamento(DBDataRead, TestataFattura.ModalitaPagamento, False)
            If (ModalitaPagamento.Codice & "").Trim = "" Then
                Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)
            End If

            'RECUPERO LA CAUSALE LEGATA ALLA FATTURA PER RECUPERARE GLI ULTIMI PARAMETRI A ESSA LEGATI (CENTRO DI COSTO)
            Dim Causale As New FunzioniAnagrafiche.CausaleVendita
            ' The causal must be in the preloaded dictionary and carry a non-blank code; both
            ' failures raise the same message.
            If HashCausaliVendita.ContainsKey(TestataFattura.Causale) Then
                Causale = HashCausaliVendita(TestataFattura.Causale)
                If (Causale.Codice & "").Trim = "" Then
                    Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
                End If
            Else
                Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
            End If
            ' The causal's cost centre is only validated here; rows are bucketed by their own
            ' CentroDiCosto below.
            Dim CentroDiCosto As String = Causale.CentroDiCosto
            If CentroDiCosto = "" Then
                Throw New Exception("er_CentroDiCosto_Causale_" & Causale.Codice)
            End If

            'INIZIALIZZO LE HASHTABLE PER LA RACCOLTA DELLE RIGHE
            Dim DettaglioRighe As New Hashtable
            Dim ContiIva As New Hashtable
            Dim ContiPlusIva As New Hashtable
            Dim TotaleImponibile As Decimal = 0
            Dim TotaleScontoPagDocumento As Decimal = 0
            ' ArrotondamentoScontoPag sums the rounded VAT on each row's payment discount and
            ' later shifts the final rounding adjustment at the last bucket.
            Dim ArrotondamentoScontoPag As Decimal = 0


            '---------------------------------------------------------------------------------------------
            '   CONTROLLO TOTALE DOCUMENTO
            '---------------------------------------------------------------------------------------------
            'RECUPERO LA RIGHE DELLA FATTURA
            Dim Righe As ArrayList = fattureVendita.RecuperaRigheFatturaVendita(DBdata, DBdataTran, TestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")

            ' Grouping is applied before bucketing, so every total below is built from the
            ' regrouped rows.
            If TestataFattura.RaggruppaRighe = FunzioniFattureVendita.RaggrupaRighe.Raggruppa Then
                Righe = fattureVendita.RicalcolaRigheConRaggruppamento(Righe, TestataFattura)
            End If

            'ELABORAZIONE PER PRODOTTO/CENTRO DI COSTO USANDO AL POSTO DEL PRODOTTO LA VOCE DI COSTO E PER ALIQUOTA IVA 
            Dim DettaglioRigheTutti As New Hashtable
            Dim ImposteTutti As New Hashtable


            ' With no rows, TotaleImponibile stays 0, and the total check then passes only for an
            ' invoice whose company-currency total is also 0.
            If Not Righe Is Nothing Then
                For Each riga As FunzioniFattureVendita.RigaFattura In Righe
                    'RECUPERO I TOTALI A CAMBIO AZIENDA
                    If riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                        'Recupero il conto imposta(standard)
                        Dim ImpostaKey As String = ""
                        ' Descriptive rows never reach this point; for every other row the product
                        ' account is the first key component and must not be blank.
                        ImpostaKey = riga.ContoProdotto

                        If ImpostaKey = "" Then
                            Throw New Exception("ER_ContoStandard_Riga_" & riga.Chiave)
                        End If

                        Dim totaleAz As Decimal = 0

                        ' There are two cases. With no payment discount, or with a discount not
                        ' applied to the taxable amount, the row counts at its rounded total, and
                        ' the VAT on its discount is accumulated: a 10.00 discount at 22 adds
                        ' 2.20. With a taxable-amount discount, the row counts net of its rounded
                        ' discount: 100.00 - 2.00 = 98.00.
                        If TestataFattura.ScontoPagamento = 0 OrElse TestataFattura.tipoScontoPag <> FunzioniModalitaPagamento.tipoScontoPag.imponibile Then

                            totaleAz = Round(riga.VaTotVa, 2, MidpointRounding.AwayFromZero)
                            TotaleScontoPagDocumento += riga.VaScontoPagVa
                            ' This lookup is not guarded. A VAT code missing from
                            ' HashAssoggettamentoFiscale makes the late-bound Aliquota access
                            ' throw, which ends in a False return.
                            ArrotondamentoScontoPag += Round(((riga.VaScontoPagVa / 100) * HashAssoggettamentoFiscale(riga.CodiceIva).Aliquota), 2, MidpointRounding.AwayFromZero)

                        Else

                            totaleAz = Round(riga.VaTotVa, 2, MidpointRounding.AwayFromZero) - Round(riga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)

                        End If

                        'PREPARAZIONE DELL'HASHMAP DEL DETTAGLIO PER PRODOTTO/CENTRO_DI_COSTO
                        Dim CentroDiCostoRiga As String = riga.CentroDiCosto
                        Dim voceRiga As String = riga.VoceDiCosto

                        If CentroDiCostoRiga = "" Then
                            Throw New Exception("er_CentroDiCostoNonTrovato_RigaFatVen_" & riga.Chiave)
                        End If

                        ' DettaglioRighe maps "account-voice-VATcode" to an inner table of
                        ' "costcentre-voice" totals. Keys are joined with "-" and later split on
                        ' '-' taking parts 0 and 1, so none of these codes may contain a hyphen.
                        If DettaglioRighe.ContainsKey(ImpostaKey & "-" & voceRiga & "-" & riga.CodiceIva) Then
                            ' The inner key joins the row's cost centre and voice, so rows sharing
                            ' account, voice and VAT code but differing in cost centre are
                            ' totalled separately, for example "CC1-V1" 60.00 and "CC2-V1" 40.00.
                            Dim Dettaglio As Hashtable = DettaglioRighe.Item(ImpostaKey & "-" & voceRiga & "-" & riga.CodiceIva)
                            If Dettaglio.ContainsKey(CentroDiCostoRiga & "-" & voceRiga) Then
                                Dettaglio(CentroDiCostoRiga & "-" & voceRiga) += totaleAz
                            Else
                                Dettaglio.Add(CentroDiCostoRiga & "-" & voceRiga, totaleAz)
                            End If
                            DettaglioRighe.Item(ImpostaKey & "-" & voceRiga & "-" & riga.CodiceIva) = Dettaglio
                        Else
                            Dim Dettaglio As New Hashtable
                            Dettaglio.Add(CentroDiCostoRiga & "-" & voceRiga, totaleAz)
                            DettaglioRighe.Add(ImpostaKey & "-" & voceRiga & "-" & riga.CodiceIva, Dettaglio)
                        End If


                        'PREPARAZIONE DELL'HASHTABLE DEL DETTAGLIO DEI CONTI IVA
                        TotaleImponibile += totaleAz
                        ' DettaglioRigheTutti maps "account-voice" to per-VAT-code totals and
                        ' drives the detail loop. ImposteTutti is reused as the working inner
                        ' table both here and in that loop.
                        If DettaglioRigheTutti.ContainsKey(ImpostaKey & "-" & voceRiga) Then
                            ImposteTutti = DettaglioRigheTutti.Item(ImpostaKey & "-" & voceRiga)
                            If ImposteTutti.ContainsKey(riga.CodiceIva) Then
                                ImposteTutti(riga.CodiceIva) += totaleAz
                            Else
                                ImposteTutti.Add(riga.CodiceIva, totaleAz)
                            End If
                        Else
                            ImposteTutti = New Hashtable
                            ImposteTutti.Add(riga.CodiceIva, totaleAz)
                            DettaglioRigheTutti.Add(ImpostaKey & "-" & voceRiga, ImposteTutti)
                        End If


                    End If
                Next

            End If

            'CONTROLLO TOTALE DOCUMENTO
            If TotaleImponibile = TestataFattura.TotaleValAzienda Then

                '---------------------------------------------------------------------------------------------
                '   1) SCRITTURA TESTATA
                '---------------------------------------------------------------------------------------------

                'CONTROLLO CON LA CAUSALE FISCALE NON VUOTA
                Dim CausaleFiscale As String = "FV"
                ' "FV" is the fallback fiscal causal when the sales causal does not provide one.
                If (Causale.CausaleFiscale & "").Trim <> "" Then
                    CausaleFiscale = Causale.CausaleFiscale
                End If

                '   PREPARAZIONE DEI VALORI DA SCRIVERE
                Dim pDATA As Integer = TestataFattura.DataFattura
                Dim pCONTO As String = ContoCliDes
                Dim pCENTROCOSTO As String = ""
                ' The header adds VAT net of split-payment VAT to the document-currency total. For
                ' example, Totale 1000, TotaleImposte 220 and TotaleImpSplit 220 give pIMPORTO 0
                ' and ImportoTestata 1000.
                Dim pIMPORTO As Decimal = TestataFattura.TotaleImposte - TestataFattura.TotaleImpSplit
                Dim ImportoTestata As Decimal = TestataFattura.Totale + pIMPORTO

                Dim IVAVAL As Decimal = 0

                If Login.ValutaAzienda <> TestataFattura.Valuta Then
                    ' The header VAT is converted to company currency by dividing by Cambio, so
                    ' 220 at Cambio 1.1 gives 200.00. IVAVAL also sets the expected gross used for
                    ' the final rounding check.
                    IVAVAL = Round(pIMPORTO / TestataFattura.Cambio, 2, MidpointRounding.AwayFromZero)
                Else
                    IVAVAL = pIMPORTO
                End If

                ' ImportoTestataAz holds the header's company-currency gross here; from the detail
                ' phase on it is reused for each row's amount.
                Dim ImportoTestataAz As Decimal = TestataFattura.TotaleValAzienda + IVAVAL

                ' Every row of this invoice shares PROG and TIPOSEZ. RIGA is 1 for the header and
                ' is incremented before each detail or discount row.
                Dim PROG As Integer = contaRegistrazioni

                ' TIPOREC is "B" for company-currency invoices and "V" otherwise. NUMDOC takes the
                ' mapped value for the invoice currency and stays 0 when the currency is not in
                ' HashconvValute.
                Dim TIPOREC As String = "B"
                Dim TIPOSEZ As Integer = PROG
                Dim RIGA As Integer = 1
                Dim CODTRIB As Integer = 0
                Dim COI As String = "0"
                Dim CAMBIO As Decimal = 0
                Dim NUMDOC As Integer = 0

                If Login.ValutaAzienda <> TestataFattura.Valuta Then
                    If HashconvValute.ContainsKey(TestataFattura.Valuta & "") Then
                        NUMDOC = HashconvValute.Item(TestataFattura.Valuta & "")
                    End If
                    TIPOREC = "V"
                End If

                'GESTIONE LO SCONTO/SPESE IN PAGAMENTO
                Dim DesTestata As String = "Fattura N. " & TestataFattura.NumeroFattura

                ' The header discount is subtracted from both the company-currency and
                ' document-currency header amounts in the write below.
                Dim TestataScontoPag As Decimal = TestataFattura.vaScontoPag
                Dim ScontoPagTestataAz As Decimal = 0

                If Login.ValutaAzienda <> TestataFattura.Valuta Then
                    ScontoPagTestataAz = Round(TestataScontoPag / TestataFattura.Cambio, 2, MidpointRounding.AwayFromZero)
                Else
                    ScontoPagTestataAz = TestataScontoPag
                End If


                ' The header goes to the customer account with no cost centre and zero tax. The
                ' month argument is taken from characters 4-5 of the yyyyMMdd competence date.
                If Not WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_VEN", CausaleFiscale, pDATA, pCONTO, pCENTROCOSTO, ImportoTestataAz - ScontoPagTestataAz, PROG, RIGA, CODTRIB, COI, 0, TestataFattura.NumeroFattura, TestataFattura.NumeroFattura, NUMDOC, ImportoTestata - TestataScontoPag, Causale, TIPOREC, PROG, DesTestata, Integer.Parse(TestataFattura.DataCompetenza.ToString.Substring(4, 2))) Then
                    Throw New Exception("er_InsertTranMesoReg")
                End If

                '---------------------------------------------------------------------------------------------
                '   2) SCRITTURA DETTAGLIO PRODOTTI/COSTO E CALCOLO ARROTONDAMENTO SU IVA
                '---------------------------------------------------------------------------------------------
                Dim TotInserito As Decimal = 0
                ' Arrotondamento stays 0 until the last VAT entry of the last bucket, so only that
                ' entry and its splits can carry a rounding adjustment.
                Dim Arrotondamento As Decimal = 0
                Dim TotImpostaZero As Decimal = 0
                Dim TotImponibileZero As Decimal = 0
                Dim sql As String = ""
                If Not DettaglioRigheTutti Is Nothing Then
                    Dim cont As Integer = Nothing
                    cont = 0
                    ' Hashtable enumeration order is not defined, so which bucket and which VAT
                    ' entry come last, and so absorb the rounding, depends on hash order.
                    For Each DettaglioContoIva In DettaglioRigheTutti
                        cont += 1
                        ImposteTutti = DettaglioContoIva.value
                        Dim contcosto As Integer = Nothing
                        contcosto = 0
                        For Each CodiceIVA In ImposteTutti
                            contcosto += 1
                            'RECUPERO IL VALORE DEL CONTO PER L'IVA E PER LO SPLIT PAYMENT
                            Dim TotRig As Decimal = CodiceIVA.value
                            Dim ImpostaZero As Decimal = 0
                            Dim AliquotaSplit As Decimal = 0
                            If HashAssoggettamentoFiscale.ContainsKey(CodiceIVA.key) Then
                                ImpostaZero = HashAssoggettamentoFiscale.Item(CodiceIVA.key).Aliquota
                                AliquotaSplit = HashAssoggettamentoFiscale.Item(CodiceIVA.key).SplitPayment
                            Else
                                Throw New Exception("er_AssoggettamentoFiscale_" & CodiceIVA.key)
                            End If
                            ' Bucket VAT is rounded to cents: a TotRig of 100.00 at 22 gives
                            ' 22.00. With AliquotaSplit above 0, the VAT kept becomes
                            ' AliquotaSplit percent of it, without further rounding. At 50, 22.00
                            ' becomes 22 - (22 - 11) = 11.00.
                            Dim TotImpostaZeroMig As Decimal = Round((TotRig / 100) * ImpostaZero, 2, MidpointRounding.AwayFromZero)
                            Dim ImpostaZeroSplitPayment As Decimal = 0
                            If AliquotaSplit > 0 Then
                                ImpostaZeroSplitPayment = TotImpostaZeroMig - ((TotImpostaZeroMig / 100) * AliquotaSplit)
                            End If
                            TotImpostaZeroMig = TotImpostaZeroMig - ImpostaZeroSplitPayment
                            'RECUPERO CENTRO DI COSTO E VOCE DI COSTO
                            Dim ContoImposta As String = ""
                            ' The bucket key is split on '-'. Part 0, the account, goes into
                            ' ContoCosto and is later passed as the cost-centre argument; part 1,
                            ' the voice, goes into ContoImposta.
                            Dim ContoCosto As String = DettaglioContoIva.key.ToString.Split("-"c)(0)
                            ContoImposta = DettaglioContoIva.key.ToString.Split("-"c)(1)
                            If ContoImposta = "" Then
                                Throw New Exception("er_VoceDiCosto_CONTOSTANDARD_" & ContoCosto)
                            End If

                            '   PREPARAZIONE DEI VALORI DA SCRIVERE
                            pDATA = TestataFattura.DataFattura
                            pCONTO = ""
                            pCENTROCOSTO = ContoCosto
                            ' Each detail row carries the bucket's taxable amount plus its VAT.
                            ' TotInserito accumulates these amounts to measure the gap against the
                            ' expected gross.
                            ImportoTestataAz = TotRig + TotImpostaZeroMig
                            TotInserito += ImportoTestataAz
                            If cont = DettaglioRigheTutti.Count AndAlso contcosto = ImposteTutti.Count Then
                                ' The gap is the company total plus header VAT, minus everything
                                ' inserted, plus the discount-VAT rounding. For example, 1000.00 +
                                ' 220.00 - 1219.99 + 0 = 0.01, which is added to this last row.
                                Arrotondamento = ((TestataFattura.TotaleValAzienda + IVAVAL) - TotInserito + ArrotondamentoScontoPag)
                            End If
                            ' The check runs on every entry, but only the last can fail, because
                            ' Arrotondamento is 0 before it. A gap beyond two cents aborts the
                            ' whole posting.
                            If CDbl(Arrotondamento) < -0.02 OrElse CDbl(Arrotondamento) > 0.02 Then
                                Throw New Exception("er_Differenza_Arrotondamento_Eccessivo_" & TestataFattura.Chiave)
                            End If
                            ImportoTestataAz += Arrotondamento
                            TotRig += Arrotondamento

                            If Login.ValutaAzienda <> TestataFattura.Valuta Then
                                ' For foreign invoices, the document-currency amount is obtained
                                ' by multiplying by Cambio, the opposite of the header's division.
                                ImportoTestata = Round(ImportoTestataAz * TestataFattura.Cambio, 2, MidpointRounding.AwayFromZero)
                            Else
                                ImportoTestata = Round(ImportoTestataAz, 2, MidpointRounding.AwayFromZero)
                            End If

                            PROG = contaRegistrazioni
                            TIPOSEZ = PROG
                            RIGA += 1

                            ' A VAT code without a CODTRIB mapping stops the posting.
                            If HashConvImp.ContainsKey(CodiceIVA.key) Then
                                CODTRIB = HashConvImp.Item(CodiceIVA.key)
                            Else
                                Throw New Exception("er_HashConvImp_" & CodiceIVA.key)
                            End If

                            ' The ODBC driver binds "?" placeholders by position, so the two
                            ' parameters must be added in this order; their names are ignored. The
                            ' mesoyear filter is computed from the year of the competence date.
                            sql = "SELECT c005 FROM v005 WHERE c002 = ? AND mesoyear=" & (1368 + ((Integer.Parse(TestataFattura.DataCompetenza.ToString.Substring(0, 4)) - 2014) * 12)) & " AND mesocomp=?"
                            ' COI keeps the header's "0" until this query replaces it. No matching
                            ' row leaves it empty, which is rejected below.
                            cmdRead = New OdbcCommand(sql, DBDest, DBDestTran)
                            cmdRead.Parameters.AddWithValue("@c002", ContoCosto)
                            cmdRead.Parameters.AddWithValue("@mesocomp", Login.Azienda)
                            COI = (cmdRead.ExecuteScalar & "").Trim
                            cmdRead.Dispose()

                            If COI = "" Then
                                Throw New Exception("er_CodiceImposta_CONTOSTANDARD_" & ContoCosto)
                            End If

                            ' Detail rows have no account; the bucket's account part goes in the
                            ' cost-centre position. They carry the rounded gross, the bucket VAT
                            ' and an empty description.
                            If Not WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_VEN", CausaleFiscale, pDATA, pCONTO, pCENTROCOSTO, ImportoTestataAz, PROG, RIGA, CODTRIB, COI, TotImpostaZeroMig, TestataFattura.NumeroFattura, TestataFattura.NumeroFattura, NUMDOC, ImportoTestata, Causale, TIPOREC, PROG, "", Integer.Parse(TestataFattura.DataCompetenza.ToString.Substring(4, 2))) Then
                                Throw New Exception("er_InsertTranMesoReg")
                            End If
                            '   CONTI PER CENTRO DI COSTO PER I CONTI DI RICAVO
                            pCENTROCOSTO = ContoCosto
                            Dim CCriga As Hashtable = Nothing
                            ' totale is a position counter over the splits, used to find the last
                            ' one.
                            Dim totale As Integer = 0
                            Dim TotaleArrotondamento As Decimal = 0
                            ' Splits are found by "account-voice-VATcode". When the key is missing, no
                            ' cost-centre rows are written for this bucket.
                            If DettaglioRighe.Contains(ContoCosto & "-" & ContoImposta & "-" & CodiceIVA.key) Then
                                CCriga = DettaglioRighe(ContoCosto & "-" & ContoImposta & "-" & CodiceIVA.key)
                            End If
                            If Not CCriga Is Nothing Then
                                totale = 0
                                TotaleArrotondamento = 0
                                ' Each split is written with its cost centre and voice taken from
                                ' its "centre-voice" key. Only the last split of the bucket
                                ' receives Arrotondamento, so split amounts sum to the detail
                                ' row's taxable amount plus that adjustment.
                                For Each cc As DictionaryEntry In CCriga
                                    Dim Importo As Decimal = cc.Value
                                    totale += 1
                                    If totale = CCriga.Count Then TotaleArrotondamento = Arrotondamento
                                    Importo += TotaleArrotondamento
                                    If Not WinLine_InsertTranReg_Co(DBDest, DBDestTran, "TRANS_REG_VEN_CO", cc.Key.ToString.Split("-"c)(0), cc.Key.ToString.Split("-"c)(1), Importo, PROG, pCENTROCOSTO, RIGA, Causale, TestataFattura.DataCompetenza) Then
                                        Throw New Exception("er_InsertTranMesoReg")
                                    End If
                                Next
                            End If


                            'GESTIONE DELLA RIGA DI SCONTO PAGAMENTO PER LA CONTABILITA' IVA
                            If TestataFattura.vaScontoPag <> 0 AndAlso TestataFattura.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.imponibile Then

                                'AGGIUNTA DELLA RIGA AL DETTAGLIO DELLE RIGHE
                                Dim ImportoScontoPag As Decimal = -(Round(((CodiceIVA.value / 100) * TestataFattura.ScontoPagamento), 2, MidpointRounding.AwayFromZero))
                                'RESTITUZIONE DEL CENTESIMO DI ARROTONDAMENTO SU LO SCONTO PAGAMENTO AGGIUNGENDOLO AL PRIMO BUCKET
                                ImportoScontoPag -= Arrotondamento

                                ' The discount amount is negative: a 100.00 bucket at
                                ' ScontoPagamento 2 gives -2.00, minus any rounding. It is based
                                ' on the bucket total before rounding was added to TotRig. Its VAT
                                ' at 22 is -0.44, reduced by split payment in the same way as the
                                ' bucket VAT.
                                Dim ImpostaZeroSP As Decimal = Round(((ImportoScontoPag / 100) * ImpostaZero), 2, MidpointRounding.AwayFromZero)
                                Dim ImpostaSplitPayment As Decimal = 0
                                If AliquotaSplit > 0 Then
                                    ImpostaSplitPayment = ImpostaZeroSP - ((ImpostaZeroSP / 100) * AliquotaSplit)
                                End If
                                ImpostaZeroSP = ImpostaZeroSP - ImpostaSplitPayment
                                Dim ImportoScontoPagAz As Decimal = 0

                                'PREPARAZIONE DEGLI IMPORTI IN VALUTA AZIENDA
                                If Login.ValutaAzienda <> TestataFattura.Valuta Then
                                    ' The document-currency discount is again derived by
                                    ' multiplying by Cambio.
                                    ImportoScontoPagAz = Round(ImportoScontoPag * TestataFattura.Cambio, 2, MidpointRounding.AwayFromZero)
                                Else
                                    ImportoScontoPagAz = Round(ImportoScontoPag, 2, MidpointRounding.AwayFromZero)
                                End If

                                'SCRITTURA DEL CONTO DI SCONTO PAGAMENTO
                                RIGA += 1
                                'IMPOSTO IL CONTO CLIENTE/FORNITORE
                                Dim controCliFornDare As String

                                'LEGGGO LE CAUSALI DI MAGAZZINO E CONTABILI COLLEGATE AL FLUSSO DALLE RIGHE DI MAGAZZINO

                                '----------------------------------------------------------------
                                '               FAR DIVENTARE IL CONTO UNO SOLO (DARE PER LA FATTURA)
                                '----------------------------------------------------------------
                                Dim contoCliFornAvere As String = ""
                                Dim contoScontoPagamento As String = ""
                                Dim contoCosto2 As String = ""
                                ' Only contoCliFornAvere is checked and used after this call. It
                                ' is written in the cost-centre position, where detail rows pass
                                ' their account part.
                                If Not Causalicont.CalcolaContiCont(DBDataRead, FunzioniAnagrafiche.TipoCausale.CausaleFattureVendita, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoEconomico,
                                                                      contoCliFornAvere,
                                                                      contoScontoPagamento, contoCosto2, "", "", TestataFattura.Causale,
                                                                      False, True, Intestatario.Codice) Then
                                    Throw New Exception("er_CalcolaContiCont_SCONTOPAGAMENTO")
                                End If
                                'VERIFICO LA PRESENZA DI CONTI DI SCONTO PAGAMENTO PER LE RIGHE DI PROFORMA
                                If (contoCliFornAvere & "").Trim = "" Then
                                    Throw New Exception("er_ContoAvereScontoPag_SCONTOPAGAMENTO")
                                End If
                                '------------------------------------------------------------------

                                controCliFornDare = ""

                                ' The discount row has an empty account. It carries the discount
                                ' plus its VAT, that VAT as tax amount, and the converted
                                ' document-currency discount. It shares PROG, CODTRIB and COI with
                                ' the bucket it follows.
                                If Not WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_VEN", CausaleFiscale, pDATA, controCliFornDare, contoCliFornAvere, ImportoScontoPag + ImpostaZeroSP, PROG, RIGA, CODTRIB, COI, ImpostaZeroSP, TestataFattura.NumeroFattura, TestataFattura.NumeroFattura, NUMDOC, ImportoScontoPagAz, Causale, TIPOREC, PROG, "", Integer.Parse(TestataFattura.DataCompetenza.ToString.Substring(4, 2))) Then
                                    Throw New Exception("er_InsertTranMesoReg")
                                End If

                                'CONTI PER CENTRO DI COSTO PER I CONTI DI RICAVO PER LA CONTABILITA' IVA
                                pCENTROCOSTO = ContoCosto
                                totale = 0
                                TotaleArrotondamento = 0
                                If Not CCriga Is Nothing Then
                                    For Each cc As DictionaryEntry In CCriga
                                        Dim Importo As Decimal = cc.Value
                                        totale += 1
                                        ' Each split gets its own rounded share of the discount,
                                        ' for example -1.20 on a 60.00 split at 2. The last split
                                        ' also has Arrotondamento subtracted, mirroring the
                                        ' bucket-level discount.
                                        Dim ImportoSPArr As Decimal = -(Round(((cc.Value / 100) * TestataFattura.ScontoPagamento), 2, MidpointRounding.AwayFromZero))
                                        If totale = CCriga.Count Then TotaleArrotondamento = Arrotondamento
                                        ImportoSPArr -= TotaleArrotondamento
                                        'RESTITUZIONE DEL CENTESIMO DI ARROTONDAMENTO SU LO SCONTO PAGAMENTO AGGIUNGENDOLO AL PRIMO BUCKET
                                        If Not WinLine_InsertTranReg_Co(DBDest, DBDestTran, "TRANS_REG_VEN_CO", cc.Key.ToString.Split("-"c)(0), cc.Key.ToString.Split("-"c)(1), ImportoSPArr, PROG, pCENTROCOSTO, RIGA, Causale, TestataFattura.DataCompetenza) Then
                                            Throw New Exception("er_InsertTranMesoReg")
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Next
                End If

                '---------------------------------------------------------------------------------------------
                '   3) SCRITTURA DELLE SCADENZE (PAGAMENTI)
                '---------------------------------------------------------------------------------------------
                Dim contatoreRata As Integer = 1

                'Cerco e carico anche le scadenze manuali, se ce ne sono
                Dim listaScadenze As ArrayList = fattureVendita.RecuperaListaScadenzeFattura(DBdata, DBdataTran, TestataFattura.Chiave)

                ' Manual instalments, when present, replace the schedule computed from the payment
                ' mode. The computed schedule spreads Totale minus advances, plus VAT net of split payment.
                If Not listaScadenze Is Nothing AndAlso listaScadenze.Count > 0 Then

                    ' Manual instalments are written in stored order with a counter starting at 1.
                    ' Their document-currency amounts are divided by Cambio for company currency.
                    For Each scadenzaModManuale As FunzioniFattureVendita.ScadenzaFatturaVendita In listaScadenze

                        'CALCOLO DEI GIORNI DI SCADENZA
                        Dim dataFod As Date = DateTime.ParseExact(scadenzaModManuale.DataScadenza.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                        Dim dataFatt As Date = DateTime.ParseExact(TestataFattura.DataFattura.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                        ' Both dates are parsed as yyyyMMdd integers, and the due offset is their
                        ' difference in whole days: a due date 30 days after the invoice gives 30.
                        Dim giorniScadenza As Integer = (dataFod - dataFatt).Days

                        'SCRITTURA RIGA DI SCRIZTURA
                        Dim controCliForn As String = ContoCliDes
                        Dim ImportoRata As Decimal = scadenzaModManuale.Importo
                        Dim ImportoRataAz As Decimal = 0
                        If Login.ValutaAzienda <> TestataFattura.Valuta Then
                            ImportoRataAz = Round(ImportoRata / TestataFattura.Cambio, 2, MidpointRounding.AwayFromZero)
                        Else
                            ImportoRataAz = Round(ImportoRata, 2, MidpointRounding.AwayFromZero)
                        End If

                        ' Each instalment goes against ContoCliDes, with its own payment type and
                        ' the header description and NUMDOC.
                        If Not WinLine_InsertTranReg_Ft(DBDest, DBDestTran, "TRANS_REG_VEN_FT", TestataFattura.NumeroFattura, contatoreRata, ImportoRataAz, PROG, giorniScadenza, TestataFattura.DataFattura, scadenzaModManuale.Tipopagamento, 0, controCliForn, Causale, DesTestata, NUMDOC, ImportoRata) Then
                            Throw New Exception("er_InsertTranMesoReg_Ft")
                        End If

                        contatoreRata += 1
                    Next

                Else

                    ' The computed schedule is built from Totale minus advances and from VAT net
                    ' of split payment, so with full split payment no VAT reaches the instalments.
                    listaScadenze = fmodalita.CalcoloScadenze(DBDataRead, TestataFattura.DataFattura, ModalitaPagamento, TestataFattura.Totale - TestataFattura.TotaleAcconti, TestataFattura.TotaleImposte - TestataFattura.TotaleImpSplit, AttributoFinanziario, 0, 0)


                    If Not listaScadenze Is Nothing AndAlso listaScadenze.Count > 0 Then

                        For Each Scadenza As FunzioniModalitaPagamento.Scadenza In listaScadenze

                            'CALCOLO DEI GIORNI DI SCADENZA
                            Dim dataFod As Date = DateTime.ParseExact(Scadenza.DataScadenza.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                            Dim dataFatt As Date = DateTime.ParseExact(TestataFattura.DataFattura.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                            Dim giorniScadenza As Integer = (dataFod - dataFatt).Days

                            'SCRITTURA RIGA DI SCRIZTURA
                            Dim controCliForn As String = ContoCliDes
                            ' Each computed instalment carries its share of the taxable amount
                            ' plus its VAT, converted to company currency as for manual ones.
                            Dim ImportoRata As Decimal = Scadenza.ValoreRata + Scadenza.ValoreIva
                            Dim ImportoRataAz As Decimal = 0
                            If Login.ValutaAzienda <> TestataFattura.Valuta Then
                                ImportoRataAz = Round(ImportoRata / TestataFattura.Cambio, 2, MidpointRounding.AwayFromZero)
                            Else
                                ImportoRataAz = Round(ImportoRata, 2, MidpointRounding.AwayFromZero)
                            End If

                            ' The counter continues from 1, exactly as in the manual branch, since
                            ' only one of the two branches runs.
                            If Not WinLine_InsertTranReg_Ft(DBDest, DBDestTran, "TRANS_REG_VEN_FT", TestataFattura.NumeroFattura, contatoreRata, ImportoRataAz, PROG, giorniScadenza, TestataFattura.DataFattura, Scadenza.TipologiaPagamento, 0, controCliForn, Causale, DesTestata, NUMDOC, ImportoRata) Then
                                Throw New Exception("er_InsertTranMesoReg_Ft")
                            End If

                            contatoreRata += 1
                        Next
                    End If
                End If

            Else
                ' Reached when the summed row amounts differ by any amount from the
                ' company-currency invoice total, using exact decimal equality. Nothing has been
                ' written at this point.
                Throw New Exception("er_TotFatRic_" & TestataFattura.Chiave)
            End If

            Return True

            'GESTIONE DEGLI ERRORI IN TUTTE LE PROCEDURE --------------

        Catch ex As Exception
            ' Rows already written stay in DBDestTran. The False result is the only signal the
            ' caller gets that they must not be kept.
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            Return False
        End Try

    End Function

End Class
