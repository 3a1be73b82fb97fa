' Turns invoices into accounting registrations in an external ledger. The private function takes
' one supplier invoice and works only on connections and transactions passed in by the caller. It
' reads master data through the read-only connection and writes rows through the
' WinLine_InsertTranReg helpers on DBDest/DBDestTran. It writes one supplier row, then a cost row
' and a cost-centre row for each account, cost-centre and VAT-code group, then the instalment
' rows. The public function opens its own ERP connection and transaction and creates an ASCII
' export file. It hands the row work to EvteBex_TransferToContabilita_Row, then commits, or rolls
' back on any exception.
Imports PWKernel
Imports System.IO
Imports System.Text
Imports TelnoVan.TelnoVan
Namespace Global.PWKernel
Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Every failure is raised as a coded exception message, logged and turned into False, and
    ''' nothing here commits or rolls back DBDestTran, so the caller owns the outcome.
    ''' contaRegistrazioni becomes the movement number of every row written for this invoice.
    ''' </summary>
    Private Function GARROREL_WinLine_TransferToContabilita_For_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDest As Odbc.OdbcConnection, ByRef DBDestTran As Odbc.OdbcTransaction, ByRef DbdataRead As Odbc.OdbcConnection, TestataFattura As FunzioniFattureFornitore.TestataFatturaFornitore, contaRegistrazioni As Integer, HashCausaliAcquisto As SortedList, HashAssoggettamentoFiscale As SortedList, HashConvImp As Hashtable, HashconvValute As Hashtable) As Boolean
        Try
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim FunzioniModPag As New FunzioniModalitaPagamento(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            Dim FunzioniDDT As New FunzioniDDTFornitore(Login)

            ' An empty Codice after trimming counts as "not found" and aborts the whole invoice;
            ' it also ensures the code has at least one character for the Substring calls below.
            Dim AnagraficaFornitore As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DbdataRead, TestataFattura.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (AnagraficaFornitore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.CodiceElemento)
            Dim ParamFinFornitore As FunzioniElementi.ParametriFinanziari = AnagraficaFornitore.AttributiFinanziari
            If (ParamFinFornitore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaPfin_" & AnagraficaFornitore.Codice)
            Dim ContoFornitore As String = ""
            'il conto del fornitore ora vediamo da dove lo prendiamo
            If (ParamFinFornitore.ContoStandard & "").Trim <> "" Then
                ContoFornitore = ParamFinFornitore.ContoStandard
            Else
                Select Case Login.Azienda
                    Case "GARROREL"
                        If AnagraficaFornitore.Tipo = "FORNITORE" Then
                            ' Inserts "O" after the first character of the element code, e.g.
                            ' "F123" becomes "FO123"; for element types other than FORNITORE,
                            ' ContoFornitore stays empty.
                            ContoFornitore = AnagraficaFornitore.Codice.Substring(0, 1) & "O" & AnagraficaFornitore.Codice.Substring(1, AnagraficaFornitore.Codice.Length - 1)
                        End If
                    Case Else
                        ' Any other company with no standard account uses the invoice's element
                        ' code as the supplier account.
                        ContoFornitore = TestataFattura.CodiceElemento
                End Select
            End If

            'recuperiamo la modalità di pagamento
            Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento = FunzioniModPag.RecuperaModalitaPagamento(DbdataRead, TestataFattura.ModalitaPagamento, False)
            ' The payment method is only used later, when the invoice has no stored instalments
            ' and they must be computed.
            If (ModalitaPagamento.Codice & "").Trim = "" Then Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)

            Dim imponibileTot As Decimal = 0
            Dim ImponibileTotale As Decimal = 0

            'prendere tutte le righe e definire l'hashtable per il conto contabile
            Dim ElencoRighe As ArrayList = FunzioniFattureFornitore.RecuperaRigheFatturaFornitore(DBdata, DBdataTran, TestataFattura.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            ' Two-level grouping: the outer key is "account,costcentre" and the inner Hashtable
            ' maps VAT code to the summed VaTot; HashInt is reused as a working reference to the
            ' current inner table.
            Dim Hash As New Hashtable
            Dim HashInt As New Hashtable

            If Not ElencoRighe Is Nothing Then
                For Each RigaFattura As FunzioniFattureFornitore.RigaFattura In ElencoRighe
                    ' Comment rows are skipped here, so they feed neither the groups nor
                    ' ImponibileTotale.
                    If RigaFattura.TipoRiga <> TipoRigaCicloAttivo.Commento Then
                        Dim ContoSt As String = ""
                        Dim CentroCosto As String = ""

                        ' Every other row must point to a DDT, because its cost centre comes from
                        ' that DDT's purchase causale in HashCausaliAcquisto; a missing causale or
                        ' empty cost centre aborts.
                        If Not RigaFattura.ChiaveDDT > 0 Then Throw New Exception("er_kDDT_x_causale_" & RigaFattura.Chiave)
                        'recuperiamo il ddt legato alla riga (ancora una volta ddt non come elemento a se stante )
                        Dim AnagraficaDDt As FunzioniDDTFornitore.TestataDDTFornitore = FunzioniDDT.RecuperaTestataDDTFornitore(DbdataRead, RigaFattura.ChiaveDDT)
                        If AnagraficaDDt.Chiave <= 0 Then Throw New Exception("ER_RecuperaTestataDDTFornitore_" & RigaFattura.ChiaveDDT)
                        Dim CausaleDDT As FunzioniAnagrafiche.CausaleAcquisto = Nothing
                        If HashCausaliAcquisto.ContainsKey(AnagraficaDDt.Causale) Then
                            CausaleDDT = HashCausaliAcquisto(AnagraficaDDt.Causale)
                        Else
                            Throw New Exception("er_HashCausaliAcquisto_" & AnagraficaDDt.Causale)
                        End If
                        CentroCosto = CausaleDDT.CentroDiCosto

                        If CentroCosto = "" Then Throw New Exception("er_CentroDiCosto_" & RigaFattura.Chiave)

                        'recuperiamo il conto contabile in base al tipo riga
                        Select Case RigaFattura.TipoRiga
                            Case TipoRigaCicloAttivo.Prodotto
                                Dim AnagraficaProdotto As FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DbdataRead, RigaFattura.Prodotto, False, False)
                                If (AnagraficaProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaFattura.Prodotto)
                                If AnagraficaProdotto.ContoStandardAcquisti <> "" Then
                                    ContoSt = AnagraficaProdotto.ContoStandardAcquisti
                                Else
                                    If AnagraficaProdotto.ClasseMerceologica <> "" Then ContoSt = (Utility.GetCodeValue(Login.DBAziendaString, "an_prod_clsme", AnagraficaProdotto.ClasseMerceologica, "CODICE", "CONTOSTANDARDACQUISTI", True, Nothing, "") & "").ToString.Trim
                                End If
                            Case TipoRigaCicloAttivo.Servizio
                                ContoSt = "900003"
                            Case TipoRigaCicloAttivo.VoceDiSpesa
                                Dim AnagraficaVspesa As FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DbdataRead, RigaFattura.Prodotto)
                                If (AnagraficaVspesa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & RigaFattura.Prodotto)
                                If AnagraficaVspesa.ContoStandardAcquisti <> "" Then
                                    ContoSt = AnagraficaVspesa.ContoStandardAcquisti
                                Else
                                    If AnagraficaVspesa.ClasseMerceologica <> "" Then ContoSt = (Utility.GetCodeValue(Login.DBAziendaString, "an_prod_clsme", AnagraficaVspesa.ClasseMerceologica, "CODICE", "CONTOSTANDARDACQUISTI", True, Nothing, "") & "").ToString.Trim
                                End If
                            Case TipoRigaCicloAttivo.Commento
                                ContoSt = "901014"
                        End Select

                        ' A row left without an account aborts the invoice instead of being
                        ' grouped under an empty key.
                        If ContoSt = "" Then Throw New Exception("ER_ContoStandard_Riga_" & RigaFattura.Chiave)

                        'contruire la hash
                        If Hash.ContainsKey(ContoSt & "," & CentroCosto) Then

                            HashInt = Hash(ContoSt & "," & CentroCosto)
                            If HashInt.ContainsKey(RigaFattura.CodiceIva) Then
                                HashInt(RigaFattura.CodiceIva) += RigaFattura.VaTot
                            Else
                                HashInt.Add(RigaFattura.CodiceIva, RigaFattura.VaTot)
                            End If
                        Else
                            HashInt = New Hashtable
                            HashInt.Add(RigaFattura.CodiceIva, RigaFattura.VaTot)
                            Hash.Add(ContoSt & "," & CentroCosto, HashInt)
                        End If

                        ' ImponibileTotale sums the taxable amount of every non-comment row, for
                        ' the check against the header total.
                        ImponibileTotale += RigaFattura.VaTot
                    End If
                Next
            End If

            ' Rows are written only when the row sum equals the header ValoreTotale exactly, as a
            ' Decimal comparison with no tolerance; otherwise the invoice fails with er_TotFatRic.
            If TestataFattura.ValoreTotale = ImponibileTotale Then
                'ora costruire le righe di contabilita, e scrivere
                Dim Causale As String = "FA"

                Dim DataDocumento As Integer = TestataFattura.Data
                Dim ConfermaFatt As String = ""

                Dim Conto As String = ContoFornitore
                ' The supplier row carries the gross total, taxable plus taxes, e.g. 1000 + 220 =
                ' 1220.
                Dim ImponibileEuro As Decimal = TestataFattura.ValoreTotale + TestataFattura.Totaleimposte

                Dim CausaleMov As Integer = contaRegistrazioni
                ' "B" is the default; it becomes "V" only when the invoice currency differs from
                ' the company currency.
                Dim DareAvere As String = "B"
                Dim IdMovimento As Integer = CausaleMov
                Dim NumeroRegistrazione As Integer = 1
                Dim ProgrImposta As Integer = 0
                Dim CodImposta As String = "0"
                Dim ImportoImposta As Decimal = 0
                Dim Cambio As Integer = 0
                Dim ImponibileVal As Decimal = 0

                ' In a foreign currency, ImponibileVal keeps the original gross amount and
                ' ImponibileEuro gets the converted one. A zero rate returned in cambioVal aborts.
                ' Cambio comes from HashconvValute when present, otherwise it stays 0.
                If Login.ValutaAzienda <> TestataFattura.Valuta Then
                    If HashconvValute.ContainsKey(TestataFattura.Valuta & "") Then
                        Cambio = HashconvValute(TestataFattura.Valuta & "")
                    End If
                    DareAvere = "V"
                    Dim cambioVal As Decimal = 0
                    ImponibileVal = ImponibileEuro
                    ImponibileEuro = Utility.CambioValuta(DbdataRead, Login.ValutaAzienda, TestataFattura.Valuta, TestataFattura.Data, ImponibileVal, cambioVal)
                    If cambioVal = 0 Then Throw New Exception("er_CambioUtilizzato")
                End If

                Dim Note As String = "Fattura N. " & TestataFattura.Numero
                ' The converted supplier amount is kept so that the last cost row can absorb the
                ' conversion remainder.
                Dim ImponibileFornitore As Decimal = ImponibileEuro
                ' The last argument is characters 5–6 of the yyyyMMdd date, e.g. 20240315 gives 3.
                ' This row is registration number 1, and cost rows continue from 2.
                If Not WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_FOR", Causale, DataDocumento, ConfermaFatt, Conto, ImponibileEuro, CausaleMov, NumeroRegistrazione, ProgrImposta, CodImposta, ImportoImposta, TestataFattura.Numero, TestataFattura.Numero, Cambio, ImponibileVal, Nothing, DareAvere, CausaleMov, Note, Integer.Parse(TestataFattura.Data.ToString.Substring(4, 2))) Then
                    Throw New Exception("er_InsertTranMesoReg")
                End If

                Dim ImponibileEuroTot As Decimal = 0
                Dim ImponibileConvTot As Decimal = 0
                Dim Variazione As Decimal = 0
                If Not Hash Is Nothing Then
                    Dim NumeroRigheCTIva As Integer = 0
                    ' Hashtable enumeration order is not defined, so the "last" group and VAT
                    ' entry, detected by the counters, is whichever one the enumeration yields
                    ' last.
                    For Each VoceHash As DictionaryEntry In Hash
                        NumeroRigheCTIva += 1
                        'bisogna scorrere anche l'hasht interna (iva)
                        HashInt = VoceHash.Value
                        Dim contatoreIva As Integer = 0
                        For Each VoceHashInt As DictionaryEntry In HashInt
                            contatoreIva += 1
                            Dim importo As Decimal = VoceHashInt.Value
                            Dim ImportoIva As Decimal = 0
                            If HashAssoggettamentoFiscale.ContainsKey(VoceHashInt.Key) Then
                                ImportoIva = HashAssoggettamentoFiscale(VoceHashInt.Key).Aliquota
                            Else
                                Throw New Exception("er_AssoggettamentoFiscale_" & VoceHashInt.Key)
                            End If
                            ' VAT is computed on each group's summed taxable amount and rounded to
                            ' two decimals away from zero: 150 at 22 gives 33.00; 30.25 at 10
                            ' gives 3.025, rounded to 3.03.
                            Dim importoIvaCalc As Decimal = Math.Round(importo / 100 * ImportoIva, 2, MidpointRounding.AwayFromZero)

                            ' The key is split back on the comma, so part 0 is the account and
                            ' part 1 the cost centre.
                            Dim contoS As String = VoceHash.Key.ToString.Split(","c)(0)
                            Dim CentroCostoHash As String = VoceHash.Key.ToString.Split(","c)(1)

                            '2. Ricerca voce di costo per conto contatbile
                            Dim QueryCost As String = "SELECT c011 FROM v005 WHERE c002 = ? AND mesoyear=" & 1368 + (Integer.Parse(TestataFattura.Data.ToString.Substring(0, 4)) - 2014) * 12 & " AND mesocomp=?"
                            Dim CommandRefVC As New Odbc.OdbcCommand(QueryCost, DBDest, DBDestTran)
                            CommandRefVC.Parameters.AddWithValue("@c002", contoS)
                            CommandRefVC.Parameters.AddWithValue("@mesocomp", Login.Azienda)
                            Dim VoceCosto As String = (CommandRefVC.ExecuteScalar & "").Trim
                            If VoceCosto = "" Then Throw New Exception("er_VoceDiCosto_CONTOSTANDARD_" & contoS)

                            DataDocumento = TestataFattura.Data
                            ConfermaFatt = contoS
                            ' The cost row carries its account in ConfermaFatt with Conto empty;
                            ' Conto goes back to the supplier account for the cost-centre row.
                            Conto = ""
                            ImponibileEuro = importo + importoIvaCalc
                            ImponibileEuroTot += ImponibileEuro
                            ' Variazione is computed only on the final inner entry of the final
                            ' group and stays 0 before that, so the ±0.02 check and the adjustment
                            ' below act on the last row only. Example: 1220 expected against
                            ' 1219.99 summed gives 0.01, added to that row.
                            If NumeroRigheCTIva = Hash.Count AndAlso contatoreIva = HashInt.Count Then
                                Variazione = TestataFattura.ValoreTotale + TestataFattura.Totaleimposte - ImponibileEuroTot
                            End If
                            If Variazione < -0.02 OrElse Variazione > 0.02 Then Throw New Exception("er_Differenza_Arrotondamento_Eccessivo_" & TestataFattura.Chiave)

                            CausaleMov = contaRegistrazioni
                            DareAvere = "B"
                            IdMovimento = CausaleMov
                            NumeroRegistrazione = NumeroRegistrazione + 1
                            ' A VAT code with no mapping in HashConvImp aborts the invoice.
                            If HashConvImp.ContainsKey(VoceHashInt.Key) Then
                                ProgrImposta = HashConvImp(VoceHashInt.Key)
                            Else
                                Throw New Exception("er_HashConvImp_" & VoceHashInt.Key)
                            End If

                            '3. Ricerca conto di costo da voce di costo
                            QueryCost = "SELECT c005 FROM v005 WHERE c002 = ? AND mesoyear=" & 1368 + (Integer.Parse(TestataFattura.Data.ToString.Substring(0, 4)) - 2014) * 12 & " AND mesocomp=?"
                            CommandRefVC = New Odbc.OdbcCommand(QueryCost, DBDest, DBDestTran)
                            CommandRefVC.Parameters.AddWithValue("@c002", contoS)
                            CommandRefVC.Parameters.AddWithValue("@mesocomp", Login.Azienda)
                            CodImposta = (CommandRefVC.ExecuteScalar & "").Trim
                            If CodImposta = "" Then Throw New Exception("er_CodiceImposta_CONTOSTANDARD_" & contoS)

                            ImportoImposta = importoIvaCalc
                            ' ImportoRiga is the gross amount of the cost row and ImportoCo the
                            ' taxable part for the cost-centre row; both absorb the rounding
                            ' difference.
                            Dim ImportoRiga As Decimal = ImponibileEuro + Variazione
                            Dim ImportoCo As Decimal = importo + Variazione
                            ' Each row is converted on its own, but the last one is forced to
                            ' ImponibileFornitore minus the converted sum so far. Converted cost
                            ' rows therefore add up exactly to the converted supplier row despite
                            ' per-row rounding. ImportoCo is then the converted gross minus the
                            ' converted VAT.
                            If Login.ValutaAzienda <> TestataFattura.Valuta Then
                                Dim cambioVal As Decimal = 0
                                ImponibileVal = ImportoRiga
                                ImportoRiga = Utility.CambioValuta(DbdataRead, Login.ValutaAzienda, TestataFattura.Valuta, TestataFattura.Data, ImponibileVal, cambioVal)
                                If cambioVal = 0 Then Throw New Exception("er_CambioUtilizzato")
                                If NumeroRigheCTIva = Hash.Count AndAlso contatoreIva = HashInt.Count Then ImportoRiga = ImponibileFornitore - ImponibileConvTot
                                ImponibileConvTot += ImportoRiga
                                ImportoImposta = Utility.CambioValuta(DbdataRead, Login.ValutaAzienda, TestataFattura.Valuta, TestataFattura.Data, importoIvaCalc, cambioVal)
                                ImportoCo = ImportoRiga - ImportoImposta
                            End If

                            If Not WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_FOR", Causale, DataDocumento, ConfermaFatt, Conto, ImportoRiga, CausaleMov, NumeroRegistrazione, ProgrImposta, CodImposta, ImportoImposta, TestataFattura.Numero, TestataFattura.Numero, Cambio, ImponibileVal, Nothing, "B", CausaleMov, "", Integer.Parse(TestataFattura.Data.ToString.Substring(4, 2))) Then
                                Throw New Exception("er_InsertTranMesoReg")
                            End If

                            Conto = ContoFornitore

                            'scrivere le righe che compongono il calcolo delle imposte
                            If Not WinLine_InsertTranReg_Co(DBDest, DBDestTran, "TRANS_REG_FOR_CO", CentroCostoHash, VoceCosto, ImportoCo, CStr(CausaleMov), Conto, NumeroRegistrazione, Nothing, TestataFattura.Data) Then
                                Throw New Exception("er_InsertTranMesoReg")
                            End If
                        Next
                    Next
                End If

                'INSERIMENTO SCADENZE =================================================================================================================================
                Dim Rata As Integer = 1

                ' Stored instalments come first; each one gets a 1-based Rata number and the days
                ' from the invoice date to the due date, e.g. 20240115 to 20240214 gives 30.
                Dim ElencoScadenze As ArrayList = FunzioniFattureFornitore.RecuperaListaScadenzeFatturaFornitore(DBdata, DBdataTran, TestataFattura.Chiave)
                If Not ElencoScadenze Is Nothing AndAlso ElencoScadenze.Count > 0 Then
                    For Each ScadenzaFattura As FunzioniFattureFornitore.ScadenzaFatturaFornitore In ElencoScadenze
                        'scrivere le scadenze
                        Dim DataScadenza As String = ScadenzaFattura.DataScadenza.ToString
                        ' Both dates are stored as yyyyMMdd integers, so a value that isn't eight
                        ' valid digits makes ParseExact throw and aborts the invoice.
                        Dim DataScad As DateTime = DateTime.ParseExact(DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                        Dim dataFat As DateTime = DateTime.ParseExact(TestataFattura.Data.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo)

                        Dim diff As Integer = (DataScad - dataFat).Days
                        Dim ConfScad As String = ContoFornitore
                        Dim Imp As Decimal = ScadenzaFattura.Importo

                        'original esiste una data di fatturazione ed una data di valuta

                        If Not WinLine_InsertTranReg_Ft(DBDest, DBDestTran, "TRANS_REG_FOR_FT", TestataFattura.Numero, Rata, Imp, CausaleMov, diff, TestataFattura.Data, "", 0, ConfScad, Nothing, Note, Cambio, Decimal.Zero) Then
                            Throw New Exception("er_InsertTranMesoReg_Ft")
                        End If
                        Rata += 1

                    Next
                Else
                    'tentare di ricostruirne una parvenza
                    'utilizzare la modalità di pagamento per tentare di ricostruirle
                    ElencoScadenze = FunzioniModPag.CalcoloScadenze(DbdataRead, TestataFattura.Data, ModalitaPagamento, TestataFattura.ValoreTotale - TestataFattura.TotaleAcconto, TestataFattura.Totaleimposte, ParamFinFornitore, 0, 0)

                    If Not ElencoScadenze Is Nothing AndAlso ElencoScadenze.Count > 0 Then
                        For Each Scadenza As FunzioniModalitaPagamento.Scadenza In ElencoScadenze
                            'scrivere le scadenze
                            Dim DataScadenza As String = Scadenza.DataScadenza.ToString
                            Dim DataScad As DateTime = DateTime.ParseExact(DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                            Dim dataFat As DateTime = DateTime.ParseExact(TestataFattura.Data.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo)

                            Dim diff As Integer = (DataScad - dataFat).Days
                            Dim ConfScad As String = ContoFornitore
                            Dim Imp As Decimal = Scadenza.ValoreRata + Scadenza.ValoreIva

                            'original esiste una data di fatturazione ed una data di valuta

                            If Not WinLine_InsertTranReg_Ft(DBDest, DBDestTran, "TRANS_REG_FOR_FT", TestataFattura.Numero, Rata, Imp, CausaleMov, diff, TestataFattura.Data, "", 0, ConfScad, Nothing, Note, Cambio, Decimal.Zero) Then
                                Throw New Exception("er_InsertTranMesoReg_Ft")
                            End If
                            Rata += 1

                        Next
                    End If
                End If
                'FINE INSERIMENTO SCADENZE =================================================================================================================================
            Else
                Throw New Exception("er_TotFatRic_" & TestataFattura.Chiave)
            End If

            Return True
        Catch ex As Exception
            ' The exception is logged under a fixed tag, and the caller only sees False.
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exports the invoices listed in ElencoFatture to a file. On success IndirizzoFile receives
    ''' the file path and the ERP transaction is committed. Errore is passed by reference straight
    ''' to the row routine, which fills it.
    ''' </summary>
    Public Function EvteBex_TransferToContabilita(ByRef DBdataRead As Odbc.OdbcConnection, ElencoFatture As String, ByRef Errore As String, ByRef IndirizzoFile As String, ListaKFattBollo As String) As Boolean
        Dim Dberp As New Odbc.OdbcConnection
        Dim DBerpTran As Odbc.OdbcTransaction = Nothing
        Try
            Dberp.ConnectionString = Login.DBAziendaString
            Dberp.Open()
            DBerpTran = Dberp.BeginTransaction

            ' Sales causali and fiscal-subjection tables are loaded once through the read
            ' connection and shared by every exported row.
            Dim HashCausaliVendita As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBdataRead, "")
            Dim HashAssoggettamentoFiscale As SortedList = FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBdataRead)

            Dim TipoScadenziario As String = "30"
            ' The file is named "IM" + "000030" + ".D" in the generic path. An existing file is
            ' deleted first, because FileMode.CreateNew fails when the file already exists.
            Dim Indirizzo As String = Utility.CreatePath(TypePath.Generic, "GENERIC", "", "", 0, "") & "IM" & TipoScadenziario.PadLeft(6, "0"c) & ".D"
            If New FileInfo(Indirizzo).Exists Then File.Delete(Indirizzo)
            Dim fileStream As New FileStream(Indirizzo, FileMode.CreateNew, IO.FileAccess.Write)
            ' With ASCII encoding, characters outside ASCII are written as '?' in the file.
            Dim myWriter As New StreamWriter(fileStream, Encoding.ASCII)

            ' On failure the writer is closed before throwing so the file handle is released; the
            ' partly written file stays on disk.
            If Not EvteBex_TransferToContabilita_Row(Dberp, DBerpTran, DBdataRead, myWriter, Errore, ElencoFatture, HashCausaliVendita, HashAssoggettamentoFiscale, TipoScadenziario, ListaKFattBollo) Then
                myWriter.Close()
                Throw New Exception("er_EvteBex_TransferToContabilita_Row")
            End If

            myWriter.Close()
            IndirizzoFile = Indirizzo


            ' The commit happens only after the file has been fully written and closed.
            DBerpTran.Commit()
            Dberp.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback runs only if the transaction was begun; when Open fails, DBerpTran is
            ' still Nothing.
            If DBerpTran IsNot Nothing Then DBerpTran.Rollback()
            Return False
        Finally
            ' Closes the connection on the failure path whenever its state is not Closed; on
            ' success it was already closed before returning.
            If Dberp.State <> 0 Then Dberp.Close()
        End Try
    End Function

End Class
End Namespace
