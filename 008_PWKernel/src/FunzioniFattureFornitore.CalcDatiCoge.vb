' Builds the COGE entries for a supplier invoice inside the caller's transaction and writes the
' resulting totals back onto the invoice header. The method first clears the invoice's existing
' entries. It then folds the invoice rows and any reversed advance-invoice rows into hashtables
' keyed by account plus VAT code, and by VAT code alone. Each table is walked in turn: VAT is
' computed from the fiscal-treatment record of each code, and one entry per key is written through
' calcDatiCOGEFatFor_insertDati or calcDatiCOGEFatFor_insertDatiImp. A final supplier closing
' entry carries taxable amount plus VAT minus reversed advances, and any failure is logged and
' returned as False.
Imports TelnoVan.Utility
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniElementi
Imports System.Data.Odbc

Partial Public Class FunzioniFattureFornitore

#Region "FatturaFornitore"

    ''' <summary>
    ''' Calcola dati coge per fattura fornitore
    ''' </summary>
    Public Function calcDatiCOGEFatFor(ByRef DBdata As OdbcConnection,
                                      ByRef DBdataTran As OdbcTransaction,
                                      ByRef DBdataRead As OdbcConnection,
                                      ByRef objFatFor As TestataFatturaFornitore,
                                      ByVal RigheFatturaFornitore As ArrayList,
                                      ByVal RigheFatturaAccontoStornate As ArrayList) As Boolean

        Dim Parametri As Dictionary(Of String, String)
        Dim ParametriCoge As Dictionary(Of String, String)
        Dim FunzAnag As FunzioniAnagrafiche
        Dim FunzElem As FunzioniElementi
        Dim FunzPWeb As FunzioniPegasoWeb
        ' Fiscal-treatment records keyed by VAT code; every VAT code met in the rows must be
        ' present here or the whole computation aborts.
        Dim HashAssFisc As SortedList
        Dim AssFisc As AssoggettamentoFiscale
        ' HImp and HImpVA share the same keys and are always updated together: HImp holds the
        ' summed amount and HImpVA the summed VA amount for each key, and the later loops read
        ' HImpVA by HImp's key.
        Dim HImp As Hashtable
        Dim HImpVA As Hashtable
        Dim HIva As Hashtable
        Dim HIvaVA As Hashtable
        ' Same paired-table pattern for the reversed advance rows, kept apart from the invoice
        ' tables so they can be written negated and flagged separately.
        Dim HImpAcconto As Hashtable
        Dim HImpVaAcconto As Hashtable
        Dim HIvaAcc As Hashtable
        Dim HIvaAccVA As Hashtable
        Dim ContoStd As String
        Dim Importo As Decimal
        Dim ImportoVA As Decimal
        Dim RifElem As FunzioniElementi.AnagraficaElementi
        Dim ObjNazione As Nazione
        Dim LocaEst As LocaEst
        Dim ContoOmaggio As String = ""
        ' Taxable total of the invoice excluding gift rows; it becomes ValoreTotale and the base
        ' of the supplier closing entry.
        Dim ImponibileTrasnferTransait As Decimal = 0
        Dim ImponibileTrasnferTransaitAlt As Decimal = 0
        Dim TotaleOmaggi As Decimal = 0
        Dim TotaleAcconto As Decimal = 0
        Dim TotaleAccontoAlt As Decimal = 0
        Dim Elemento As String
        Dim Valuta As String
        ' Scratch amounts reused by every loop below: ImporUNO/ImporDUE hold the current amount
        ' and VA amount, ImporIvaUNO/ImporIvaDUE the VAT computed on them.
        Dim ImporUNO As Decimal = 0
        Dim ImporIvaUNO As Decimal = 0
        Dim ImporDUE As Decimal = 0
        Dim ImporIvaDUE As Decimal = 0
        ' Set per key while parsing: True only for three-part keys, which are the gift (OMAG)
        ' keys.
        Dim FlagReversChar As Boolean = False
        Dim ImpImp As Decimal = 0
        Dim ImpImpAlt As Decimal = 0
        Dim ImpIVA As Decimal = 0
        Dim ImpIVAAlt As Decimal = 0
        Dim ImpSplit As Decimal = 0
        Dim ImpSplitAlt As Decimal = 0
        Dim splitImp As Decimal = 0
        Dim splitImpAlt As Decimal = 0

        ' Starts as False so every path that leaves through the Catch reports failure; it turns
        ' True only after every insert has succeeded.
        calcDatiCOGEFatFor = False

        Try

            ' Parametri is consulted later only for MODCONTABILITA, which decides whether a blank
            ' VAT purchase account falls back to a configured default.
            Parametri = Utility.GetParameters("GestioneFattureFornitore", "", True)
            ParametriCoge = Utility.GetParameters("Coge", "", True)

            FunzAnag = New FunzioniAnagrafiche(Login)
            FunzPWeb = New FunzioniPegasoWeb(Login)
            FunzElem = New FunzioniElementi(Login)

            ' Loaded once per call through the read connection; AssFisc is only a placeholder and
            ' is overwritten by the lookup for each key.
            HashAssFisc = FunzAnag.RecuperaHashAssoggettamentoFiscale(DBdataRead)
            AssFisc = New AssoggettamentoFiscale

            ' Existing data for this invoice key is removed before any insert, so the entries
            ' written below rebuild it from the current rows instead of adding to earlier ones.
            If Not calcDatiCOGEFatFor_DeleteDati(DBdata, DBdataTran, objFatFor.Chiave) Then
                Throw New Exception("er_calcDatiCOGEFatFor_DeleteDati_" & objFatFor.Chiave)
            End If

            ' Fresh tables on every call; nothing accumulates across invocations.
            HImp = New Hashtable
            HImpVA = New Hashtable
            HIva = New Hashtable
            HIvaVA = New Hashtable
            HImpAcconto = New Hashtable
            HImpVaAcconto = New Hashtable
            HIvaAcc = New Hashtable
            HIvaAccVA = New Hashtable

            ContoStd = ""
            ImporUNO = 0
            ImporDUE = 0

            ' Loads the supplier element named on the invoice; a blank Codice in the result means
            ' no element was found, and the method aborts.
            RifElem = FunzElem.PrelevaAnagraficaElementi(DBdata,
                                                         DBdataTran,
                                                         objFatFor.CodiceElemento,
                                                         FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                         False, True, False, False, False)

            If If(RifElem.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & objFatFor.CodiceElemento)
            End If

            ' The company nation is required because the element's nation is compared against it
            ' just below.
            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If

            ' A nation Codice of zero or less means the element's nation could not be resolved.
            ObjNazione = FunzAnag.RecuperaNazione(DBdataRead, If(CStr(RifElem.Nazione), "").Trim)

            If ObjNazione.Codice <= 0 Then
                Throw New Exception("er_RecuperaNazione_" & RifElem.Nazione)
            End If

            ' Classifies the supplier: same nation as the company gives Locale even if that nation
            ' is flagged UE; otherwise the UE flag chooses Cee or ExtraCee. The value is used only
            ' to pick the gift account.
            LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno

            If If(CStr(RifElem.Nazione), "").Trim = Login.NazioneAzienda Then
                LocaEst = FunzioniAnagrafiche.LocaEst.Locale
            Else
                If ObjNazione.UE Then
                    LocaEst = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    LocaEst = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If
            End If

            ContoOmaggio = ""
            ImponibileTrasnferTransait = 0
            ImponibileTrasnferTransaitAlt = 0
            TotaleOmaggi = 0
            TotaleAcconto = 0
            TotaleAccontoAlt = 0

            ' Rows are untyped here, so their members are resolved at run time; rows whose
            ' TipoRiga is CicloTerminato are skipped and contribute to no table or total.
            For Each riga In RigheFatturaFornitore

                ContoStd = ""
                If riga.TipoRiga <> TipoRigaCicloAttivo.CicloTerminato Then

                    ContoStd = (riga.ContoStandard & "").Trim

                    ' Advance invoices take ValoreAssoluto amounts, all others VaTot; both are
                    ' rounded to 2 decimals away from zero, so 10.005 becomes 10.01.
                    If objFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                        ImporUNO = Math.Round(riga.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
                        ImporDUE = Math.Round(riga.ValoreAssolutoVA, 2, MidpointRounding.AwayFromZero)
                    Else
                        ImporUNO = Math.Round(riga.VaTot, 2, MidpointRounding.AwayFromZero)
                        ImporDUE = Math.Round(riga.VaTotVa, 2, MidpointRounding.AwayFromZero)
                    End If

                    ' The key is ContoStd & "-" & CodiceIva, for example account C1 with code V1
                    ' gives "C1-V1"; rows sharing both are summed into one entry.
                    If HImp.ContainsKey(ContoStd & "-" & riga.CodiceIva) Then
                        HImp(ContoStd & "-" & riga.CodiceIva) += ImporUNO
                        HImpVA(ContoStd & "-" & riga.CodiceIva) += ImporDUE
                    Else
                        HImp.Add(ContoStd & "-" & riga.CodiceIva, ImporUNO)
                        HImpVA.Add(ContoStd & "-" & riga.CodiceIva, ImporDUE)
                    End If

                    ' On non-advance invoices a gift row is kept under its normal key and also
                    ' added negated under an OMAG key, so across the two keys its taxable amount
                    ' nets to zero.
                    If objFatFor.TipoFattura <> TipoFatturaFornitore.FatturaAcconto Then
                        If riga.Omaggio Then
                            ' The gift account is resolved once per call, at the first gift row,
                            ' from LocaEst and the invoice causal, then cached in ContoOmaggio; a
                            ' negative Ciclo or a blank account aborts.
                            If If(ContoOmaggio, "").Trim = "" Then

                                Dim DatiConto As FunzioniPegasoWeb.ContiContDefault = FunzPWeb.RecuperaContiContDef(DBdataRead, TipoCausale.Acquisto, TipoRigaCicloAttivo.TrasferimentoTransitorio, LocaEst, True, False, objFatFor.Causale)

                                If (CInt(DatiConto.Ciclo)) < 0 OrElse If(DatiConto.ContoStandard, "").Trim = "" Then
                                    Throw New Exception("er_ObjContoOmaggio")
                                Else
                                    ContoOmaggio = If(DatiConto.ContoStandard, "").Trim
                                End If
                            End If
                            ' Per-row guard so no gift key is ever built with a blank account.
                            If If(ContoOmaggio, "").Trim = "" Then
                                Throw New Exception("er_ObjContoOmaggio_Riga_" & riga.Chiave)
                            End If

                            ' Three-part key "OMAG-account-code", for example "OMAG-C9-V1"; the
                            ' parsing below recognises it by having more than two parts.
                            If HImp.ContainsKey("OMAG-" & ContoOmaggio & "-" & riga.CodiceIva) Then
                                HImp("OMAG-" & ContoOmaggio & "-" & riga.CodiceIva) += (ImporUNO * -1)
                                HImpVA("OMAG-" & ContoOmaggio & "-" & riga.CodiceIva) += (ImporDUE * -1)
                            Else
                                HImp.Add("OMAG-" & ContoOmaggio & "-" & riga.CodiceIva, (ImporUNO * -1))
                                HImpVA.Add("OMAG-" & ContoOmaggio & "-" & riga.CodiceIva, (ImporDUE * -1))
                            End If
                        End If
                    End If

                    'IVA
                    If HIva.ContainsKey(riga.CodiceIva) Then
                        ' Per-VAT-code totals include gift rows at their full, non-negated amount,
                        ' so purchase VAT is computed on gifts as well.
                        HIva(riga.CodiceIva) += ImporUNO
                        HIvaVA(riga.CodiceIva) += ImporDUE
                    Else
                        HIva.Add(riga.CodiceIva, ImporUNO)
                        HIvaVA.Add(riga.CodiceIva, ImporDUE)
                    End If
                    ' Non-advance invoices add non-gift VaTot to the taxable total and gift
                    ' VaTotVA to TotaleOmaggi; advance invoices add every row's ValoreAssoluto to
                    ' the taxable total.
                    If objFatFor.TipoFattura <> TipoFatturaFornitore.FatturaAcconto Then
                        If Not riga.Omaggio Then
                            ImponibileTrasnferTransait = ImponibileTrasnferTransait + Math.Round(riga.VaTot, 2, MidpointRounding.AwayFromZero)
                            ImponibileTrasnferTransaitAlt = ImponibileTrasnferTransaitAlt + Math.Round(riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                        Else
                            TotaleOmaggi = TotaleOmaggi + Math.Round(riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                        End If
                    Else
                        ImponibileTrasnferTransait = ImponibileTrasnferTransait + Math.Round(riga.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
                        ImponibileTrasnferTransaitAlt = ImponibileTrasnferTransaitAlt + Math.Round(riga.ValoreAssolutoVA, 2, MidpointRounding.AwayFromZero)
                    End If
                End If
            Next


            ' Reversed advance rows are optional; Nothing or an empty list skips this whole block
            ' and leaves all advance totals at zero.
            If Not RigheFatturaAccontoStornate Is Nothing AndAlso RigheFatturaAccontoStornate.Count > 0 Then

                Dim RigaAcconto As RigaFatturaAcconto = Nothing

                For Each riga As RigaFatturaAccontoStornata In RigheFatturaAccontoStornate

                    ContoStd = ""
                    If riga.TipoRiga <> TipoRigaFatturaAcconto.CicloTerminato Then

                        ' The original advance row is needed for its VAT code; the account, by
                        ' contrast, comes from the reversed row itself. A Chiave of zero or less
                        ' aborts.
                        RigaAcconto = RecuperaRigaFatturaAcconto(DBdata, DBdataTran, riga.ChiaveRigaAcconto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                        If RigaAcconto.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaFatturaAcconto_" & riga.ChiaveRigaAcconto)
                        End If

                        ContoStd = (riga.ContoStandard & "").Trim

                        ' Reversed rows always use ValoreAssoluto amounts, whatever the invoice
                        ' type.
                        ImporUNO = Math.Round(riga.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
                        ImporDUE = Math.Round(riga.ValoreAssolutoVA, 2, MidpointRounding.AwayFromZero)

                        If HImpAcconto.ContainsKey(ContoStd & "-" & RigaAcconto.CodiceIva) Then
                            HImpAcconto(ContoStd & "-" & RigaAcconto.CodiceIva) += ImporUNO
                            HImpVaAcconto(ContoStd & "-" & RigaAcconto.CodiceIva) += ImporDUE
                        Else
                            HImpAcconto.Add(ContoStd & "-" & RigaAcconto.CodiceIva, ImporUNO)
                            HImpVaAcconto.Add(ContoStd & "-" & RigaAcconto.CodiceIva, ImporDUE)
                        End If

                        If HIvaAcc.ContainsKey(RigaAcconto.CodiceIva) Then
                            HIvaAcc(RigaAcconto.CodiceIva) += ImporUNO
                            HIvaAccVA(RigaAcconto.CodiceIva) += ImporDUE
                        Else
                            HIvaAcc.Add(RigaAcconto.CodiceIva, ImporUNO)
                            HIvaAccVA.Add(RigaAcconto.CodiceIva, ImporDUE)
                        End If

                        ' These totals are subtracted from the supplier closing entry and stored
                        ' as TotaleAcconto.
                        TotaleAcconto = TotaleAcconto + Math.Round(riga.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
                        TotaleAccontoAlt = TotaleAccontoAlt + Math.Round(riga.ValoreAssolutoVA, 2, MidpointRounding.AwayFromZero)

                    End If
                Next
            End If

            ' Resets the shared scratch values before the writing phase; each of the following
            ' loops reassigns the values it uses for every key.
            Elemento = ""
            Valuta = ""
            splitImp = 0
            splitImpAlt = 0
            ImporIvaUNO = 0
            ImporIvaDUE = 0
            ImpImp = 0
            ImpImpAlt = 0
            ImpIVA = 0
            ImpIVAAlt = 0
            FlagReversChar = False
            ImpSplit = 0
            ImpSplitAlt = 0
            ' D A T I    I M P O N E B I L I 
            For Each riga As DictionaryEntry In HImp

                ' Parses the key back into account and VAT code: "C1-V1" gives Elemento "C1",
                ' Valuta "V1" and flag False; "OMAG-C9-V1" gives "C9", "V1" and flag True. Valuta
                ' holds the VAT code, not a currency.
                If riga.Key.ToString.Split("-").Length > 2 Then
                    Elemento = riga.Key.ToString.Split("-")(1)
                    Valuta = riga.Key.ToString.Split("-")(2)
                    FlagReversChar = True
                Else
                    Elemento = riga.Key.ToString.Split("-")(0)
                    Valuta = riga.Key.ToString.Split("-")(1)
                    FlagReversChar = False
                End If

                ' Hashtable values are Object, so they are converted to Decimal here; the VA
                ' amount comes from the paired table under the same key.
                ImporUNO = riga.Value
                ImporDUE = HImpVA.Item(riga.Key)

                ImpImp = ImpImp + ImporUNO
                ImpImpAlt = ImpImpAlt + ImporDUE

                ' A VAT code without a fiscal-treatment record stops the whole computation.
                If Not HashAssFisc.ContainsKey(Valuta) Then
                    Throw New Exception("er_AssoggettamentoFiscale_" & Valuta)
                End If

                AssFisc = HashAssFisc(Valuta)
                ' VAT is zero when the code is reverse charge, has OperazIntra set to anything
                ' other than "" or "N", or is NoIva; otherwise it is amount/100*Aliquota rounded
                ' to 2 decimals, so 1000 at Aliquota 22 gives 220.00.
                If Not (Not AssFisc.ReverseCharge AndAlso (AssFisc.OperazIntra = "" OrElse AssFisc.OperazIntra = "N")) OrElse AssFisc.NoIva Then
                    ImporIvaUNO = 0
                    ImporIvaDUE = 0
                Else
                    ImporIvaUNO = Math.Round((ImporUNO / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                    ImporIvaDUE = Math.Round((ImporDUE / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                End If

                ' SplitPayment is a percentage of the computed VAT, taken off without rounding:
                ' VAT 220 at SplitPayment 100 leaves 0, and at 50 leaves 110.
                If AssFisc.SplitPayment > 0 Then
                    splitImp = ((ImporIvaUNO / 100) * AssFisc.SplitPayment)
                    splitImpAlt = ((ImporIvaDUE / 100) * AssFisc.SplitPayment)
                Else
                    splitImp = 0
                    splitImpAlt = 0
                End If
                ImporIvaUNO = ImporIvaUNO - splitImp
                ImporIvaDUE = ImporIvaDUE - splitImpAlt

                ' One entry per account/VAT-code key, carrying the fiscal record's
                ' ContoStandardVendite account; the final False marks it as an ordinary invoice
                ' entry, and a result of zero or less aborts.
                If calcDatiCOGEFatFor_insertDati(DBdata,
                                                 DBdataTran,
                                                 objFatFor.Chiave,
                                                 "",
                                                 Elemento,
                                                 ImporUNO,
                                                 ImporIvaUNO,
                                                 Valuta,
                                                 AssFisc.ContoStandardVendite,
                                                 FlagReversChar,
                                                 ImporDUE,
                                                 ImporIvaDUE,
                                                 False) <= 0 Then
                    Throw New Exception("er_calcDatiCOGEFatFor_insertDati_" & objFatFor.Chiave)
                End If
            Next

            ImportoVA = 0
            Importo = 0

            'ACCONTO

            For Each riga As DictionaryEntry In HImpAcconto

                ' Same key parsing as the invoice loop; reversed-advance keys are built as
                ' ContoStd-CodiceIva.
                If riga.Key.ToString.Split("-").Length > 2 Then
                    Elemento = riga.Key.ToString.Split("-")(1)
                    Valuta = riga.Key.ToString.Split("-")(2)
                    FlagReversChar = True
                Else
                    Elemento = riga.Key.ToString.Split("-")(0)
                    Valuta = riga.Key.ToString.Split("-")(1)
                    FlagReversChar = False
                End If

                ImporUNO = riga.Value
                ImporDUE = HImpVaAcconto.Item(riga.Key)

                Importo = Importo + ImporUNO
                ImportoVA = ImportoVA + ImporDUE

                If Not HashAssFisc.ContainsKey(Valuta) Then
                    Throw New Exception("er_AssoggettamentoFiscale_" & Valuta)
                End If

                AssFisc = HashAssFisc(Valuta)
                If Not (Not AssFisc.ReverseCharge AndAlso (AssFisc.OperazIntra = "" OrElse AssFisc.OperazIntra = "N")) OrElse AssFisc.NoIva Then
                    ImporIvaUNO = 0
                    ImporIvaDUE = 0
                Else
                    ImporIvaUNO = Math.Round((ImporUNO / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                    ImporIvaDUE = Math.Round((ImporDUE / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                End If

                If AssFisc.SplitPayment > 0 Then
                    splitImp = ((ImporIvaUNO / 100) * AssFisc.SplitPayment)
                    splitImpAlt = ((ImporIvaDUE / 100) * AssFisc.SplitPayment)
                Else
                    splitImp = 0
                    splitImpAlt = 0
                End If
                ImporIvaUNO = ImporIvaUNO - splitImp
                ImporIvaDUE = ImporIvaDUE - splitImpAlt

                ' Reversed advances are written with every amount negated and the final flag True,
                ' so 200 at Aliquota 22 is stored as -200 taxable and -44 VAT.
                If calcDatiCOGEFatFor_insertDati(DBdata,
                                                 DBdataTran,
                                                 objFatFor.Chiave,
                                                 "",
                                                 Elemento,
                                                 ImporUNO * (-1),
                                                 ImporIvaUNO * (-1),
                                                 Valuta,
                                                 AssFisc.ContoStandardVendite,
                                                 FlagReversChar,
                                                 ImporDUE * (-1),
                                                 ImporIvaDUE * (-1),
                                                 True) <= 0 Then
                    Throw New Exception("er_calcDatiCOGEFatFor_insertDati_" & objFatFor.Chiave)
                End If

            Next

            ' D A T I    I M P O N E B I L I    I V A   A C Q U I S T I  
            Dim ivasplit As Decimal = 0
            ' Running purchase-VAT and split totals over the invoice's VAT codes; they feed the
            ' closing entry and the header totals.
            Dim ivaSplitAlt As Decimal = 0
            Dim ivaImp As Decimal = 0
            Dim ivaImpAlt As Decimal = 0
            Dim wKeyValuta As String = ""
            Dim ContoIvaAcq As String
            ' Walks the per-VAT-code totals; wKeyValuta holds the VAT code used to look up the
            ' fiscal record.
            For Each voceIva As DictionaryEntry In HIva
                wKeyValuta = voceIva.Key
                ImporUNO = voceIva.Value
                ImporDUE = HIvaVA.Item(voceIva.Key)

                If Not HashAssFisc.ContainsKey(wKeyValuta) Then
                    Throw New Exception("er_AssoggettamentoFiscale_" & wKeyValuta)
                End If

                AssFisc = HashAssFisc(wKeyValuta)

                If Not (Not AssFisc.ReverseCharge AndAlso (AssFisc.OperazIntra = "" OrElse AssFisc.OperazIntra = "N")) OrElse AssFisc.NoIva Then
                    ImporIvaUNO = 0
                    ImporIvaDUE = 0
                Else
                    ImporIvaUNO = Math.Round((ImporUNO / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                    ImporIvaDUE = Math.Round((ImporDUE / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                End If

                If AssFisc.SplitPayment > 0 Then
                    splitImp = ((ImporIvaUNO / 100) * AssFisc.SplitPayment)
                    splitImpAlt = ((ImporIvaDUE / 100) * AssFisc.SplitPayment)
                Else
                    splitImp = 0
                    splitImpAlt = 0
                End If
                ImporIvaUNO = ImporIvaUNO - splitImp
                ImporIvaDUE = ImporIvaDUE - splitImpAlt
                ' Split and net VAT are accumulated after the split deduction, so ivaImp is the
                ' VAT the supplier is actually owed.
                ivasplit = ivasplit + splitImp

                ivaImp = ivaImp + ImporIvaUNO

                ivaSplitAlt = ivaSplitAlt + splitImpAlt
                ivaImpAlt = ivaImpAlt + ImporIvaDUE

                ' A blank purchase VAT account falls back to the CIVAACQ default only when
                ' MODCONTABILITA is PEGASOWEB; with any other setting the blank account is passed
                ' on as is.
                ContoIvaAcq = AssFisc.ContoStandardAcquisti
                If ContoIvaAcq.Trim = "" AndAlso Parametri.ContainsKey("MODCONTABILITA") AndAlso If(Parametri("MODCONTABILITA"), "").Trim = "PEGASOWEB" Then
                    ContoIvaAcq = FunzPWeb.RecuperaValoreDefConfConta(DBdataRead, "CIVAACQ")
                    If If(ContoIvaAcq, "").Trim = "" Then
                        Throw New Exception("er_NOContoIvaAcquisti")
                    End If
                End If

                ' One VAT entry per code; the final False marks it as an invoice entry rather than
                ' a reversed advance.
                If calcDatiCOGEFatFor_insertDatiImp(DBdata,
                                                    DBdataTran,
                                                    objFatFor.Chiave,
                                                    ImporUNO,
                                                    ImporIvaUNO,
                                                    wKeyValuta,
                                                    ContoIvaAcq,
                                                    ImporDUE,
                                                    ImporIvaDUE,
                                                    False) <= 0 Then
                    Throw New Exception("er_calcDatiCOGEFatFor_insertDatiImp_" & objFatFor.Chiave)
                End If
            Next

            ' Split amounts are not rounded per code, so the summed totals are rounded to 2
            ' decimals here before they are used.
            ivaImp = Math.Round(ivaImp, 2, MidpointRounding.AwayFromZero)
            ivaImpAlt = Math.Round(ivaImpAlt, 2, MidpointRounding.AwayFromZero)

            ' I V A   A C C O N T I   S T O R N A T I
            ImpIVA = 0
            ' Accumulators for the VAT on reversed advances, kept apart from the invoice VAT
            ' totals above.
            ImpSplit = 0
            ImpIVAAlt = 0
            ImpSplitAlt = 0
            ' Same VAT and split computation as the invoice loop, applied to the per-VAT-code
            ' totals of the reversed advance rows.
            For Each voceIvaAcc As DictionaryEntry In HIvaAcc
                wKeyValuta = voceIvaAcc.Key
                ImporUNO = voceIvaAcc.Value
                ImporDUE = HIvaAccVA.Item(voceIvaAcc.Key)

                If Not HashAssFisc.ContainsKey(wKeyValuta) Then
                    Throw New Exception("er_AssoggettamentoFiscale_" & wKeyValuta)
                End If

                AssFisc = HashAssFisc(wKeyValuta)

                If Not (Not AssFisc.ReverseCharge AndAlso (AssFisc.OperazIntra = "" OrElse AssFisc.OperazIntra = "N")) OrElse AssFisc.NoIva Then
                    ImporIvaUNO = 0
                    ImporIvaDUE = 0
                Else
                    ImporIvaUNO = Math.Round((ImporUNO / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                    ImporIvaDUE = Math.Round((ImporDUE / 100) * AssFisc.Aliquota, 2, MidpointRounding.AwayFromZero)
                End If

                If AssFisc.SplitPayment > 0 Then
                    splitImp = ((ImporIvaUNO / 100) * AssFisc.SplitPayment)
                    splitImpAlt = ((ImporIvaDUE / 100) * AssFisc.SplitPayment)
                Else
                    splitImp = 0
                    splitImpAlt = 0
                End If
                ImporIvaUNO = ImporIvaUNO - splitImp
                ImporIvaDUE = ImporIvaDUE - splitImpAlt
                ImpSplit = ImpSplit + splitImp
                ImpIVA = ImpIVA + ImporIvaUNO
                ImpSplitAlt = ImpSplitAlt + splitImpAlt
                ImpIVAAlt = ImpIVAAlt + ImporIvaDUE

                ' Same account fallback rule as for the invoice VAT entries.
                Dim ContoIvaAcqAcc As String = AssFisc.ContoStandardAcquisti
                If ContoIvaAcqAcc.Trim = "" AndAlso Parametri.ContainsKey("MODCONTABILITA") AndAlso If(Parametri("MODCONTABILITA"), "").Trim = "PEGASOWEB" Then
                    ContoIvaAcqAcc = FunzPWeb.RecuperaValoreDefConfConta(DBdataRead, "CIVAACQ")
                    If If(ContoIvaAcqAcc, "").Trim = "" Then
                        Throw New Exception("er_NOContoIvaAcquisti")
                    End If
                End If

                ' Written negated with the final flag True, mirroring the reversed-advance taxable
                ' entries.
                If calcDatiCOGEFatFor_insertDatiImp(DBdata,
                                                    DBdataTran,
                                                    objFatFor.Chiave,
                                                    ImporUNO * (-1),
                                                    ImporIvaUNO * (-1),
                                                    wKeyValuta,
                                                    ContoIvaAcqAcc,
                                                    ImporDUE * (-1),
                                                    ImporIvaDUE * (-1),
                                                    True) <= 0 Then
                    Throw New Exception("er_calcDatiCOGEFatFor_insertDatiImp_" & objFatFor.Chiave)
                End If
            Next

            ' Rounded for the same reason as ivaImp, since the split parts carry unrounded
            ' decimals.
            ImpIVA = Math.Round(ImpIVA, 2, MidpointRounding.AwayFromZero)
            ImpIVAAlt = Math.Round(ImpIVAAlt, 2, MidpointRounding.AwayFromZero)

            'Iva chiusura
            Dim elementoStd As String = ""

            ' The closing entry is posted on the element's financial standard account, or on the
            ' element code itself when that account is blank.
            elementoStd = If(RifElem.AttributiFinanziari.ContoStandard, "").Trim

            If elementoStd = "" Then
                elementoStd = If(RifElem.Codice, "").Trim
            End If

            'INSERIMENTO PARAMETRO ELEMENTO IN CASO DI ELEMENTO BASE SE NON ESISTENTE
            If RifElem.AttributiFinanziari.Codice > 0 AndAlso If(RifElem.AttributiFinanziari.ContoStandard, "").Trim = "" Then
                'UPDATE ELEMENTO
                If Not FunzElem.ModificaParametroFinanziario_DatiCoge(DBdata, DBdataTran, RifElem.AttributiFinanziari.Codice, elementoStd, RifElem.AttributiFinanziari.AliasRagioneSocialeContabilita, RifElem.AttributiFinanziari.ContoRiepilogoA1, RifElem.AttributiFinanziari.ContoRiepilogoA2, RifElem.AttributiFinanziari.ContoRiepilogoA3) Then
                    ' Reached when a financial parameter record exists without a standard account;
                    ' it is updated to elementoStd, which here is the element code.
                    Throw New Exception("er_ModificaParametroFinanziario_DatiCoge_" & RifElem.Codice)
                End If
            ElseIf RifElem.AttributiFinanziari.Codice <= 0 Then
                ' No financial parameter record exists, so one is inserted with summary accounts
                ' derived from the element's nation and type and with elementoStd as its standard
                ' account; every block slot receives the same unset BloccoMov instance.
                Dim BloccoMov As New FunzioniElementi.BloccoMovimento(TipoBloccoMov.NonImpostato, OrigineBlocco.NonImpostata)
                Dim strContoA1 As String = ""
                Dim strContoA2 As String = ""
                Dim strContoA3 As String = ""
                Dim strContoA4 As String = ""
                FunzElem.CalcolaContiRiepilogoElemento(DBdataRead, RifElem.Nazione, RifElem.Tipo, strContoA1, strContoA2, strContoA3, strContoA4)
                If FunzElem.InserisciParametroFinanziario(DBdata, DBdataTran, RifElem.Tipo, RifElem.Codice, "", FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "", "", (-1), "", "", "", "", "", "", "", 0, False, 0, False, 0, False, strContoA1, "", elementoStd, False,
                                                          BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov,
                                                          0, 0, "", "", "", "", FunzioniElementi.FattCentralizzata.NonCentralizzata, "", 0, "", 0, FunzioniElementi.TipoLiquidazioniProvv.Nessuno,
                                                          "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
                                                          False, False, FunzioniElementi.PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "",
                                                          FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0,
                                                          FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "", Nothing, "", False,
                                                          strContoA2, strContoA3, strContoA4, "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", True) <= 0 Then
                    ' An insert result of zero or less aborts before the closing entry is written.
                    Throw New Exception("er_InserisciParametroFinanziario_" & RifElem.Codice)
                End If
            End If

            'chiusura fornitore
            If Not calcDatiCOGEFatFor_insertDati(DBdata,
                                                 DBdataTran,
                                                 objFatFor.Chiave,
                                                 elementoStd,
                                                 "",
                                                 ImponibileTrasnferTransait + ivaImp - TotaleAcconto - ImpIVA,
                                                 0,
                                                 "",
                                                 "",
                                                 False,
                                                 ImponibileTrasnferTransaitAlt + ivaImpAlt - TotaleAccontoAlt - ImpIVAAlt,
                                                 0,
                                                 False) > 0 Then
                ' Not applies to the whole comparison, so this throws when the closing insert
                ' returns zero or less. The closing amount is taxable plus VAT minus reversed
                ' advances and their VAT: 1000 at 22% with 200 reversed gives 1000+220-200-44 =
                ' 976.
                Throw New Exception("er_calcDatiCOGEFatFor_insertDati_TESTATA_" & objFatFor.Chiave)
            End If

            ' Header totals come from the accumulators; the gift total comes from the VA amounts
            ' of the gift rows.
            objFatFor.ValoreTotale = ImponibileTrasnferTransait
            objFatFor.TotaleValAzienda = ImponibileTrasnferTransaitAlt
            objFatFor.TotaleOmaggi = TotaleOmaggi
            objFatFor.TotaleAcconto = TotaleAcconto

            ' On an advance invoice its own VAT goes into the advance fields and the ordinary VAT
            ' fields are zeroed; otherwise the ordinary fields get the invoice VAT and the advance
            ' fields get the VAT of the reversed advances.
            If objFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                objFatFor.Totaleimposte = 0
                objFatFor.TotaleImpSplit = 0
                objFatFor.TotaleImpAcconto = ivaImp
                objFatFor.TotaleImpSplitAcconto = ivasplit
            Else
                objFatFor.Totaleimposte = ivaImp
                objFatFor.TotaleImpSplit = ivasplit
                objFatFor.TotaleImpAcconto = ImpIVA
                objFatFor.TotaleImpSplitAcconto = ImpSplit
            End If

            ' Reached only after every delete, insert and update above has succeeded.
            calcDatiCOGEFatFor = True

        Catch ex As Exception

            ' Any exception is logged with the current user and reported as False; this method
            ' neither commits nor rolls back DBdataTran, which is left to the caller.
            Utility.LogRecord(ex, Login.Utente)

            calcDatiCOGEFatFor = False

        End Try

    End Function
#End Region

End Class
