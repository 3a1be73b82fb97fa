' Computes the tax and total figures of a proforma invoice header from its rows, and opens the
' connections and transaction needed to refresh that header. calcDatiCOGEFatPro groups each row's
' amount by VAT subjection code, adds negative "OMAG-" entries that cancel the tax on gift rows,
' and then derives tax and split-payment shares from those totals. It writes its results onto the
' header object only after both passes succeed. The two AggiornaTestataFatturaProforma overloads
' set up database resources and delegate to a six-argument overload. One owns its transaction; the
' other uses a transaction the caller owns.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Fills TotaleImposte, TotaleImpSplit, Totale, TotaleValAzienda and VaScontoPag on objFatPro.
    ''' Every amount is tracked twice, once from the plain fields and once from the parallel Va
    ''' fields. On any failure it logs the error and returns False without touching those header
    ''' fields, because they are assigned only on the last lines of the Try.
    ''' </summary>
    Public Function calcDatiCOGEFatPro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection,
                                       ByRef objFatPro As TestataFatturaProforma, ByVal RigheFattura As ArrayList,
                                       ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita) As Boolean

        Try

            Dim ParametriFV As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim ParametriCoge As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)

            Dim FunzAnag As New FunzioniAnagrafiche(Login)
            ' This table maps each VAT code to its subjection record. Every code met later,
            ' including gift and reversal codes, must be present in it, or the method throws.
            Dim htAssFisc As SortedList = FunzAnag.RecuperaHashAssoggettamentoFiscale(DBdataRead)
            Dim AssoggettamentoFiscale As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim AssoggettamentoFiscaleOmaggio As New FunzioniAnagrafiche.AssoggettamentoFiscale

            Dim htimp As New Hashtable
            Dim htva As New Hashtable
            Dim htimpTot As New Hashtable
            Dim htvaTot As New Hashtable
            Dim htImpSplit As New Hashtable
            Dim htVaSplit As New Hashtable
            Dim importoImposta As Decimal = 0, importoVa As Decimal = 0
            Dim importoTotaleSP As Decimal = 0, importoTotaleSPVa As Decimal = 0

            Dim FunzPW As New FunzioniPegasoWeb(Login)
            Dim funzioniAnagraficheElementi As New FunzioniElementi(Login)
            ' The holder must resolve to a record with a non-blank code. Its nation then decides
            ' the local, EU or extra-EU classification below.
            Dim AnaIntestatario As FunzioniElementi.AnagraficaElementi = funzioniAnagraficheElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, objFatPro.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If Trim(AnaIntestatario.Codice) = ("") Then Throw New Exception("er_PrelevaAnagraficaElementi_" & objFatPro.IntestatarioOriginale)
            'recupera nazione intestatario
            If Login.NazioneAzienda = "" Then Throw New Exception("IMPOSTA login.NAZIONE!")
            ' A nation code of zero or less is treated as not found and aborts the calculation.
            Dim Naz As FunzioniAnagrafiche.Nazione = FunzAnag.RecuperaNazione(DBdataRead, AnaIntestatario.Nazione)
            If Naz.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & AnaIntestatario.Nazione)
            ' Local means the holder's nation equals the company's nation. Otherwise the UE flag
            ' chooses between EU and extra-EU.
            Dim TipoNazioneFP As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            If Trim(AnaIntestatario.Nazione) = Login.NazioneAzienda Then
                TipoNazioneFP = FunzioniAnagrafiche.LocaEst.Locale
            Else
                If Naz.UE Then
                    TipoNazioneFP = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    TipoNazioneFP = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If
            End If
            Dim contoCoge As String = ""
            Dim ContiContDef As FunzioniPegasoWeb.ContiContDefault = FunzPW.RecuperaContiContDef(DBdataRead, FunzioniAnagrafiche.TipoCausale.Vendita, TelnoVan.TelnoVan.TipoRigaCicloAttivo.TotaleFatturaProforma, TipoNazioneFP, True, False, objFatPro.Causale)

            Dim CodSte As String = ""
            Dim TotaleConIvaVa As Decimal = 0, TotaleOmaggi As Decimal = 0, TotaleConIva As Decimal = 0 'variabili di comodo per i totali 

            ' This first pass builds two sets of grouped amounts. htimp/htva hold row amounts and
            ' gift reversals for every row. htimpTot/htvaTot feed the final tax totals.
            For Each objriga As RigaFatturaProforma In RigheFattura
                ' Stamp-duty rows are left out of every grouped amount and total.
                If objriga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Bollo Then Continue For

                CodSte = ""

                ' Each row's VAT code must exist in the subjection table. The amounts are then
                ' grouped by the subjection record's own Codice, not by the row code.
                If Not htAssFisc.ContainsKey(objriga.CodiceIva) Then Throw New Exception("er_AssoggettamentoFiscale_" & objriga.CodiceIva)
                AssoggettamentoFiscale = htAssFisc(objriga.CodiceIva)


                'modifica 2019.01.29
                importoImposta = 0
                importoVa = 0
                ' With a payment discount, the row amount is net of its discount share, and each
                ' part is rounded to 2 places first. For example, 122.456 → 122.46 minus 2.444 →
                ' 2.44 gives 120.02.
                If objFatPro.ScontoPagamento > 0 Then
                    importoImposta = Math.Round(objriga.VaTot, 2, MidpointRounding.AwayFromZero) - Math.Round(objriga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
                    importoVa = Math.Round(objriga.VaTotVa, 2, MidpointRounding.AwayFromZero) - Math.Round(objriga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
                Else
                    importoImposta = Math.Round(objriga.VaTot, 2, MidpointRounding.AwayFromZero)
                    importoVa = Math.Round(objriga.VaTotVa, 2, MidpointRounding.AwayFromZero)
                End If


                If htimp.ContainsKey(AssoggettamentoFiscale.Codice) Then
                    htimp(AssoggettamentoFiscale.Codice) += importoImposta
                    htva(AssoggettamentoFiscale.Codice) += importoVa
                Else
                    htimp.Add(AssoggettamentoFiscale.Codice, importoImposta)
                    htva.Add(AssoggettamentoFiscale.Codice, importoVa)
                End If

                ' When the reason inverts amount and tax, gift reversal, discount totals and gross
                ' totals are all skipped, and the row amount goes straight into htimpTot.
                If Not ObjCausale.InvertiImportoImposta Then
                    If objriga.Omaggio Then
                        'recupero qiva storno oomaggio
                        If Trim(AssoggettamentoFiscale.CodXStornoOmaggio) <> "" Then
                            ' The reversal code comes from the record's own CodXStornoOmaggio. If
                            ' that is blank, it comes from the CodXStornoOmaggio of the record
                            ' named by CodXOmaggio.
                            CodSte = Trim(AssoggettamentoFiscale.CodXStornoOmaggio)
                        ElseIf Trim(AssoggettamentoFiscale.CodXOmaggio) <> "" Then
                            If Not htAssFisc.ContainsKey(AssoggettamentoFiscale.CodXOmaggio) Then Throw New Exception("er_AssoggettamentoFiscale_" & AssoggettamentoFiscale.CodXOmaggio)
                            AssoggettamentoFiscaleOmaggio = htAssFisc(AssoggettamentoFiscale.CodXOmaggio)
                            CodSte = Trim(AssoggettamentoFiscaleOmaggio.CodXStornoOmaggio)
                        End If
                        ' A gift row with no reversal code is an error. The exception message
                        ' carries the row key, not the VAT code.
                        If Trim(CodSte) = "" Then 'Il controllo non e specifico per l'omaggio, bisogna scegliere un nome parlante piu specifico
                            Throw New Exception("er_IvaStorOmaggio_" & objriga.Chiave)
                        Else
                            ' The negated amount is stored under "OMAG-" plus the reversal code.
                            ' Later passes strip the prefix, so that entry's tax cancels the gift
                            ' row's tax. For example, +100 at 22% and -100 give 22.00 - 22.00 = 0.
                            If htimp.ContainsKey("OMAG-" & CodSte) Then
                                htimp("OMAG-" & CodSte) += importoImposta * -1
                                htva("OMAG-" & CodSte) += importoVa * -1
                            Else
                                htimp.Add("OMAG-" & CodSte, importoImposta * -1)
                                htva.Add("OMAG-" & CodSte, importoVa * -1)
                            End If
                        End If
                    End If

                    'ESTRAGGO SPLIT PAYMENT
                    '2020.02.01 modifica
                    Dim importoSplit As Decimal = 0
                    Dim importoVaSplit As Decimal = 0
                    ' importoTotaleSP sums the rounded discount shares of all rows and ends up in
                    ' the header's VaScontoPag.
                    If objFatPro.ScontoPagamento > 0 Then
                        importoSplit = Math.Round(objriga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
                        importoTotaleSP += importoSplit
                        importoVaSplit = Math.Round(objriga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
                        importoTotaleSPVa += importoVaSplit
                    End If

                    If htimpTot.ContainsKey(AssoggettamentoFiscale.Codice) Then
                        htimpTot(AssoggettamentoFiscale.Codice) += importoImposta
                        htvaTot(AssoggettamentoFiscale.Codice) += importoVa
                    Else
                        htimpTot.Add(AssoggettamentoFiscale.Codice, importoImposta)
                        htvaTot.Add(AssoggettamentoFiscale.Codice, importoVa)
                    End If
                    ' CodSte was set above for gift rows, so this reuses the same "OMAG-" key as
                    ' htimp.
                    If objriga.Omaggio Then
                        If htimpTot.ContainsKey("OMAG-" & CodSte) Then
                            htimpTot("OMAG-" & CodSte) += importoImposta * -1
                            htvaTot("OMAG-" & CodSte) += importoVa * -1
                        Else
                            htimpTot.Add("OMAG-" & CodSte, importoImposta * -1)
                            htvaTot.Add("OMAG-" & CodSte, importoVa * -1)
                        End If
                    End If
                End If

                'FINE ESTRAGGO SPLIT PAYMENT

                If ObjCausale.InvertiImportoImposta Then
                    If htimpTot.ContainsKey(AssoggettamentoFiscale.Codice) Then
                        htimpTot(AssoggettamentoFiscale.Codice) += importoImposta
                        htvaTot(AssoggettamentoFiscale.Codice) += importoVa
                    Else
                        htimpTot.Add(AssoggettamentoFiscale.Codice, importoImposta)
                        htvaTot.Add(AssoggettamentoFiscale.Codice, importoVa)
                    End If
                Else
                    ' Gift rows add to TotaleOmaggi instead of the gross totals, so Totale and
                    ' TotaleValAzienda include only non-gift rows. Under the inverting reason,
                    ' both stay 0.
                    If Not objriga.Omaggio Then
                        TotaleConIva += Math.Round(objriga.VaTot, 2, MidpointRounding.AwayFromZero)
                        TotaleConIvaVa += Math.Round(objriga.VaTotVa, 2, MidpointRounding.AwayFromZero)

                    Else
                        TotaleOmaggi += Math.Round(objriga.VaTotVa, 2, MidpointRounding.AwayFromZero)
                    End If
                End If

            Next

            'TOTALE IMPOSTE 

            Dim codiceIvaKey As String = ""

            Dim importoSplitO As Decimal = 0
            Dim importoVaSplitO As Decimal = 0
            Dim importoImpostaO As Decimal = 0
            Dim importoImpostaOVa As Decimal = 0
            Dim Omaggio As Boolean = False

            Dim TotaleSenzaIva As Decimal = 0
            Dim TotaleSenzaIvaVa As Decimal = 0
            Dim ivacalcolataImportoImposta As Decimal = 0
            Dim ivacalcolataImportoImpostaVa As Decimal = 0

            ' This pass walks htimp with the same key handling and tax rules as the pass over
            ' htimpTot below.
            For Each de As DictionaryEntry In htimp

                ' Gift keys split on "-" into "OMAG" and the reversal code, so element 1 is the
                ' VAT code to look up. Plain keys are used whole.
                If de.Key.ToString.Split("-").Length > 1 Then
                    codiceIvaKey = de.Key.ToString.Split("-")(1)
                    Omaggio = True
                Else
                    codiceIvaKey = de.Key
                    Omaggio = False
                End If

                importoImposta = de.Value
                importoVa = htva(de.Key)

                ' Under the inverting reason, the grouped amount is the tax itself and the base is
                ' zeroed, so the rate is never applied.
                If ObjCausale.InvertiImportoImposta Then
                    importoImpostaO = importoImposta
                    importoImpostaOVa = importoVa

                    importoImposta = 0
                    importoVa = 0
                End If

                TotaleSenzaIva += importoImposta
                TotaleSenzaIvaVa += importoVa


                If Not htAssFisc.ContainsKey(codiceIvaKey) Then Throw New Exception("er_AssoggettamentoFiscale_" & codiceIvaKey)
                AssoggettamentoFiscale = htAssFisc(codiceIvaKey)

                If Not ObjCausale.InvertiImportoImposta Then
                    If AssoggettamentoFiscale.ReverseCharge OrElse AssoggettamentoFiscale.NoIva Then
                        importoImpostaO = 0
                        importoImpostaOVa = 0
                    Else
                        importoImpostaO = Math.Round(importoImposta / 100 * AssoggettamentoFiscale.Aliquota, 2, MidpointRounding.AwayFromZero)
                        importoImpostaOVa = Math.Round(importoVa / 100 * AssoggettamentoFiscale.Aliquota, 2, MidpointRounding.AwayFromZero)

                    End If
                End If

                If AssoggettamentoFiscale.SplitPayment > 0 Then
                    importoSplitO = importoImpostaO / 100 * AssoggettamentoFiscale.SplitPayment
                    importoVaSplitO = importoImpostaOVa / 100 * AssoggettamentoFiscale.SplitPayment
                End If

                importoImpostaO = importoImpostaO - importoSplitO
                importoImpostaOVa = importoImpostaOVa - importoVaSplitO

            Next

            Dim totImpostaOmaggio As Decimal = 0
            Dim totImpostaSplit As Decimal = 0
            Dim totImpostaOmaggioVa As Decimal = 0
            Dim totImpostaSplitVa As Decimal = 0
            Dim CodiceIvaKeySplit As String = ""

            ' This pass produces the header tax totals. For each grouped amount, it looks up the
            ' subjection record, computes the tax, and separates the split-payment share.
            For Each de As DictionaryEntry In htimpTot
                Omaggio = False
                ' The split shares are reset on every key, so a code without split payment does
                ' not carry the previous key's share.
                importoSplitO = 0 : importoVaSplitO = 0
                codiceIvaKey = de.Key

                ' For example, "OMAG-X" becomes "X", and the entry is then taxed like any other
                ' negative amount.
                If Trim(codiceIvaKey).StartsWith("OMAG-") Then
                    codiceIvaKey = Trim(codiceIvaKey).Replace("OMAG-", "")
                    Omaggio = True
                End If

                importoImposta = de.Value
                importoVa = htvaTot(de.Key)

                If ObjCausale.InvertiImportoImposta Then
                    importoImpostaO = importoImposta
                    importoImpostaOVa = importoVa
                    importoImposta = 0
                    importoVa = 0
                End If

                If Not htAssFisc.ContainsKey(codiceIvaKey) Then Throw New Exception("er_AssoggettamentoFiscale_" & codiceIvaKey)
                AssoggettamentoFiscale = htAssFisc(codiceIvaKey)

                If Not ObjCausale.InvertiImportoImposta Then
                    ' Reverse-charge and no-VAT codes contribute zero tax.
                    If AssoggettamentoFiscale.ReverseCharge OrElse AssoggettamentoFiscale.NoIva Then
                        importoImpostaO = 0
                        importoImpostaOVa = 0
                    Else
                        ' The tax is the base times the rate divided by 100, rounded to 2 places
                        ' away from zero. For example, 120.02 at 22 gives 26.4044 → 26.40.
                        importoImpostaO = Math.Round(importoImposta / 100 * AssoggettamentoFiscale.Aliquota, 2, MidpointRounding.AwayFromZero)
                        importoImpostaOVa = Math.Round(importoVa / 100 * AssoggettamentoFiscale.Aliquota, 2, MidpointRounding.AwayFromZero)
                    End If
                End If

                ' The split share is a percentage of the tax and is not rounded here. For example,
                ' 26.40 at 100 moves all 26.40 to split and leaves 0. At 50 it gives 13.20 and
                ' 13.20.
                If AssoggettamentoFiscale.SplitPayment > 0 Then
                    importoSplitO = importoImpostaO / 100 * AssoggettamentoFiscale.SplitPayment
                    importoVaSplitO = importoImpostaOVa / 100 * AssoggettamentoFiscale.SplitPayment
                End If

                importoImpostaO = importoImpostaO - importoSplitO
                importoImpostaOVa = importoImpostaOVa - importoVaSplitO

                ' totImpostaOmaggio holds the net tax of all keys, gift reversals included, not
                ' just gift tax.
                totImpostaSplit += importoSplitO
                totImpostaOmaggio += importoImpostaO
                totImpostaSplitVa += importoVaSplitO
                totImpostaOmaggioVa += importoImpostaOVa
            Next

            ' Only the tax totals are rounded here. The split total is written unrounded.
            totImpostaOmaggio = Math.Round(totImpostaOmaggio, 2, MidpointRounding.AwayFromZero)
            totImpostaOmaggioVa = Math.Round(totImpostaOmaggioVa, 2, MidpointRounding.AwayFromZero)

            'scrivo su oggetto testata i totali
            objFatPro.TotaleImposte = totImpostaOmaggio
            objFatPro.TotaleImpSplit = totImpostaSplit
            objFatPro.Totale = TotaleConIva
            objFatPro.TotaleValAzienda = TotaleConIvaVa
            objFatPro.VaScontoPag = importoTotaleSP

            Return True

        Catch ex As Exception
            ' Any exception, including the coded "er_..." ones thrown above, is logged and
            ' reported only as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its whole transaction. It opens two connections on the company database, starts the
    ''' transaction on DBdataread, and commits only if the six-argument overload succeeds.
    ''' </summary>
    Public Function AggiornaTestataFatturaProforma(ByVal ChiaveFattura As Integer, ByVal aggTariffaDogan As Boolean, ByVal AggiornaPesiColli As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataread As New OdbcConnection
        Dim DBdatatran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataread.ConnectionString = Login.DBAziendaString
            DBdataread.Open()

            DBdatatran = DBdataread.BeginTransaction

            ' The connection holding the transaction is passed in the first (write) position and
            ' the other connection in the third (read) position. The argument order therefore
            ' swaps the local names.
            If Not AggiornaTestataFatturaProforma(DBdataread, DBdatatran, DBdata, ChiaveFattura, aggTariffaDogan, AggiornaPesiColli) Then Throw New Exception("er_AggiornaTestataFatturaProforma")

            DBdatatran.Commit()

            DBdataread.Close()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdatatran stays Nothing if opening either connection fails. In that case there is
            ' nothing to roll back.
            If Not DBdatatran Is Nothing Then DBdatatran.Rollback()
            Return False
        Finally
            ' The Finally closes whatever is still open, after either a commit or a rollback.
            If DBdataread.State <> ConnectionState.Closed Then DBdataread.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's connection and transaction and opens only its own read connection.
    ''' It never commits or rolls back, so on False the caller must undo its transaction.
    ''' </summary>
    Public Function AggiornaTestataFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal aggTariffaDogan As Boolean, ByVal AggiornaPesiColli As Boolean) As Boolean
        Dim DBdataread As New OdbcConnection

        Try
            DBdataread.ConnectionString = Login.DBAziendaString
            DBdataread.Open()

            ' The caller's connection and transaction go first and the new read connection third.
            If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, DBdataread, ChiaveFattura, aggTariffaDogan, AggiornaPesiColli) Then Throw New Exception("er_AggiornaTestataFatturaProforma")

            DBdataread.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is left untouched here. Only the local read connection is closed, by
            ' the Finally.
            Return False
        Finally
            If DBdataread.State <> ConnectionState.Closed Then DBdataread.Close()
        End Try
    End Function

End Class
