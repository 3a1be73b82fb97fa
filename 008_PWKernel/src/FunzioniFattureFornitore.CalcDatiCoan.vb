' Builds the analytic-accounting (COAN) rows for a supplier invoice inside the caller's
' transaction. calcDatiCOANFatFor first deletes the invoice's existing rows. It then groups the
' invoice lines and any reversed advance-invoice lines by account, cost centre, cost item and
' competence date, and adds the non-deductible share of VAT to each group. Each group becomes one
' detail row through calcDatiCOANFatFor_insertDati. A final header row carries the grand total
' against the supplier's standard account, which is created or filled in on the supplier's
' financial parameters when missing.
Imports System.Math

Partial Public Class FunzioniFattureFornitore


	''' <summary>
	''' Calcola i totali di COAN
	''' </summary>
	Public Function calcDatiCOANFatFor(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByRef objFatFor As TestataFatturaFornitore, RigheFatturaFornitore As ArrayList, RigheFatturaAccontoStornate As ArrayList) As Boolean
		' Every failure below is raised as an exception so that it reaches the single Catch, which
		' logs it and returns False. The transaction is only passed along and is never committed
		' or rolled back here, so the caller must undo the work when False comes back.
		Try
			Dim objFunzPW As New FunzioniPegasoWeb(Me.Login)
			Dim objElem As New FunzioniElementi(Me.Login)
			Dim objFunzAnag As New FunzioniAnagrafiche(Me.Login)

			'Elementi
			Dim ContabilitaAnalitica As Boolean = False
			' The flag is parsed only when the parameter exists and is not blank; text that
			' Boolean.Parse does not accept throws and makes the whole method return False.
			If Me.Login.ParametriAziendali.ContainsKey("CONTABILITAANALITICA") AndAlso (Me.Login.ParametriAziendali("CONTABILITAANALITICA") & "").trim <> "" Then
				If Boolean.Parse(Me.Login.ParametriAziendali("CONTABILITAANALITICA")) Then
					ContabilitaAnalitica = Boolean.Parse(Me.Login.ParametriAziendali("CONTABILITAANALITICA"))
				End If
			End If


			' Existing COAN rows for this invoice are removed first, so running the calculation
			' again replaces the previous result instead of adding to it.
			If Not calcDatiCOANFatFor_DeleteDati(DBdata, DBdataTran, objFatFor.Chiave) Then
				Throw New Exception("er_calcDatiCOANFatFor_DeleteDati_" & objFatFor.Chiave)
			End If

			' VAT treatment table keyed by VAT code, read through the separate read connection;
			' each line looks up its code here to get the rate, the non-deductible percentage and
			' the reverse-charge and no-VAT flags.
			Dim HashAssogiva As SortedList = objFunzAnag.RecuperaHashAssoggettamentoFiscale(DBDataRead)
			Dim AssogivaRiga As New FunzioniAnagrafiche.AssoggettamentoFiscale

			'Hash per la riga.. solo IMPONIBILE e IVA
			Dim hashRighe As New Hashtable
			' hashRighe and hashRigheVa share the same keys and are always updated together: the
			' first holds amounts from VaTot or ValoreAssoluto, the second from the matching VA
			' fields.
			Dim hashRigheVa As New Hashtable
			Dim ContoStandardRiga As String = ""
			Dim CentroDiCostoRiga As String = ""
			Dim VoceDiCostoRiga As String = ""
			Dim DataCompetenzaRigaFat As Integer = 0
			Dim ImportoImp As Decimal = 0


			Dim ImportoImpVA As Decimal = 0

			'Solo Indetraibile
			Dim ImportoIndtrZCC As Decimal = 0
			Dim ImportoIndtrVA As Decimal = 0

			' Separate tables for reversed advance lines, holding negative amounts; they are kept
			' apart from hashRighe so they produce their own detail rows and their own totals.
			Dim hashRigheZCC = New Hashtable
			Dim hashRigheVaZCC = New Hashtable

			' The supplier record supplies the fallback header account, the financial attributes
			' and the nation; a blank code means it was not found.
			Dim AnagrafiecaElem = objElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, objFatFor.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
			If (AnagrafiecaElem.Codice & "").Trim = "" Then
				Throw New Exception("er_PrelevaAnagraficaElementi_" & objFatFor.CodiceElemento)
			End If
			' The nation is fetched only to check that it exists; a code of zero or less stops the
			' calculation.
			Dim objNazione = objFunzAnag.RecuperaNazione(DBDataRead, (AnagrafiecaElem.Nazione & "").Trim)
			If objNazione.Codice <= 0 Then
				Throw New Exception("er_RecuperaNazione_" & AnagrafiecaElem.Nazione)
			End If

			'ciclo le righe
			For Each Rigafattura In RigheFatturaFornitore

				ContoStandardRiga = ""
				CentroDiCostoRiga = ""
				VoceDiCostoRiga = ""
				DataCompetenzaRigaFat = 0


				' Descriptive lines carry no amounts and are left out entirely.
				If Rigafattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
					ContoStandardRiga = (Rigafattura.ContoStandard & "").Trim
					CentroDiCostoRiga = (Rigafattura.CentroDiCosto & "").Trim
					VoceDiCostoRiga = (Rigafattura.VoceDiCosto & "").Trim

					' On an advance invoice every line is dated with the invoice date and valued
					' at its absolute value; on other invoices the line's own competence date and
					' its total VaTot are used.
					If objFatFor.TipoFattura = FunzioniFattureFornitore.TipoFatturaFornitore.FatturaAcconto Then
						DataCompetenzaRigaFat = objFatFor.Data
					Else
						DataCompetenzaRigaFat = Rigafattura.DataCompetenzaRiga
					End If

					If objFatFor.TipoFattura = FunzioniFattureFornitore.TipoFatturaFornitore.FatturaAcconto Then
						ImportoImp = Math.Round(Rigafattura.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
						ImportoImpVA = Math.Round(Rigafattura.ValoreAssolutoVA, 2, MidpointRounding.AwayFromZero)
					Else
						ImportoImp = Math.Round(Rigafattura.VaTot, 2, MidpointRounding.AwayFromZero)
						ImportoImpVA = Math.Round(Rigafattura.VaTotVa, 2, MidpointRounding.AwayFromZero)
					End If

					' Lines are grouped under the key account-centre-item-date; for example, two
					' lines with the same account, centre, item and date worth 100.00 and 50.00
					' end up as one entry of 150.00.
					If hashRighe.ContainsKey(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat) Then
						hashRighe((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) += ImportoImp
						hashRigheVa((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) += ImportoImpVA
					Else
						hashRighe.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, ImportoImp)
						hashRigheVa.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, ImportoImpVA)
					End If

					' A line without a VAT code contributes only its taxable amount.
					If Not (Rigafattura.CodiceIva & "").Trim = "" Then
						AssogivaRiga = HashAssogiva((Rigafattura.CodiceIva & "").Trim)
						' A code whose table entry has a blank Codice is treated as unknown and
						' stops the calculation.
						If (AssogivaRiga.Codice & "").Trim = "" Then
							Throw New Exception("er_HashAssogiva_" & (Rigafattura.CodiceIva & "").Trim)
						End If

						'Solo se iva indetraibile
						If AssogivaRiga.PercIndetr > 0 Then

							ImportoIndtrZCC = 0
							ImportoIndtrVA = 0

							' Reverse-charge and no-VAT codes add no VAT, even when a
							' non-deductible percentage is set.
							If AssogivaRiga.ReverseCharge OrElse AssogivaRiga.NoIva Then
								ImportoIndtrZCC = 0
								ImportoIndtrVA = 0
							Else
								' VAT is rounded to cents before the non-deductible share is taken
								' and rounded again. For example, 1000.00 at 22% gives 220.00;
								' with 40% non-deductible, 88.00 is added and the group holds
								' 1088.00.
								ImportoIndtrZCC = Math.Round(((ImportoImp / 100) * AssogivaRiga.Aliquota), 2, MidpointRounding.AwayFromZero)
								ImportoIndtrVA = Math.Round(((ImportoImpVA / 100) * AssogivaRiga.Aliquota), 2, MidpointRounding.AwayFromZero)
							End If

							' The non-deductible VAT goes into the same group as the line's
							' taxable amount, raising the cost booked on that account rather than
							' creating a separate entry.
							If hashRighe.ContainsKey(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat) Then
								hashRighe((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) += Math.Round(((ImportoIndtrZCC * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero)
								hashRigheVa((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) += Math.Round(((ImportoIndtrVA * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero)
							Else
								hashRighe.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, Math.Round(((ImportoIndtrZCC * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero))
								hashRigheVa.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, Math.Round(((ImportoIndtrVA * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero))
							End If

						End If

					End If

				End If
			Next

			'Stornati
			If Not RigheFatturaAccontoStornate Is Nothing AndAlso RigheFatturaAccontoStornate.Count > 0 Then
				Dim RigaFatturaAcconto As New RigaFatturaAcconto
				Dim RigaFatturaAccontoStornata As RigaFatturaAccontoStornata
				For Each RigaFatturaAccontoStornata In RigheFatturaAccontoStornate

					' The original advance line is reloaded to get its VAT code; the account,
					' centre, item and amounts come from the reversed line itself.
					RigaFatturaAcconto = RecuperaRigaFatturaAcconto(DBdata, DBdataTran, RigaFatturaAccontoStornata.ChiaveRigaAcconto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
					If RigaFatturaAcconto.Chiave <= 0 Then
						Throw New Exception("er_RecuperaRigaFatturaAcconto_" & RigaFatturaAccontoStornata.ChiaveRigaAcconto)
					End If

					ContoStandardRiga = ""
					CentroDiCostoRiga = ""
					VoceDiCostoRiga = ""
					DataCompetenzaRigaFat = 0

					If RigaFatturaAccontoStornata.TipoRiga <> FunzioniFattureFornitore.TipoRigaFatturaAcconto.RigaDescrittiva Then
						ContoStandardRiga = (RigaFatturaAccontoStornata.ContoStandard & "").Trim
						CentroDiCostoRiga = (RigaFatturaAccontoStornata.CentroDiCosto & "").Trim
						VoceDiCostoRiga = (RigaFatturaAccontoStornata.VoceDiCosto & "").Trim
						' Reversed amounts are always dated with this invoice's date, whatever the
						' advance line's competence.
						DataCompetenzaRigaFat = objFatFor.Data

						ImportoImp = New Decimal(Math.Round(RigaFatturaAccontoStornata.ValoreAssoluto, 2, MidpointRounding.AwayFromZero))
						ImportoImpVA = Math.Round(RigaFatturaAccontoStornata.ValoreAssolutoVA, 2, MidpointRounding.AwayFromZero)

						' Amounts are subtracted, so a group here is negative. For example, 500.00
						' reversed at 22% with 100% non-deductible gives -500.00 and then -110.00,
						' for -610.00.
						If hashRigheZCC.ContainsKey(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat) Then
							hashRigheZCC((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) -= ImportoImp
							hashRigheVaZCC((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) -= ImportoImpVA
						Else
							hashRigheZCC.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, (-ImportoImp))
							hashRigheVaZCC.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, (-ImportoImpVA))
						End If


						If Not (RigaFatturaAcconto.CodiceIva & "").Trim = "" Then


							AssogivaRiga = HashAssogiva((RigaFatturaAcconto.CodiceIva & "").Trim)
							If (AssogivaRiga.Codice & "").Trim = "" Then
								Throw New Exception("er_HashAssogiva_" & (RigaFatturaAcconto.CodiceIva & "").Trim)
							End If

							'Solo se iva indetraibile
							If AssogivaRiga.PercIndetr > 0 Then

								ImportoIndtrZCC = 0
								ImportoIndtrVA = 0

								If AssogivaRiga.ReverseCharge OrElse AssogivaRiga.NoIva Then
									ImportoIndtrZCC = 0
									ImportoIndtrVA = 0
								Else
									ImportoIndtrZCC = Math.Round(((ImportoImp / 100) * AssogivaRiga.Aliquota), 2, MidpointRounding.AwayFromZero)
									ImportoIndtrVA = Math.Round(((ImportoImpVA / 100) * AssogivaRiga.Aliquota), 2, MidpointRounding.AwayFromZero)
								End If

								If hashRigheZCC.ContainsKey(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat) Then
									hashRigheZCC((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) -= Math.Round(((ImportoIndtrZCC * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero)
									hashRigheVaZCC((ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat)) -= Math.Round(((ImportoIndtrVA * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero)
								Else
									hashRigheZCC.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, -Math.Round(((ImportoIndtrZCC * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero))
									hashRigheVaZCC.Add(ContoStandardRiga.Trim & "-" & CentroDiCostoRiga.Trim & "-" & VoceDiCostoRiga.Trim & "-" & DataCompetenzaRigaFat, -Math.Round(((ImportoIndtrVA * AssogivaRiga.PercIndetr) / 100), 2, MidpointRounding.AwayFromZero))
								End If

							End If

						End If
					End If
				Next
			End If

			Dim ContoStCoge As String = ""
			Dim TotCOGE As Decimal = 0
			Dim TotCOGEVa As Decimal = 0
			' Each group becomes one detail row. The key is split back on "-", so the account,
			' centre and item values must not contain that character for the four parts to line
			' up, and the date part is converted back to an integer. Hashtable order is not
			' defined, so rows are inserted in no fixed order.
			For Each elemHashAnaCostCogeVa As DictionaryEntry In hashRighe
				ContoStCoge = elemHashAnaCostCogeVa.Key.ToString.Split("-")(0)
				CentroDiCostoRiga = elemHashAnaCostCogeVa.Key.ToString.Split("-")(1)
				VoceDiCostoRiga = elemHashAnaCostCogeVa.Key.ToString.Split("-")(2)
				DataCompetenzaRigaFat = elemHashAnaCostCogeVa.Key.ToString.Split("-")(3)

				ImportoImp = CType(elemHashAnaCostCogeVa.Value, Decimal)
				' The VA amount is read with the same key, which relies on both tables holding
				' identical keys.
				ImportoImpVA = CType(hashRigheVa(elemHashAnaCostCogeVa.Key), Decimal)

				' These running totals feed the header row, so every detail row inserted here is
				' also counted there.
				TotCOGE += ImportoImp
				TotCOGEVa += ImportoImpVA

				' The empty fourth argument and the account in the fifth mark this as a detail
				' row; the header row below uses the opposite arrangement.
				If calcDatiCOANFatFor_insertDati(DBdata, DBdataTran, objFatFor.Chiave, "", ContoStCoge, CentroDiCostoRiga, VoceDiCostoRiga, ImportoImp, ImportoImpVA, DataCompetenzaRigaFat) <= 0 Then
					Throw New Exception("er_calcDatiCOANFatFor_insertDati_CONTR_" & objFatFor.Chiave)
				End If
			Next


			Dim TotRCZCC As Decimal = 0
			Dim TotRCVA As Decimal = 0
			' Reversed groups are inserted as separate rows even when the same key also exists in
			' hashRighe, so a key can get one positive and one negative row instead of a net one.
			For Each elemHashAnaCostCogeVa As DictionaryEntry In hashRigheZCC
				ContoStCoge = elemHashAnaCostCogeVa.Key.ToString.Split("-")(0)
				CentroDiCostoRiga = elemHashAnaCostCogeVa.Key.ToString.Split("-")(1)
				VoceDiCostoRiga = elemHashAnaCostCogeVa.Key.ToString.Split("-")(2)
				DataCompetenzaRigaFat = elemHashAnaCostCogeVa.Key.ToString.Split("-")(3)

				ImportoImp = CType(elemHashAnaCostCogeVa.Value, Decimal)
				ImportoImpVA = CType(hashRigheVaZCC(elemHashAnaCostCogeVa.Key), Decimal)

				TotRCZCC += ImportoImp
				TotRCVA += ImportoImpVA

				If calcDatiCOANFatFor_insertDati(DBdata, DBdataTran, objFatFor.Chiave, "", ContoStCoge, CentroDiCostoRiga, VoceDiCostoRiga, ImportoImp, ImportoImpVA, DataCompetenzaRigaFat) <= 0 Then
					Throw New Exception("er_calcDatiCOANFatFor_insertDati_CONTR_" & objFatFor.Chiave)
				End If
			Next

			'Testata Fattura
			Dim ContoStandardTestata As String = ""
			' The header account is the supplier's own standard account, or the supplier code when
			' that is blank.
			ContoStandardTestata = (AnagrafiecaElem.AttributiFinanziari.ContoStandard & "").Trim
			If ContoStandardTestata = "" Then
				ContoStandardTestata = (AnagrafiecaElem.Codice & "").Trim
			End If
			' When financial parameters exist but have no standard account, the fallback code is
			' written into them, so later runs find it directly.
			If AnagrafiecaElem.AttributiFinanziari.Codice > 0 Then
				If (AnagrafiecaElem.AttributiFinanziari.ContoStandard & "").Trim = "" Then
					If Not objElem.ModificaParametroFinanziario_DatiCoge(DBdata, DBdataTran, AnagrafiecaElem.AttributiFinanziari.Codice, ContoStandardTestata, AnagrafiecaElem.AttributiFinanziari.AliasRagioneSocialeContabilita, AnagrafiecaElem.AttributiFinanziari.ContoRiepilogoA1, AnagrafiecaElem.AttributiFinanziari.ContoRiepilogoA2, AnagrafiecaElem.AttributiFinanziari.ContoRiepilogoA3) Then
						Throw New Exception("er_ModificaParametroFinanziario_DatiCoge_" & AnagrafiecaElem.Codice)
					End If
				End If

			Else
				'inserisco

				Dim Blocco As New FunzioniElementi.BloccoMovimento(TelnoVan.TelnoVan.TipoBloccoMov.Nessuno, TelnoVan.TelnoVan.OrigineBlocco.DaUtente)

				' Summary accounts are derived from the supplier's nation and type and passed,
				' together with the fallback account, to the new financial parameter record; every
				' other setting is left empty, zero or at its none value.
				Dim ContoRiepA1, ContoRiepA2, ContoRiepA3, ContoRiepA4 As String
				ContoRiepA1 = "" : ContoRiepA2 = "" : ContoRiepA3 = "" : ContoRiepA4 = ""
				objElem.CalcolaContiRiepilogoElemento(DBDataRead, AnagrafiecaElem.Nazione, AnagrafiecaElem.Tipo, ContoRiepA1, ContoRiepA2, ContoRiepA3, ContoRiepA4)

				If objElem.InserisciParametroFinanziario(DBdata, DBdataTran, AnagrafiecaElem.Tipo, AnagrafiecaElem.Codice, "", FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "", "", -1, "", "", "", "", "", "", "", Decimal.Zero, False, Decimal.Zero, False, Decimal.Zero, False, ContoRiepA1, "", ContoStandardTestata, False, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Blocco, Decimal.Zero, Decimal.Zero, "", "", "", "", FunzioniElementi.FattCentralizzata.NonCentralizzata, "", Decimal.Zero, "", 0, FunzioniElementi.TipoLiquidazioniProvv.Nessuno, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, False, FunzioniElementi.PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "", FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, Decimal.Zero, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "", CType(0, TelnoVan.TelnoVan.TipoRigaCicloAttivo), "", False, ContoRiepA2, ContoRiepA3, ContoRiepA4, "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", True) <= 0 Then
					Throw New Exception("er_InserisciParametroFinanziario_" & AnagrafiecaElem.Codice)
				End If
			End If

			' Header row with date 0 and no centre or item, whose amount is the sum of all detail
			' rows. For example, 1088.00 from invoice lines and -610.00 from reversals gives
			' 478.00.
			If calcDatiCOANFatFor_insertDati(DBdata, DBdataTran, objFatFor.Chiave, ContoStandardTestata, "", "", "", TotCOGE + TotRCZCC, TotCOGEVa + TotRCVA, 0) <= 0 Then
				Throw New Exception("er_calcDatiCOANFatFor_insertDati_TESTATA_" & objFatFor.Chiave)
			End If

			Return True
		Catch ex As Exception
			' The error is logged with the current user and not rethrown; callers only see False.
			Utility.LogRecord(ex, Me.Login.Utente)
			Return False
		End Try
	End Function

End Class
