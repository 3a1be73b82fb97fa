' Turns a sales invoice into general-ledger postings. It loads the tax-treatment table, clears any
' earlier postings for the invoice key, and classifies the recipient as local, EU or non-EU. It
' then walks the invoice lines and adds their amounts into paired hashtables, one for the base
' currency and one for the VA currency, keyed by account and tax code. Negative OMAG entries
' offset free-gift lines. Revenue rows, tax rows, payment-discount rows and finally the customer
' row are written from those tables, and the totals are stored back on the invoice header. With
' Simulazione set, no row is deleted or inserted, but the header totals are still computed.
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.Utility
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita


#Region "Funzioni x Calcolo Righe COGE"

	''' <summary>
	''' Returns True once every posting is written, or computed when simulating. Any failure is
	''' raised as an exception whose message is an "er_" code; the Catch block logs it and returns
	''' False, so callers must check the result. objFatVen is changed in place: only its total
	''' fields are written, at the end.
	''' </summary>
	Public Function calcDatiCOGEFatVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByRef objFatVen As TestataFatturaVendita, RigheFatturaVendita As ArrayList, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, Simulazione As Boolean) As Boolean
		Try
			' parGF is read later only for its MODCONTABILITA entry, which decides whether a blank
			' tax account may fall back to the CIVAVEN configuration value.
			Dim parGF As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)	'	parametri gestione fatture
			Dim parCoge As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)	'	parametri Contabilita

			Dim objFA As New FunzioniAnagrafiche(Login)
			' recupera assoggettamento fiscale
			Dim Assoggettamenti As SortedList = objFA.RecuperaHashAssoggettamentoFiscale(DBdataRead)

			' Deleting first makes a rerun replace the invoice's postings rather than add a second
			' set; if the delete fails, nothing is inserted.
			If Not Simulazione Then
				'cancello tutte le registrazioni di contabilità con la chiave passata
				If Not calcDatiCOGEFatVen_DeleteDati(DBdata, DBdataTran, objFatVen.Chiave) Then
					Throw New Exception("er_calcDatiCOGEFatVen_DeleteDati_" & objFatVen.Chiave)
				End If
			End If

			Dim Ass As New FunzioniAnagrafiche.AssoggettamentoFiscale
			Dim AssContoOmaggioStorno As New FunzioniAnagrafiche.AssoggettamentoFiscale
			Dim arrCont As New Hashtable
			Dim arrContVA As New Hashtable
			Dim arrContImp As New Hashtable
			Dim arrContImpVA As New Hashtable
			Dim arrContSconto As New Hashtable
			Dim arrContScontoVA As New Hashtable

			Dim ContoSottoConto As String = ""
			Dim vaScontoPagImp As Decimal = 0
			Dim vaScontoPagImpVa As Decimal = 0
			'SERVIZI PER WEB
			Dim ObjPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
			Dim objElem As New FunzioniElementi(Login)
			Dim anaDest As FunzioniElementi.AnagraficaElementi
			Dim objNazione As FunzioniAnagrafiche.Nazione
			Dim localeEstero As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno

			'Prelevo il destinatario
			anaDest = objElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, objFatVen.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
			' A blank code means the recipient record could not be loaded, so no account can be
			' posted.
			If If(anaDest.Codice, "").Trim = "" Then
				Throw New Exception("er_PrelevaAnagraficaElementi_" & objFatVen.IntestatarioOriginale)
			End If

			'recupero l'oggetto nazione
			If Login.NazioneAzienda = "" Then Throw New Exception("IMPOSTA login.NAZIONE!")
			' A nation code that is not greater than zero is treated as "not found".
			objNazione = objFA.RecuperaNazione(DBdataRead, anaDest.Nazione)
			If Not objNazione.Codice > 0 Then
				Throw New Exception("er_RecuperaNazione_" & anaDest.Nazione)
			End If

			' The recipient's nation is compared with the company nation: an equal code gives
			' Locale, otherwise the UE flag chooses Cee or ExtraCee. This value selects the
			' default accounts returned by both RecuperaContiContDef calls.
			If If(CStr(anaDest.Nazione), "").Trim = Login.NazioneAzienda Then
				localeEstero = FunzioniAnagrafiche.LocaEst.Locale
			Else
				If objNazione.UE Then
					localeEstero = FunzioniAnagrafiche.LocaEst.Cee
				Else
					localeEstero = FunzioniAnagrafiche.LocaEst.ExtraCee
				End If
			End If

			'****cerco la configurazione conto iva x sconto pagamento
			Dim CodIvaScpag As String = ""
			' The discount tax code is needed only for the "totale" discount type. Reading it
			' before any amounts are gathered makes a missing configuration fail early.
			If objFatVen.ScontoPagamento > 0 AndAlso objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.totale Then
				CodIvaScpag = ObjPegasoWeb.RecuperaValoreDefConfConta(DBdataRead, "CIVASCPAG")
				If If(CodIvaScpag, "").Trim = "" Then
					Throw New Exception("er_NOCodIVaSCPag")
				End If
			End If
			'****FINE - cerco la configurazione conto iva x sconto pagamento

			Dim ObjcontoDefault As FunzioniPegasoWeb.ContiContDefault = ObjPegasoWeb.RecuperaContiContDef(DBdataRead, FunzioniAnagrafiche.TipoCausale.Vendita, TipoRigaCicloAttivo.Contabilita, localeEstero, True, False, objFatVen.Causale)

			Dim IvaStorno As String = ""
			Dim ContoStorno As String = ""
			Dim importoOmaggi As Decimal = 0

			Dim vaTOT As Decimal = 0
			Dim vaTOTIVA As Decimal = 0
			Dim vaTOTImp As Decimal = 0
			Dim vaTOTIMPIVA As Decimal = 0

			' One pass over the lines fills all six hashtables and the running totals, which the
			' later loops read. Each base-currency table is always updated together with its VA
			' partner, under the same key.
			For Each Riga As RigaFattura In RigheFatturaVendita

				If Riga.TipoRiga = TipoRigaCicloAttivo.Link_Contabilita_Documenti Then
					'Se è una riga di contabilità la scarto vi viene assegnato un conto diverso
					Continue For
				End If
				IvaStorno = ""

				' Each line's tax code must be present in the tax-treatment table, otherwise the
				' whole calculation fails.
				If Assoggettamenti.ContainsKey(Riga.CodiceIva) Then
					Ass = Assoggettamenti.Item(Riga.CodiceIva)
				Else
					Throw New Exception("er_AssoggettamentoFiscale_" & Riga.CodiceIva)
				End If
				ContoSottoConto = Riga.ContoProdotto

				vaTOT = 0
				vaTOTIVA = 0
				' With the per-line ("righe") discount, both amounts are rounded separately and
				' then subtracted. Example: VaTot 100.005 becomes 100.01 and VaScontoPag 2.004
				' becomes 2.00, so vaTOT is 98.01.
				If objFatVen.ScontoPagamento > 0 AndAlso objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.righe Then
					vaTOT = Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero) - Math.Round(Riga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
					vaTOTIVA = Math.Round(Riga.VaTotVa, 2, MidpointRounding.AwayFromZero) - Math.Round(Riga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
				Else
					vaTOT = Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
					vaTOTIVA = Math.Round(Riga.VaTotVa, 2, MidpointRounding.AwayFromZero)
				End If


				' The revenue key is "account-taxcode", which makes two dash-separated parts;
				' offset keys have three. The loop at 257 tells them apart by counting the parts,
				' so account and tax codes are assumed to contain no dash.
				If arrCont.ContainsKey(ContoSottoConto & "-" & Ass.Codice) Then
					arrCont(ContoSottoConto & "-" & Ass.Codice) += vaTOT
					arrContVA(ContoSottoConto & "-" & Ass.Codice) += vaTOTIVA
				Else
					arrCont.Add(ContoSottoConto & "-" & Ass.Codice, vaTOT)
					arrContVA.Add(ContoSottoConto & "-" & Ass.Codice, vaTOTIVA)
				End If

				'************calcolo dati eventuale omaggio
				' SE INVERTI C'è L'IMPOSTA NON DEVO INVERTIRE ANCHE GLI OMAGGI
				If Not ObjCausale.InvertiImportoImposta Then

					'Scpag x imponibile
					If objFatVen.ScontoPagamento > 0 AndAlso objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.imponibile Then
						' Per-tax-code discount amounts are collected only for the "imponibile"
						' type; they feed the per-tax-code discount rows written later.
						If arrContSconto.ContainsKey(Ass.Codice) Then
							arrContSconto(Ass.Codice) += Math.Round(Riga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
							arrContScontoVA(Ass.Codice) += Math.Round(Riga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
						Else
							arrContSconto.Add(Ass.Codice, Math.Round(Riga.VaScontoPag, 2, MidpointRounding.AwayFromZero))
							arrContScontoVA.Add(Ass.Codice, Math.Round(Riga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero))
						End If
					End If

					' The offset tax code comes from the line's own CodXStornoOmaggio when that is
					' set. Otherwise the code named by CodXOmaggio is looked up and its
					' CodXStornoOmaggio is used. If both give a blank code, the calculation fails.
					If Riga.Omaggio Then
						'recupero la codva del conto omaggio
						If If(Ass.CodXStornoOmaggio, "").Trim <> "" Then
							IvaStorno = If(Ass.CodXStornoOmaggio, "").Trim
						Else
							'Verifico se sul codva della riga è specificato un cod iva di storno
							If If(Ass.CodXOmaggio, "").Trim <> "" Then
								' recupera assoggettamento fiscale x storno omaggio
								If Assoggettamenti.ContainsKey(Ass.CodXOmaggio) Then
									AssContoOmaggioStorno = Assoggettamenti.Item(Ass.CodXOmaggio)
								Else
									Throw New Exception("er_AssoggettamentoFiscale_" & Ass.CodXOmaggio)
								End If
								IvaStorno = If(AssContoOmaggioStorno.CodXStornoOmaggio, "").Trim
							End If
						End If
						If If(IvaStorno, "").Trim = "" Then
							Throw New Exception("er_IvaStorOmaggio_" & Riga.Chiave)
						End If
						'recupero il conto sul quale effettuare lo storno 
						'prima verifico se c'è qualcosa nell'oggetto conti default e poi recupero il conto proveniente dalla riga
						If If(ObjcontoDefault.ContoStandard, "").Trim <> "" Then
							ContoStorno = If(ObjcontoDefault.ContoStandard, "").Trim
						Else
							ContoStorno = ContoSottoConto
						End If
						If ContoStorno = "" Then
							Throw New Exception("er_ObjContoOmaggio_Riga_" & Riga.Chiave)
						End If
						' The free line stays in the revenue entry above, and this entry adds the
						' same amount negated. Example: a free line of 50.00 adds +50.00 under
						' "C-22" and −50.00 under "OMAG-C-X", so the two cancel.
						If arrCont.ContainsKey("OMAG" & "-" & ContoStorno & "-" & IvaStorno) Then
							arrCont("OMAG" & "-" & ContoStorno & "-" & IvaStorno) += vaTOT * -1
							arrContVA("OMAG" & "-" & ContoStorno & "-" & IvaStorno) += vaTOTIVA * -1
						Else
							arrCont.Add("OMAG" & "-" & ContoStorno & "-" & IvaStorno, vaTOT * -1)
							arrContVA.Add("OMAG" & "-" & ContoStorno & "-" & IvaStorno, vaTOTIVA * -1)
						End If
					End If

					' These start at zero for every line, so types other than "totale" and
					' "imponibile" subtract nothing in the tax-base step below.
					Dim vaTotIvaScontoPag As Decimal = 0
					Dim vaTotIvaScontoPag_VA As Decimal = 0
					'********CALCOLO di sconto pagamento IMPONIBILE
					If objFatVen.ScontoPagamento > 0 AndAlso (objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.totale OrElse objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.imponibile) Then
						vaTotIvaScontoPag = Math.Round(Riga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
						vaScontoPagImp += vaTotIvaScontoPag
						vaTotIvaScontoPag_VA = Math.Round(Riga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
						vaScontoPagImpVa += vaTotIvaScontoPag_VA
					End If
					'********CALCOLO di sconto pagamento
					If objFatVen.tipoScontoPag <> FunzioniModalitaPagamento.tipoScontoPag.totale Then
						If arrContImp.ContainsKey(Ass.Codice) Then
							arrContImp(Ass.Codice) += (vaTOT - vaTotIvaScontoPag)
							arrContImpVA(Ass.Codice) += (vaTOTIVA - vaTotIvaScontoPag_VA)
						Else
							arrContImp.Add(Ass.Codice, (vaTOT - vaTotIvaScontoPag))
							arrContImpVA.Add(Ass.Codice, (vaTOTIVA - vaTotIvaScontoPag_VA))
						End If
						' The offset for a free line is stored under "OMAG-" plus the offset tax
						' code. The tax loop then taxes it negatively at that code's rate.
						If Riga.Omaggio Then
							If arrContImp.ContainsKey("OMAG" & "-" & IvaStorno) Then
								arrContImp("OMAG" & "-" & IvaStorno) += (vaTOT - vaTotIvaScontoPag) * -1
								arrContImpVA("OMAG" & "-" & IvaStorno) += (vaTOTIVA - vaTotIvaScontoPag_VA) * -1
							Else
								arrContImp.Add("OMAG" & "-" & IvaStorno, (vaTOT - vaTotIvaScontoPag) * -1)
								arrContImpVA.Add("OMAG" & "-" & IvaStorno, (vaTOTIVA - vaTotIvaScontoPag_VA) * -1)
							End If
						End If
					Else
						' With a "totale" discount, the tax base is the full line amount, before
						' any discount.
						If arrContImp.ContainsKey(Ass.Codice) Then
							arrContImp(Ass.Codice) += vaTOT
							arrContImpVA(Ass.Codice) += vaTOTIVA
						Else
							arrContImp.Add(Ass.Codice, vaTOT)
							arrContImpVA.Add(Ass.Codice, vaTOTIVA)
						End If
						If Riga.Omaggio Then
							If arrContImp.ContainsKey("OMAG" & "-" & IvaStorno) Then
								arrContImp("OMAG" & "-" & IvaStorno) += vaTOT * -1
								arrContImpVA("OMAG" & "-" & IvaStorno) += vaTOTIVA * -1
							Else
								arrContImp.Add("OMAG" & "-" & IvaStorno, vaTOT * -1)
								arrContImpVA.Add("OMAG" & "-" & IvaStorno, vaTOTIVA * -1)
							End If
						End If
					End If
				End If
				'**********END fine omaggio

				If ObjCausale.InvertiImportoImposta Then
					' Under an inverting causale, the discount and free-gift handling above is
					' skipped. Each line only adds its full amount to its tax code, and vaTOTImp
					' stays at zero.
					If arrContImp.ContainsKey(Ass.Codice) Then
						arrContImp(Ass.Codice) += vaTOT
						arrContImpVA(Ass.Codice) += vaTOTIVA
					Else
						arrContImp.Add(Ass.Codice, vaTOT)
						arrContImpVA.Add(Ass.Codice, vaTOTIVA)
					End If
				ElseIf Not Riga.Omaggio Then
					' vaTOTImp sums the rounded line amount of non-free lines. Only the
					' per-line payment discount is deducted here.
					vaTOTImp += vaTOT
					vaTOTIMPIVA += vaTOTIVA
				Else 'se è una riga omaggio ...x merce ultramare VA totali nella contabilità--post_fattura
					' Free lines are left out of vaTOTImp; only their VA amount is collected, as
					' the header's free-gift total.
					importoOmaggi += Math.Round(Riga.VaTotVa, 2, MidpointRounding.AwayFromZero)
				End If
			Next


			Dim IvaRiga As String = ""
			Dim contoRiga As String = ""
			Dim imponibileRiga As Decimal = 0
			Dim importoIvaeffRiga As Decimal = 0
			Dim ivaSplitPayment As Decimal = 0
			Dim ivaSplitPaymentValAzienda As Decimal = 0
			Dim esigibilitàIVA As Boolean = False
			Dim importoIvaeffRigaDovuta As Decimal = 0.0
			Dim importoIvaeffRigaValAziendaDovuta As Decimal = 0.0
			Dim TotImponibile As Decimal = 0
			Dim TotImponibileVaAzi As Decimal = 0

			' Writes one revenue row per account and tax-code pair. An inverting causale moves
			' each amount into the tax fields and sets the taxable fields to zero.
			For Each objRiga As DictionaryEntry In arrCont
				' IvaRiga receives the account part and contoRiga the tax-code part. For OMAG keys
				' the first part is skipped and esigibilitàIVA is set to True to mark the row as
				' an offset.
				If objRiga.Key.ToString.Split("-").Length > 2 Then
					IvaRiga = objRiga.Key.ToString.Split("-")(1)
					contoRiga = objRiga.Key.ToString.Split("-")(2)
					esigibilitàIVA = True
				Else
					IvaRiga = objRiga.Key.ToString.Split("-")(0)
					contoRiga = objRiga.Key.ToString.Split("-")(1)
					esigibilitàIVA = False
				End If
				imponibileRiga = objRiga.Value
				importoIvaeffRiga = arrContVA(objRiga.Key)
				If ObjCausale.InvertiImportoImposta Then
					importoIvaeffRigaDovuta = imponibileRiga
					importoIvaeffRigaValAziendaDovuta = importoIvaeffRiga
					imponibileRiga = 0
					importoIvaeffRiga = 0
				End If

				TotImponibile += imponibileRiga
				TotImponibileVaAzi += importoIvaeffRiga

				' Because contoRiga holds a tax code, Ass is reloaded here and its rate applies to
				' the pair.
				If Assoggettamenti.ContainsKey(contoRiga) Then
					Ass = Assoggettamenti.Item(contoRiga)
				Else
					Throw New Exception("er_AssoggettamentoFiscale_" & contoRiga)
				End If
				If Not ObjCausale.InvertiImportoImposta Then
					If Ass.ReverseCharge OrElse Ass.NoIva Then
						importoIvaeffRigaDovuta = 0
						importoIvaeffRigaValAziendaDovuta = 0
					Else
						' Example: a base of 98.01 at a 22% rate gives 21.5622, which rounds to
						' 21.56. Reverse-charge and no-VAT codes owe zero.
						importoIvaeffRigaDovuta = Math.Round(imponibileRiga / 100 * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
						importoIvaeffRigaValAziendaDovuta = Math.Round(importoIvaeffRiga / 100 * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
					End If
				End If

				ivaSplitPayment = 0
				ivaSplitPaymentValAzienda = 0

				'calcolo split payment
				If Ass.SplitPayment > 0 Then
					' The split-payment share is a percentage of the tax and is not rounded. With
					' a tax of 21.56 and SplitPayment 100, the share is 21.56 and the tax owed
					' becomes 0.
					ivaSplitPayment = ((importoIvaeffRigaDovuta / 100) * Ass.SplitPayment)
					ivaSplitPaymentValAzienda = ((importoIvaeffRigaValAziendaDovuta / 100) * Ass.SplitPayment)
				End If
				importoIvaeffRigaDovuta = importoIvaeffRigaDovuta - ivaSplitPayment
				importoIvaeffRigaValAziendaDovuta = importoIvaeffRigaValAziendaDovuta - ivaSplitPaymentValAzienda


				' The insert helper returns a count, and zero or less is treated as a failure. The
				' revenue row receives the tax net of its split-payment share.
				If Not Simulazione Then
					'inserisco i dati in cogedit - contabilità
					If calcDatiCOGEFatVen_insertDati(DBdata, DBdataTran, objFatVen.Chiave, "", IvaRiga, imponibileRiga, importoIvaeffRigaDovuta, contoRiga, Ass.ContoStandardVendite, esigibilitàIVA, False, importoIvaeffRiga, importoIvaeffRigaValAziendaDovuta) <= 0 Then
						Throw New Exception("er_calcDatiCOGEFatVen_Dati_CONTR_" & objFatVen.Chiave)
					End If
				End If
			Next


			Dim TotImposte As Decimal = 0
			Dim TotImpDestImpoStor As Decimal = 0
			Dim TotImposteValAzi As Decimal = 0
			Dim TotImpDestOmaggioImpoStor As Decimal = 0
			Dim contoContro As String = ""
			' Writes one tax row per tax code from arrContImp, and adds the tax and split-payment
			' totals that the customer row and the header use.
			For Each objRiga As DictionaryEntry In arrContImp		'imponibile
				esigibilitàIVA = False
				contoRiga = objRiga.Key
				' The "OMAG-" prefix is removed so the tax code can be looked up; the row is
				' flagged through esigibilitàIVA.
				If If(contoRiga, "").Trim.StartsWith("OMAG-") Then
					contoRiga = If(contoRiga, "").Trim.Replace("OMAG-", "")
					esigibilitàIVA = True
				End If
				imponibileRiga = objRiga.Value
				importoIvaeffRiga = arrContImpVA(objRiga.Key)
				If ObjCausale.InvertiImportoImposta Then
					importoIvaeffRigaDovuta = imponibileRiga
					importoIvaeffRigaValAziendaDovuta = importoIvaeffRiga
					imponibileRiga = 0
					importoIvaeffRiga = 0
				End If
				If Assoggettamenti.ContainsKey(contoRiga) Then
					Ass = Assoggettamenti.Item(contoRiga)
				Else
					Throw New Exception("er_AssoggettamentoFiscale_" & contoRiga)
				End If
				If Not ObjCausale.InvertiImportoImposta Then
					If Ass.ReverseCharge OrElse Ass.NoIva Then
						importoIvaeffRigaDovuta = 0
						importoIvaeffRigaValAziendaDovuta = 0
					Else
						importoIvaeffRigaDovuta = Math.Round((imponibileRiga / 100) * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
						importoIvaeffRigaValAziendaDovuta = Math.Round((importoIvaeffRiga / 100) * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
					End If
				End If

				ivaSplitPayment = 0
				ivaSplitPaymentValAzienda = 0

				'calcolo split payment
				If Ass.SplitPayment > 0 Then
					ivaSplitPayment = ((importoIvaeffRigaDovuta / 100) * Ass.SplitPayment)
					ivaSplitPaymentValAzienda = ((importoIvaeffRigaValAziendaDovuta / 100) * Ass.SplitPayment)
				End If
				importoIvaeffRigaDovuta = importoIvaeffRigaDovuta - ivaSplitPayment
				importoIvaeffRigaValAziendaDovuta = importoIvaeffRigaValAziendaDovuta - ivaSplitPaymentValAzienda

				' The net tax owed and the split-payment share are kept in separate totals. The
				' customer amount adds only the net tax, and the "totale" discount subtracts the
				' share from its base.
				TotImpDestImpoStor += ivaSplitPayment
				TotImposte += importoIvaeffRigaDovuta
				TotImpDestOmaggioImpoStor += ivaSplitPaymentValAzienda
				TotImposteValAzi += importoIvaeffRigaValAziendaDovuta

				' MODIFICA IMPOSTAZIONE IVA
				contoContro = Ass.ContoStandardVendite
				If contoContro.Trim = "" Then
					'Verifico il metodo get della funzione per vedere se e un passaggio tramite Web o File,Intranet
					If parGF.ContainsKey("MODCONTABILITA") AndAlso If(parGF.Item("MODCONTABILITA"), "").Trim = "PEGASOWEB" Then
						' conto controbattuta per forza PAV
						contoContro = ObjPegasoWeb.RecuperaValoreDefConfConta(DBdataRead, "CIVAVEN")
						If If(contoContro, "").Trim = "" Then Throw New Exception("er_NOContoIvaVendite")
					End If
				End If

				If Not Simulazione Then
					' The row receives the full tax (owed plus split share) even though the totals
					' keep the two parts apart.
					If calcDatiCOGEFatVen_insertDatiImp(DBdata, DBdataTran, objFatVen.Chiave, "", IvaRiga, imponibileRiga, importoIvaeffRigaDovuta + ivaSplitPayment, contoRiga, contoContro, esigibilitàIVA, False, importoIvaeffRiga, importoIvaeffRigaValAziendaDovuta + ivaSplitPaymentValAzienda) <= 0 Then
						Throw New Exception("er_calcDatiCOGEFatVen_insertDatiImp_" & objFatVen.Chiave)
					End If
				End If
			Next

			' The split shares were added unrounded, so the totals are rounded once here, before
			' they enter the discount base and the customer amount.
			TotImposte = Math.Round(TotImposte, 2, MidpointRounding.AwayFromZero)
			TotImposteValAzi = Math.Round(TotImposteValAzi, 2, MidpointRounding.AwayFromZero)

			If Not ObjCausale.InvertiImportoImposta Then
				'Sconto Pagamento CASO B
				If objFatVen.ScontoPagamento > 0 AndAlso (objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.imponibile OrElse objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.totale) Then
					'CONTO CONTABILE DI RIGA e non Omaggio x sconto pag x imponibile x fatt immediate
					Dim ContoInfo As FunzioniPegasoWeb.ContiContDefault = ObjPegasoWeb.RecuperaContiContDef(DBdataRead, FunzioniAnagrafiche.TipoCausale.Vendita, TipoRigaCicloAttivo.Contabilita, localeEstero, False, True, objFatVen.Causale)
					' This second default-account lookup, with the two flags swapped, supplies the
					' discount account. A negative Ciclo or a blank account stops the posting.
					If ContoInfo.Ciclo < 0 OrElse If(ContoInfo.ContoStandard, "").Trim = "" Then Throw New Exception("er_ObjContoSconto")
					Dim Condizioni3 As String = ""

					Dim CondImponibile As Decimal = 0
					Dim CondImponibileVA As Decimal = 0
					Dim CondIvaRifEc As Decimal = 0
					Dim CondIva As Decimal = 0
					Dim CondImpostaScontoScPagImpoSplitPay As Decimal = 0
					Dim CondImposta_VASplitPayment As Decimal = 0

					If objFatVen.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.totale Then
						' The "totale" discount is taken on the gross amount less the split share,
						' and it replaces the per-line sum collected in the first loop. Example:
						' 1000 + 220 − 0 at 2% gives 24.40.
						vaScontoPagImp = ((vaTOTImp + TotImposte - TotImpDestImpoStor) * objFatVen.ScontoPagamento) / 100
						vaScontoPagImpVa = ((vaTOTIMPIVA + TotImposteValAzi - TotImpDestOmaggioImpoStor) * objFatVen.ScontoPagamento) / 100

						CondImponibile = vaScontoPagImp
						CondImponibileVA = vaScontoPagImpVa

						'****cerco la configurazione conto iva x sconto pagamento
						If Assoggettamenti.ContainsKey(CodIvaScpag) Then
							Ass = Assoggettamenti.Item(CodIvaScpag)
						Else
							Throw New Exception("er_AssoggettamentoFiscale_" & CodIvaScpag)
						End If
						'****FINE - cerco la configurazione conto iva x sconto pagamento

						If Ass.ReverseCharge OrElse Ass.NoIva Then
							CondIvaRifEc = 0
							CondIva = 0
						Else
							' The discount row gets its own tax at the rate of the CIVASCPAG tax
							' code, minus any split-payment share.
							CondIvaRifEc = Math.Round((CondImponibile / 100) * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
							CondIva = Math.Round((CondImponibileVA / 100) * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
						End If

						' gestione split payment
						If Ass.SplitPayment > 0 Then
							CondImpostaScontoScPagImpoSplitPay = ((CondIvaRifEc / 100) * Ass.SplitPayment)
							CondImposta_VASplitPayment = ((CondIva / 100) * Ass.SplitPayment)
						Else
							CondImpostaScontoScPagImpoSplitPay = 0
							CondImposta_VASplitPayment = 0
						End If

						CondIvaRifEc = CondIvaRifEc - CondImpostaScontoScPagImpoSplitPay
						CondIva = CondIva - CondImposta_VASplitPayment
						'***MODIFICA IMPOSTAZIONE IVA
						Condizioni3 = Ass.ContoStandardVendite
						If Condizioni3.Trim = "" Then
							'Verifico il metodo get della funzione per vedere se e un passaggio tramite Web o File,Intranet
							If parGF.ContainsKey("MODCONTABILITA") AndAlso If(parGF.Item("MODCONTABILITA"), "").Trim = "PEGASOWEB" Then
								Condizioni3 = ObjPegasoWeb.RecuperaValoreDefConfConta(DBdataRead, "CIVAVEN")
								If If(Condizioni3, "").Trim = "" Then Throw New Exception("er_NOContoIvaVendite")
							End If
						End If

						' Rows whose amounts are both zero are not written.
						If CondImponibile <> 0 OrElse CondImponibileVA <> 0 Then 'Aggiunto per Caso B - no righe prive di importi
							If Not Simulazione Then
								' Amounts are negated so that the discount row reduces revenue and
								' tax. The account comes from ContoInfo, and the tax code is the
								' one configured as CIVASCPAG.
								If calcDatiCOGEFatVen_insertDati(DBdata, DBdataTran, objFatVen.Chiave, "", ContoInfo.ContoStandard, CondImponibile * -1, (CondIvaRifEc * -1), Ass.Codice, Condizioni3, False, True, CondImponibileVA * -1, (CondIva * -1)) <= 0 Then
									Throw New Exception("er_calcDatiCOGEFatVen_Dati_SCPAG_" & objFatVen.Chiave)
								End If
							End If
						End If

						'****************************************FINE CASO B
					Else


						'CASO A CONTO CONTABILE DI RIGA e non Omaggio x sconto pag x imponibile x fatt immediate
						'Sconto Pagamento
						If arrContSconto IsNot Nothing AndAlso arrContSconto.Count > 0 Then		 'caso A creo le righe di storno x riporto valore positivo
							' Case A writes one negated discount row per tax code, taxed at that
							' code's own rate. The tables were filled only for the "imponibile"
							' type.
							Dim objCont As DictionaryEntry
							For Each objCont In arrContSconto
								'CONTO CONTABILE DI RIGA
								CondImponibile = 0
								CondImponibileVA = 0
								CondIvaRifEc = 0
								CondIva = 0
								CondImpostaScontoScPagImpoSplitPay = 0
								CondImposta_VASplitPayment = 0

								'Ctrl. se è coperto in anagrafica assogetto Fiscale ... sennò ERROR!!!!!
								If Assoggettamenti.ContainsKey(objCont.Key) Then
									Ass = Assoggettamenti.Item(objCont.Key)
								Else
									Throw New Exception("er_AssoggettamentoFiscale_" & objCont.Key)
								End If
								'***MODIFICA IMPOSTAZIONE IVA
								Condizioni3 = Ass.ContoStandardVendite
								If Condizioni3.Trim = "" Then
									'Verifico il metodo get della funzione per vedere se e un passaggio tramite Web o File,Intranet
									If parGF.ContainsKey("MODCONTABILITA") AndAlso If(parGF.Item("MODCONTABILITA"), "").Trim = "PEGASOWEB" Then
										' conto controbattuta peer forza PAV
										Condizioni3 = ObjPegasoWeb.RecuperaValoreDefConfConta(DBdataRead, "CIVAVEN")
										If If(Condizioni3, "").Trim = "" Then Throw New Exception("er_NOContoIvaVendite")
									End If
								End If

								CondImponibile = objCont.Value
								' Both discount tables receive the same keys in the first loop, so
								' the zero fallback covers only a key missing from the VA table.
								If arrContScontoVA.ContainsKey(objCont.Key) Then
									CondImponibileVA = arrContScontoVA(objCont.Key)
								Else
									CondImponibileVA = 0
								End If

								If Ass.ReverseCharge OrElse Ass.NoIva Then
									CondIvaRifEc = 0
									CondIva = 0
								Else
									CondIvaRifEc = Math.Round((CondImponibile / 100) * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
									CondIva = Math.Round((CondImponibileVA / 100) * Ass.Aliquota, 2, MidpointRounding.AwayFromZero)
								End If

								' gestione split payment
								If Ass.SplitPayment > 0 Then
									CondImpostaScontoScPagImpoSplitPay = ((CondIvaRifEc / 100) * Ass.SplitPayment)
									CondImposta_VASplitPayment = ((CondIva / 100) * Ass.SplitPayment)
								End If
								CondIvaRifEc = CondIvaRifEc - CondImpostaScontoScPagImpoSplitPay
								CondIva = CondIva - CondImposta_VASplitPayment

								If CondImponibile <> 0 OrElse CondImponibileVA <> 0 Then 'Aggiunto per Caso B - no righe prive di importi

									If Not Simulazione Then
										' Unlike case B, the tax code passed is the table key
										' itself.
										If calcDatiCOGEFatVen_insertDati(DBdata, DBdataTran, objFatVen.Chiave, "", ContoInfo.ContoStandard, CondImponibile * -1, (CondIvaRifEc * -1), objCont.Key, Condizioni3, False, True, CondImponibileVA * -1, (CondIva * -1)) <= 0 Then
											Throw New Exception("er_calcDatiCOGEFatVen_Dati_SCPAG_" & objFatVen.Chiave)
										End If
									End If
								End If
							Next

						End If
						'******************************** FINE CASO A
					End If
				End If
			End If

			'CONTO CLIENTE
			If Not Simulazione Then
				' The customer amount is the taxable total plus net tax, minus the discount.
				' Example: 1000 + 220 − 24.40 = 1195.60. Under an inverting causale, vaTOTImp and
				' the discount are zero, so the amount comes only from TotImposte.
				If calcDatiCOGEFatVen_insertDati(DBdata, DBdataTran, objFatVen.Chiave, objFatVen.ContoCliente, "", (vaTOTImp + TotImposte) - vaScontoPagImp, 0, "", "", False, False, (vaTOTIMPIVA + TotImposteValAzi) - vaScontoPagImpVa, 0) <= 0 Then
					Throw New Exception("er_calcDatiCOGEFatVen_Dati_TESTATA_" & objFatVen.Chiave)
				End If
			End If
			' These are written in simulation too, which is how a simulated run returns its
			' figures. Totale excludes tax and free lines.
			objFatVen.TotaleImposte = TotImposte
			objFatVen.TotaleImpSplit = TotImpDestImpoStor
			objFatVen.Totale = vaTOTImp
			objFatVen.TotaleValAzienda = vaTOTIMPIVA
			objFatVen.TotaleOmaggi = importoOmaggi
			objFatVen.vaScontoPag = vaScontoPagImp
			Return True
		Catch ex As Exception
			' Every "er_" exception thrown above ends here and is reported to the caller only as
			' False.
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

#End Region

End Class
