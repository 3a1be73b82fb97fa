' Builds a fixed-width text export of sales invoices, and adds two helpers that check an invoice's
' causal and update an AS400 ledger table. EvteBex_TransferToContabilita_Row walks a
' comma-separated list of invoice keys inside the caller's transaction. For each invoice it may
' call ApplicaBolloVirtuale, updates and re-reads the header, and loads customer and payment data.
' It then sums row amounts per VAT code, emits one D30 record plus a D31/D33 pair per VAT code,
' and flags the invoice as sent. The records are collected in memory, framed by I/F/E/C records
' that carry counts and a send number, and written as one line, with the send counter saved last.
' None of these methods commits or rolls back; the transactions passed in stay with the caller.
Imports System.Data.Odbc
Imports System.Drawing.Printing
Imports System.IO
Imports System.Web
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniContabilita
    
#Region "Variabili Private" '===========================================================================================================

#End Region

#Region "Metodi Private" '=============================================================================================================

#Region "EvteBex" '===================================================================================================================

    ''' <summary>
    ''' Returns True only after the whole export has been written and the send counter saved. Any
    ''' exception, including a failed helper call turned into one, is logged and gives False.
    ''' DBdata/DBdataTran carry every write and most reads, while DBdataRead serves the customer and
    ''' payment lookups. Database changes made before a failure remain in DBdataTran for the caller
    ''' to resolve.
    ''' </summary>
    Private Function EvteBex_TransferToContabilita_Row(ByRef DBdata As Odbc.OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByRef DBdataRead As Odbc.OdbcConnection,
                                                   ByRef OutPut As StreamWriter,
                                                   ByRef Errore As String, ByVal ElencoFatture As String,
                                                   ByVal HashCausaliVendita As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                                   ByVal HashAssoggettamentoFiscale As SortedList, CodiceDitta As String, ByVal ListaKFattBollo As String) As Boolean

        Try

            ' The helper objects are built once with the current Login and reused for every
            ' invoice in the list.
            Dim ObjModalita As New FunzioniModalitaPagamento(Login)
            Dim ObjFattVen As New FunzioniFattureVendita(Login)
            Dim ObjListini As New FunzioniListini(Login)
            Dim ObjElementi As New FunzioniElementi(Login)

            Dim TestataFatturaVendita As New FunzioniFattureVendita.TestataFatturaVendita
            Dim AnagraficaElementi As New FunzioniElementi.AnagraficaElementi
            Dim CausaleVendita As New FunzioniAnagrafiche.CausaleVendita
            Dim RigheFattura As ArrayList = Nothing
            Dim ModalitaPagamento As New FunzioniModalitaPagamento.ModalitaPagamento

            Dim spazio As String = ""


            Dim NumeroInvio As Integer = Utility.GetNextNumber(DBdata, DBdataTran, "INVIOCONTA", Login.Azienda, True, True, -1, "", "Funzioni Contabilità")
            If NumeroInvio > 99 Then
                NumeroInvio = 1
            End If
            ' NumeroRigatot counts every record in ListaRighe except the trailing C record.
            ' NumRigFattVend counts only the data records (D30, D31, D33) and goes into the E
            ' record.
            Dim NumeroRigatot As Integer = 0
            Dim NumRigFattVend As Integer = 0
            Dim DatiFile As String = ""

            Dim ListaRighe As ArrayList = New ArrayList

            DatiFile = ""
            DatiFile = DatiFile & "F"
            DatiFile = DatiFile & "FATTVEND"
            DatiFile = DatiFile & spazio.PadRight(191, " ")
            ListaRighe.Add(DatiFile)
            NumeroRigatot += 1

            ' Splitting on commas keeps empty items, e.g. "5,,7," yields empty entries that the
            ' next check skips. Each remaining entry must parse as an integer, or the whole export
            ' fails.
            For Each Fattura As String In ElencoFatture.Split(",")

                If Fattura <> "" Then

                    'Verifica se deve Applicare il bollo 
                    'Se si verifica che sia applicabile e nello stesso tempo provo ad inserirla
                    If (("," & ListaKFattBollo & ",").Contains("," & Integer.Parse(Fattura.Trim()) & ",")) Then
                        ' The bollo list is wrapped in commas on both sides, so only a whole key
                        ' matches: with ListaKFattBollo "112,40", key 12 finds no ",12," and is
                        ' skipped. Integer.Parse also turns a padded key such as " 012" into "12".
                        ' A listed invoice for which ApplicaBolloVirtuale fails aborts the export.
                        If Not ObjFattVen.ApplicaBolloVirtuale(DBdata, DBdataTran, Fattura, True) Then
                            Throw New Exception("er_ApplicaBollo_" + Fattura)
                        End If
                    End If

                    ' A non-positive Chiave means the header was not found; this first read
                    ' supplies EseguitoSuddCoan for the update.
                    TestataFatturaVendita = ObjFattVen.RecuperaTestataFatturaVendita(DBdata, DBdataTran, Fattura)
                    If TestataFatturaVendita.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" + Fattura)
                    End If
                    ' SetInviato is the opposite of EseguitoSuddCoan and is passed as the last
                    ' argument of the header update.
                    Dim SetInviato As Boolean = If(TestataFatturaVendita.EseguitoSuddCoan, False, True)
                    If Not ObjFattVen.AggiornaTestataFatturaVendita(DBdata, DBdataTran, DBdataRead, Integer.Parse(Fattura.Trim()), False, "transfercontabilita", True, False, False, SetInviato) Then
                        Throw New Exception("er_AggiornaTestataFatturaVendita_" + Fattura.Trim())
                    End If
                    ' The header is re-read after the update so that the totals, causal and
                    ' payment code used below come from the stored header rather than the earlier
                    ' copy.
                    TestataFatturaVendita = ObjFattVen.RecuperaTestataFatturaVendita(DBdata, DBdataTran, Fattura)
                    If TestataFatturaVendita.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" + Fattura)
                    End If
                    ' Customer data is read on DBdataRead, and an empty Codice counts as not
                    ' found. Its ContoStandard, ContoContropartita and Nazione feed the records
                    ' below.
                    AnagraficaElementi = ObjElementi.PrelevaAnagraficaElementi(DBdataRead, TestataFatturaVendita.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)
                    If AnagraficaElementi.Codice.Trim() = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" + TestataFatturaVendita.IntestatarioOriginale)
                    End If
                    ' The payment mode's AliasCoGe becomes the three-digit payment code of the D30
                    ' record.
                    ModalitaPagamento = ObjModalita.RecuperaModalitaPagamento(DBdataRead, TestataFatturaVendita.ModalitaPagamento)
                    If ModalitaPagamento.Codice.Trim() = "" Then
                        Throw New Exception("er_RecuperaModalitaPagamento_" + TestataFatturaVendita.ModalitaPagamento)
                    End If

                    ' The D30 record starts with the current year and two-digit month, written
                    ' twice. Both come from the clock at run time, not from the invoice date.
                    DatiFile = "" : DatiFile = "D" & "30" & spazio.PadLeft(2, "0") & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0") & Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0") & "00"

                    ' This is a Dictionary indexer, so a causal missing from HashCausaliVendita
                    ' raises KeyNotFoundException and ends the export through the Catch.
                    CausaleVendita = HashCausaliVendita(TestataFatturaVendita.Causale)

                    ' Credit notes are typed 2 and every other causal 1; the same credit-note test
                    ' flips the signs in the D31 records.
                    If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        DatiFile = DatiFile & "2"
                    Else
                        DatiFile = DatiFile & "1"
                    End If

                    ' After this filler comes the numeric document number. The two characters at
                    ' positions 3-4 of DataFattura's text, followed by "/", are removed from
                    ' NumeroFattura and the rest is zero-padded to 7. For example, with those
                    ' characters "AB", "AB/123" becomes "0000123". The full number then follows in
                    ' 10 characters.
                    DatiFile = DatiFile & "  "

                    'N°doc
                    DatiFile = DatiFile & TestataFatturaVendita.NumeroFattura.Replace(TestataFatturaVendita.DataFattura.ToString.Substring(2, 2) & "/", "").PadLeft(7, "0")

                    DatiFile = DatiFile & " "

                    'N°doc AN10
                    DatiFile = DatiFile & TestataFatturaVendita.NumeroFattura.PadRight(10, " ")

                    ' The invoice date is written twice as DataFattura's default text, unpadded,
                    ' so its length fixes the offsets of everything after it.
                    DatiFile = DatiFile & TestataFatturaVendita.DataFattura

                    DatiFile = DatiFile & TestataFatturaVendita.DataFattura

                    DatiFile = DatiFile & "00000000"

                    DatiFile = DatiFile & "00000000"

                    DatiFile = DatiFile & "00000000"

                    ' PadLeft only pads and never cuts. A value longer than its width is written
                    ' whole and shifts every following field, so each source value must fit its
                    ' slot.
                    DatiFile = DatiFile & ModalitaPagamento.AliasCoGe.ToString.PadLeft(3, "0")

                    DatiFile = DatiFile & " "

                    DatiFile = DatiFile & spazio.PadLeft(4, "0")

                    ' The customer's standard account, zero-padded to six digits.
                    DatiFile = DatiFile & AnagraficaElementi.AttributiFinanziari.ContoStandard.ToString.PadLeft(6, "0")

                    DatiFile = DatiFile & " "

                    DatiFile = DatiFile & spazio.PadLeft(16, " ")

                    DatiFile = DatiFile & spazio.PadLeft(29, " ")

                    DatiFile = DatiFile & "T"

                    DatiFile = DatiFile & "S"

                    DatiFile = DatiFile & "00"

                    DatiFile = DatiFile & "00000000000"

                    DatiFile = DatiFile & "+"

                    DatiFile = DatiFile & "00000000000"

                    DatiFile = DatiFile & "+"

                    DatiFile = DatiFile & " "

                    DatiFile = DatiFile & spazio.PadLeft(5, " ")

                    DatiFile = DatiFile & spazio.PadLeft(10, " ")

                    DatiFile = DatiFile & spazio.PadLeft(4, "0")

                    DatiFile = DatiFile & spazio.PadLeft(2, "0")

                    DatiFile = DatiFile & " "

                    DatiFile = DatiFile & "   "

                    DatiFile = DatiFile & "N"

                    DatiFile = DatiFile & " "

                    DatiFile = DatiFile & " "

                    DatiFile = DatiFile & "   "

                    'Fai la scrittura della testata della singola fattura,
                    'Fai 2 scritture della riga D33
                    ListaRighe.Add(DatiFile)
                    ' The D30 record counts both in the file total and in the FATTVEND data count.
                    NumeroRigatot += 1
                    NumRigFattVend += 1

                    ' Rows are read within the transaction, after the header update and bollo
                    ' above. Nothing means no rows, so no D31/D33 records are written for this
                    ' invoice.
                    RigheFattura = ObjFattVen.RecuperaRigheFatturaVendita(DBdata, DBdataTran, Fattura, "",, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                    ' Cambio converts row prices by division. A zero rate is replaced by 1 on the
                    ' first costed row, so the amounts stay unchanged.
                    Dim CambioEuro As Decimal = TestataFatturaVendita.Cambio
                    Dim ControlloCambioEuro As Decimal = 0D
                    ' Iva maps each VAT code to the running total of its rows' net amounts, the
                    ' taxable base, not to a tax amount.
                    Dim Iva As Hashtable = New Hashtable()

                    If RigheFattura IsNot Nothing Then

                        For Each RigaFattura As FunzioniFattureVendita.RigaFattura In RigheFattura

                            ' Comment rows carry no amount and are left out of the totals.
                            If RigaFattura.TipoRiga = TipoRigaCicloAttivo.Commento Then
                                Continue For
                            End If

                            If Iva.ContainsKey(RigaFattura.CodiceIva) Then

                                Dim ValoreIva As Decimal = CDec(Iva(RigaFattura.CodiceIva))

                                ' Each row adds round(net price / Cambio × Quantita, 2), rounded
                                ' per row (to even on ties) before summing. For example, Cambio 2,
                                ' net price 10 and quantity 3 add 15.00; with Cambio 0 the same
                                ' row adds 30.00.
                                Dim Importoant As Decimal = ObjFattVen.CalcolaPrezzoNettoRigaFatVen(RigaFattura)
                                Dim Importo As Decimal = Importoant

                                If CambioEuro = 0 Then
                                    CambioEuro = 1
                                Else
                                    Importo = Importoant / CambioEuro
                                End If

                                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.StrutturaComposta OrElse RigaFattura.TipoRiga = TipoRigaCicloAttivo.Composizione Then
                                    ValoreIva += Math.Round(Importo * RigaFattura.Quantita, 2)
                                Else
                                    ValoreIva += Math.Round(Importo * RigaFattura.Quantita, 2)
                                End If

                                Iva(RigaFattura.CodiceIva) = ValoreIva
                            Else
                                ' The first row of a VAT code seeds its entry, using the same
                                ' per-row rounding.
                                Dim ValoreIva As Decimal = 0
                                Dim Importoant As Decimal = ObjFattVen.CalcolaPrezzoNettoRigaFatVen(RigaFattura)
                                Dim Importo As Decimal = Importoant

                                If CambioEuro = 0 Then
                                    CambioEuro = 1
                                Else
                                    Importo = Importoant / CambioEuro
                                End If

                                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.StrutturaComposta OrElse RigaFattura.TipoRiga = TipoRigaCicloAttivo.Composizione Then
                                    ValoreIva = Math.Round(Importo * RigaFattura.Quantita, 2)
                                Else
                                    ValoreIva = Math.Round(Importo * RigaFattura.Quantita, 2)

                                End If

                                Iva.Add(RigaFattura.CodiceIva, ValoreIva)
                            End If


                        Next

                    End If

                    Dim ImportoIva As Decimal = 0
                    If (Iva IsNot Nothing) Then  ' Calcolo la SOMMA DELL'IVA
                        For Each O As Object In Iva
                            Dim preziva = CDec(O.value)
                            If Not HashAssoggettamentoFiscale.ContainsKey(O.key) Then
                                Throw New Exception("er_an_assogiva_" & O.key)
                            End If
                            Dim aliquota_iva = CDec(HashAssoggettamentoFiscale(O.key).Aliquota)
                            Dim calcolo_iva As Decimal = Math.Round(CDec(preziva / 100 * aliquota_iva), 2, MidpointRounding.AwayFromZero)
                            ImportoIva = ImportoIva + calcolo_iva
                        Next
                    End If

                    ' CountIva tracks the position in the Hashtable so that the last code
                    ' enumerated can carry the document total. Hashtable order is not insertion
                    ' order, so which code comes last depends on the keys.
                    Dim CountIva As Integer = 0

                    If Iva IsNot Nothing Then

                        For Each O As Object In Iva
                            CountIva += 1

                            Dim preziva = CDec(O.value)
                            ' A VAT code missing from HashAssoggettamentoFiscale stops the whole
                            ' export.
                            If Not HashAssoggettamentoFiscale.ContainsKey(O.key) Then
                                Throw New Exception("er_an_assogiva_" & O.key)
                            End If
                            Dim aliquota_iva = CDec(HashAssoggettamentoFiscale(O.key).Aliquota)
                            ' Tax per code is computed on the summed taxable and rounded half away
                            ' from zero: 100.25 at rate 22 gives 22.055, written as 22.06.
                            Dim calcolo_iva As Decimal = Math.Round(CDec(preziva / 100 * aliquota_iva), 2, MidpointRounding.AwayFromZero)

                            ' Writes one D31 record per VAT code, followed by its D33 companion,
                            ' so each code adds two data records.
                            DatiFile = ""
                            DatiFile = DatiFile & "D"
                            DatiFile = DatiFile & "31"
                            ' The rate is rounded to a whole number and left-aligned in two
                            ' characters, e.g. 22 becomes "22" and 4 becomes "4 ".
                            DatiFile = DatiFile & Math.Round(HashAssoggettamentoFiscale(O.key).Aliquota, 0).ToString.Replace(".", "").Replace(",", "").ToString.PadRight(2, " ")
                            ' Formatting with N2 and then removing '.' and ',' turns the absolute
                            ' value into cents: 1234.5 formats as 1,234.50 and is written
                            ' "00000123450".
                            DatiFile = DatiFile & Math.Abs(preziva).ToString("N2").Replace(".", "").Replace(",", "").PadLeft(11, "0")
                            'vedo se il pagamento è a credito 
                            If preziva > 0 Then
                                ' A positive amount is signed '+' on invoices and '-' on credit
                                ' notes. A zero or negative amount is always '-', whatever the
                                ' causal.
                                If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                                    DatiFile = DatiFile & "-"
                                Else
                                    DatiFile = DatiFile & "+"
                                End If
                            Else
                                DatiFile = DatiFile & "-"
                            End If

                            ' The tax amount uses the same cents format and the same sign rule as
                            ' the taxable before it.
                            DatiFile = DatiFile & Math.Abs(calcolo_iva).ToString("N2").Replace(".", "").Replace(",", "").PadLeft(11, "0")
                            'vedo se l'iva è a credito 
                            If calcolo_iva > 0 Then
                                If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                                    DatiFile = DatiFile & "-"
                                Else
                                    DatiFile = DatiFile & "+"
                                End If
                            Else
                                DatiFile = DatiFile & "-"
                            End If

                            ' The VAT code's AliasCoge goes in two characters, followed by four
                            ' blanks and the six-digit credit account.
                            DatiFile = DatiFile & HashAssoggettamentoFiscale(O.key).AliasCoge.ToString.PadRight(2, " ")
                            DatiFile = DatiFile & "    "
                            'Conto accredito
                            If CausaleVendita.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.Reso Then
                                ' Every causal except Reso takes the customer's counterpart
                                ' account; Reso takes the fixed account in the Else branch.
                                DatiFile = DatiFile & AnagraficaElementi.AttributiFinanziari.ContoContropartita.PadLeft(6, "0")
                            Else
                                DatiFile = DatiFile & "051609"
                            End If


                            'importo del resto del carello da mettere solo nell'ultima riga

                            If CountIva = Iva.Count Then
                                'la somma degli imporbi ivati meno lo sconto

                                DatiFile = DatiFile & Math.Abs((TestataFatturaVendita.TotaleValAzienda + TestataFatturaVendita.TotaleImposte) - TestataFatturaVendita.vaScontoPag).ToString("N2").Replace(".", "").Replace(",", "").PadLeft(11, "0")
                                'vedo se il pagamento è a credito 
                            Else
                                ' Only the last D31 carries the document total, TotaleValAzienda +
                                ' TotaleImposte − vaScontoPag in cents: 1000.00 + 220.00 − 20.00
                                ' gives "00000120000". Every other D31 has eleven zeros here.
                                DatiFile = DatiFile & "00000000000"
                            End If
                            ' The sign of the total follows TotaleValAzienda alone, with the
                            ' invoice/credit-note rule. It is written on every D31, including
                            ' those whose total field is zeros.
                            If TestataFatturaVendita.TotaleValAzienda > 0 Then
                                If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                                    DatiFile = DatiFile & "-"
                                Else
                                    DatiFile = DatiFile & "+"
                                End If
                            Else
                                DatiFile = DatiFile & "-"
                            End If

                            ' The closing amount is always thirteen zeros. Its sign is '-' for
                            ' credit notes and '+' otherwise.
                            DatiFile = DatiFile & "0000000000000"
                            'vedo ce deve essere negativo il segno alla fine 
                            ' o positico
                            If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                                DatiFile = DatiFile & "-"
                            Else
                                DatiFile = DatiFile & "+"
                            End If

                            DatiFile = DatiFile & "   "
                            DatiFile = DatiFile & "  "
                            DatiFile = DatiFile & "00000000"
                            DatiFile = DatiFile & "00000000"
                            DatiFile = DatiFile & " "
                            DatiFile = DatiFile & spazio.PadLeft(30, " ")
                            DatiFile = DatiFile & spazio.PadLeft(13, " ")
                            DatiFile = DatiFile & " "
                            DatiFile = DatiFile & " "
                            DatiFile = DatiFile & "  "
                            DatiFile = DatiFile & " "
                            ' Nazione is compared as text with "148": a match writes 'S', and
                            ' anything else, including an empty value, writes 'N'.
                            If AnagraficaElementi.Nazione = "148" Then
                                DatiFile = DatiFile & "S"
                            Else
                                DatiFile = DatiFile & "N"
                            End If

                            ' Fills the record to its end with blanks.
                            DatiFile = DatiFile & spazio.PadLeft(62, " ")
                            ListaRighe.Add(DatiFile)
                            NumeroRigatot += 1
                            NumRigFattVend += 1

                            '2 riga D33
                            DatiFile = ""
                            ' The D33 record is 1 + 2 + 20 + 30 + 2 + 1 + 1 + 143 = 200
                            ' characters, blank apart from its type and an 'N' flag.
                            DatiFile = DatiFile & "D"
                            DatiFile = DatiFile & "33"
                            DatiFile = DatiFile & spazio.PadLeft(20, " ")
                            DatiFile = DatiFile & spazio.PadLeft(30, " ")
                            DatiFile = DatiFile & "  "
                            DatiFile = DatiFile & " "
                            DatiFile = DatiFile & "N"
                            DatiFile = DatiFile & spazio.PadLeft(143, " ")
                            ListaRighe.Add(DatiFile)
                            NumeroRigatot += 1
                            NumRigFattVend += 1

                        Next

                    End If

                    ' The invoice is flagged as sent only after all its records are built. If a
                    ' later invoice fails, this flag still sits in DBdataTran and is undone only
                    ' if the caller rolls back.
                    If ObjFattVen.SettaFlagSentContabilita(DBdata, DBdataTran, TestataFatturaVendita.Chiave, True) = False Then
                        Throw New Exception("er_SettaFlagSentContabilita_" & TestataFatturaVendita.Chiave)
                    End If

                End If

            Next

            'scrivo la fine di un file 
            DatiFile = ""
            ' The E record closes the FATTVEND block with the data-record count. One invoice with
            ' two VAT codes gives 1 + 2 × 2 = 5, written "00000005".
            DatiFile = DatiFile & "E"
            DatiFile = DatiFile & "FATTVEND"
            DatiFile = DatiFile & NumRigFattVend.ToString.PadLeft(8, "0")
            DatiFile = DatiFile & spazio.PadRight(183, " ")
            ListaRighe.Add(DatiFile)
            NumeroRigatot += 1

            NumeroRigatot += 1
            NumeroRigatot += 1

            DatiFile = ""
            DatiFile = DatiFile & "C"
            DatiFile = DatiFile & "001"
            DatiFile = DatiFile & (NumeroRigatot - 2).ToString.PadLeft(13, "0")
            DatiFile = DatiFile & CodiceDitta.PadLeft(6, "0")
            DatiFile = DatiFile & NumeroInvio.ToString.PadLeft(2, "0")
            ' The format "yyyMMdd" writes at least three year digits, which is eight characters
            ' for a four-digit year, keeping the block at 200 characters.
            DatiFile = DatiFile & Date.Now.ToString("yyyMMdd")
            DatiFile = DatiFile & "V"
            DatiFile = DatiFile & " "
            DatiFile = DatiFile & "1"
            DatiFile = DatiFile & "    "
            DatiFile = DatiFile & spazio.PadRight(160, " ")
            ListaRighe.Add(DatiFile)


            Dim Testata As String = ""
            Testata = Testata & "I"
            Testata = Testata & "001"
            Testata = Testata & (NumeroRigatot - 2).ToString.PadLeft(13, "0")
            Testata = Testata & CodiceDitta.PadLeft(6, "0")
            Testata = Testata & NumeroInvio.ToString.PadLeft(2, "0")
            Testata = Testata & Date.Now.ToString("yyyMMdd")
            Testata = Testata & "V"
            Testata = Testata & " "
            Testata = Testata & "1"
            Testata = Testata & "    "
            Testata = Testata & spazio.PadRight(160, " ")

            ' Records are concatenated with no separator. The output is therefore I, F, the D
            ' records, E and C as one line, ended by the single line break from WriteLine.
            Dim File As String = Testata
            For Each Riga As String In ListaRighe
                File = File + Riga
            Next


            OutPut.WriteLine(File)


            ' The counter is stored only after the text has gone to OutPut. If storing fails, the
            ' method returns False even though the export is already in the stream.
            If Utility.SetNextNumber(DBdata, DBdataTran, "INVIOCONTA", NumeroInvio, Login.Azienda) = False Then
                Throw New Exception("er_Utility.SetNextNumber_INVIOCONTA")
            End If

            Return True
        Catch ex As Exception
            ' Errore keeps any text the caller put there; only an empty value is replaced.
            If Errore = "" Then
                Errore = "Errore generico"
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "AS400 - ACG" '===================================================================================================================

    ''' <summary>
    ''' Returns an empty string when the invoice passes and a "&lt;BR&gt;" message when its causal
    ''' has no fiscal causal. It returns "Errore generico" when the header or causal cannot be
    ''' resolved. NumeroFattura is filled as soon as the header is read, before the Chiave check.
    ''' </summary>
    Private Function AS400_ACG_Transf_CheckDati(ByRef DBdata As OdbcConnection,
                                                             ByVal ChiaveFattura As Integer,
                                                             ByVal hashCausali As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                                             ByRef NumeroFattura As String
            ) As String
        Try

            Dim Errori As String = ""

            Dim ObjFattureV As New FunzioniFattureVendita(Login)
            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita
            Dim objCausaleV As FunzioniAnagrafiche.CausaleVendita

            TestataFattura = ObjFattureV.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)
            NumeroFattura = TestataFattura.NumeroFattura

            ' A header with Chiave <= 0 counts as missing. Like an unknown causal, it goes to the
            ' Catch and returns the generic message.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_TestataFattura_" & ChiaveFattura)
            End If

            If Not hashCausali.ContainsKey(TestataFattura.Causale) Then
                Throw New Exception("er_hashCausali_" + TestataFattura.Causale)
            End If

            objCausaleV = hashCausali(TestataFattura.Causale)
            ' A causal entry with a blank code also counts as missing.
            If (objCausaleV.Codice.Trim()) = "" Then
                Throw New Exception("er_objCausaleV_" + TestataFattura.Causale)
            End If

            If objCausaleV.CausaleFiscale = "" Then
                ' The message is appended, not assigned. It holds the invoice number, the causal
                ' code and the text Utility.GetCodeValue returns for that causal from
                ' an_causaliven.
                Errori &= "<BR>Causale fiscale su  " & TestataFattura.NumeroFattura & " non assegnata a causale " & TestataFattura.Causale & " - " & Utility.GetCodeValue(DBdata, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE")
            End If

            Return Errori

        Catch ex As Exception
            Utility.LogRecord(ex, "AS400_Acg_Transf_CheckDati")
            Return "Errore generico"
        End Try

    End Function

    ''' <summary>
    ''' Marks every ledger row whose NURIF equals the invoice number in the invoice's year (AARIF).
    ''' Returns True even when no row matches.
    ''' </summary>
    Private Function AS400_ACG_Transf_ann(ByRef DBAS400 As Odbc.OdbcConnection,
                                            ByRef DBAS400Tran As OdbcTransaction,
                                            ByVal LibreriaContabilita As String,
                                            ByVal NumeroFattura As String,
                                            ByVal AnnoFattura As Integer
        ) As Boolean
        Try

            ' The table name is prefixed with the library only when one is given; otherwise
            ' GVCO200F is sent unqualified.
            Dim Comando As String = ""
            Comando = "UPDATE "
            If LibreriaContabilita <> "" Then
                Comando += LibreriaContabilita & "."
            End If
            Comando += "GVCO200F "
            Comando += "SET ATG15='B' WHERE NURIF=? AND AARIF=?"

            Dim cmd As OdbcCommand
            ' The command joins DBAS400Tran, so the update commits or rolls back with the caller's
            ' transaction.
            cmd = New OdbcCommand(Comando, DBAS400, DBAS400Tran)
            ' ODBC placeholders are positional, so the parameters must be added in the order
            ' NURIF, then AARIF. NumeroFattura must be a plain number in invariant format, such as
            ' "123"; a value like "25/0042" makes Decimal.Parse throw, and the method returns
            ' False.
            cmd.Parameters.Add("NURIF", OdbcType.Decimal).Value = Decimal.Parse(NumeroFattura, System.Globalization.CultureInfo.InvariantCulture)
            cmd.Parameters.Add("AARIF", OdbcType.Int).Value = AnnoFattura

            cmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            ' Any failure, parsing or SQL, is logged and reported as False, leaving the
            ' transaction to the caller.
            Utility.LogRecord(ex, "AS400_ACG_Transf_ann")
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Metodi Pubblici" '=============================================================================================================

#End Region

End Class
