' Exports one sales invoice into staging tables of a destination accounting database over ODBC.
' The main private function checks master data, sums the invoice lines per VAT code and then
' writes three kinds of rows, all under the same registration number: a header row, one row per
' VAT code and one row per installment. Each row is written by a small insert helper that takes
' the destination connection and an optional transaction, binds values by position and logs any
' failure before returning False. The main function turns each failed check or insert into an
' exception carrying an "er_" code, then catches it, logs it and returns False. Callers must
' therefore check the Boolean result. Cost-centre and payment helpers follow the same insert
' pattern for their own tables.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin

Partial Public Class FunzioniContabilita

#Region "Ciclo attivo"

    ''' <summary>
    ''' Builds the ledger rows for one sales invoice. Master data is read through DBdataread,
    ''' invoice lines and stored installments through DBData inside DBDataTran, and rows are written
    ''' to DBDest inside DBDestTran. contaRegistrazioni becomes the registration number on every row
    ''' for this invoice. HashAssoggettamentoFiscale, HashConvImp and HashconvValute are lookups
    ''' keyed by VAT code and currency, and a missing key aborts the export. Returns True only when
    ''' every row was inserted.
    ''' </summary>
    Private Function GALDANEX_WinLine_TransferToContabilita_FatVen_Fat(ByRef DBDest As OdbcConnection, ByVal DBDestTran As OdbcTransaction,
                            ByRef DBdataread As OdbcConnection, ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction,
                            ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal contaRegistrazioni As Integer,
                            ByVal HashCausaliVendita As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                            ByVal HashAssoggettamentoFiscale As SortedList, ByVal HashConvImp As Hashtable, ByVal HashconvValute As Hashtable) As Boolean

        Try

            ' Helper objects are built from the current Login and are used only for reads and
            ' calculations.
            Dim FunzioniFatture As New FunzioniFattureVendita(Login)
            Dim Funzionimodpagamento As New FunzioniModalitaPagamento(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim ParFin As FunzioniElementi.ParametriFinanziari
            Dim MP As FunzioniModalitaPagamento.ModalitaPagamento
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita

            'prelevo anagrafica parametri finanziari e verifico
            ParFin = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdataread, TestataFattura.IntestatarioOriginale)
            ' Concatenating with "" turns a Nothing code into an empty string, so a missing record
            ' and a blank code both raise the same error, with the holder key appended.
            If (ParFin.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaPfin_" & TestataFattura.IntestatarioOriginale)
            End If

            'prelevo mod pagamento da utilizzare e verifico
            MP = Funzionimodpagamento.RecuperaModalitaPagamento(DBdataread, TestataFattura.ModalitaPagamento, False)
            ' The payment method is needed later only when the invoice has no stored installments,
            ' but it is validated up front in all cases.
            If (MP.Codice & "").Trim = "" Then
                Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)
            End If


            CausaleVendita = Nothing
            ' The sales reason code must exist in the dictionary and have a non-blank code. Either
            ' failure raises the same error code.
            If HashCausaliVendita.ContainsKey(TestataFattura.Causale) = True Then
                CausaleVendita = HashCausaliVendita(TestataFattura.Causale)
                If (CausaleVendita.Codice & "").Trim = "" Then
                    Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
                End If
            Else
                Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
            End If

            'ricerco dettaglio fattura
            Dim ListaRighe As ArrayList
            Dim Riga As FunzioniFattureVendita.RigaFattura
            Dim ImportoNettoRiga As Decimal, ImportoNettoTotale As Decimal

            ImportoNettoTotale = 0

            ' Lines come from the data connection and its transaction, so lines not yet committed
            ' in DBDataTran are also seen.
            ListaRighe = FunzioniFatture.RecuperaRigheFatturaVendita(DBData, DBDataTran, TestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
            Dim HashImponibiIvaAggregate As New Hashtable
            If ListaRighe IsNot Nothing Then
                For Each Riga In ListaRighe
                    ' Comment rows carry no amount and are left out of both the per-VAT totals and
                    ' the net total.
                    If Riga.TipoRiga <> TipoRigaCicloAttivo.Commento Then
                        ' Assigning Nothing to a Decimal sets it to 0.
                        ImportoNettoRiga = Nothing
                        'se riga ddt diversa da (importi in euro), moltiplico x quantita
                        If Riga.TipoRiga = TipoRigaCicloAttivo.DDT OrElse Riga.TipoRiga = TipoRigaCicloAttivo.Libera Then
                            ImportoNettoRiga = Math.Round(FunzioniFatture.CalcolaPrezzoNettoRigaFatVen(Riga) * Riga.Quantita, 2, MidpointRounding.AwayFromZero)
                        Else
                            ImportoNettoRiga = Math.Round(FunzioniFatture.CalcolaPrezzoNettoRigaFatVen(Riga), 2, MidpointRounding.AwayFromZero)
                        End If

                        ' Taxable amounts are grouped by VAT code. Each key later produces exactly
                        ' one VAT row.
                        If HashImponibiIvaAggregate.ContainsKey(Riga.CodiceIva) = True Then
                            HashImponibiIvaAggregate(Riga.CodiceIva) += ImportoNettoRiga
                        Else
                            HashImponibiIvaAggregate.Add(Riga.CodiceIva, ImportoNettoRiga)
                        End If

                        ImportoNettoTotale += ImportoNettoRiga
                    End If
                Next
            End If

            Dim ImportoAssoggettamentiIva As Decimal = 0
            Dim importoservizio As Decimal = 0
            If HashImponibiIvaAggregate IsNot Nothing Then
                ' First pass: only the total tax is computed here, because the header row needs it
                ' before the VAT rows are written. Hashtable enumeration order is unspecified.
                Dim En As IEnumerator = HashImponibiIvaAggregate.GetEnumerator
                While En.MoveNext
                    Dim Importo As Decimal = En.Current.value
                    Dim AliquotaAssogg As Decimal = 0
                    ' Every VAT code used on the invoice must have a tax-liability entry;
                    ' otherwise the whole export aborts.
                    If HashAssoggettamentoFiscale.ContainsKey(En.Current.key) = True Then
                        AliquotaAssogg = HashAssoggettamentoFiscale(En.Current.key).Aliquota
                    Else
                        Throw New Exception("er_AssoggettamentoFiscale_" & En.Current.key)
                    End If
                    ' Tax is computed per VAT code on the aggregated amount, not per line.
                    ' Example: 1000.00 at rate 22 gives 220.00. The rounded per-code results are
                    ' then summed.
                    importoservizio = Math.Round(Importo / 100 * AliquotaAssogg, 2, MidpointRounding.AwayFromZero)
                    ImportoAssoggettamentiIva += importoservizio
                End While
            End If

            Dim ValoreTestata As Decimal = TestataFattura.Totale
            ' The header total must equal the sum of the rounded line amounts exactly. A single
            ' cent of difference sends control to the error at the end.
            If ValoreTestata = ImportoNettoTotale Then

                'inserisco la testata
                Dim causalecontabile As String = "FV"
                ' Defaults to "FV" unless the sales reason supplies its own fiscal reason code.
                If (CausaleVendita.CausaleFiscale & "").Trim <> "" Then
                    causalecontabile = CausaleVendita.CausaleFiscale
                End If
                ' DataFattura is an integer in yyyyMMdd form, as the ParseExact calls further down
                ' require.
                Dim Data As Integer = TestataFattura.DataFattura
                ' The header debits the invoicing customer. The empty credit account is written as
                ' NULL by the insert helper.
                Dim ContoDare As String = TestataFattura.ClienteFatturazione
                Dim Contoavere As String = ""
                ' The header carries the gross amount: net total plus the unsplit tax from the
                ' first pass.
                Dim Importo As Decimal = TestataFattura.Totale + ImportoAssoggettamentiIva
                Dim Numeroregistrazione As Integer = contaRegistrazioni
                Dim LordoNettoVE As String = "B"
                Dim Numeroriga As Integer = Numeroregistrazione
                Dim Rigaimposta As Integer = 1
                Dim Meseimposta As Integer = 0
                ' The header is tagged with tax code "0" and zero tax. VAT rows use "1" further
                ' down.
                Dim CodiceImposta As String = "0"
                Dim ImportoImposta As Decimal = 0
                Dim Numerodocumento As String = TestataFattura.NumeroFattura
                Dim Numeroprotocollo As String = TestataFattura.NumeroFattura
                Dim ValutaEstera As Integer = 0
                Dim ImportoValutaEst As Decimal = 0

                ' For a foreign-currency invoice the original amount goes to ImportoValutaEst and
                ' Importo is replaced by the converted value. ValutaEstera keeps 0 when the
                ' currency has no entry in HashconvValute.
                If Login.ValutaAzienda <> TestataFattura.Valuta Then
                    If HashconvValute.ContainsKey((TestataFattura.Valuta & "")) = True Then
                        ValutaEstera = HashconvValute(TestataFattura.Valuta & "")
                    End If
                    LordoNettoVE = "V"
                    Dim tasso As Decimal = 0
                    ImportoValutaEst = Importo
                    Importo = Utility.CambioValuta(DBdataread, Login.ValutaAzienda, TestataFattura.Valuta, TestataFattura.DataFattura, ImportoValutaEst, tasso)
                    ' A rate that is still zero after the conversion call is treated as a failed
                    ' conversion.
                    If tasso = 0 Then
                        Throw New Exception("er_CambioUtilizzato")
                    End If
                End If

                Dim Testoregistrazione As String = "Fattura N. " & TestataFattura.NumeroFattura
                ' Arguments bind by position. Local Rigaimposta (1) fills the Numeroriga
                ' parameter, local Meseimposta fills Rigaimposta, and the registration number
                ' fills PrimanotaCOST. The last argument is taken from characters 4–5 of the
                ' yyyyMMdd competence date, which are the month digits, so a March date gives 3.
                Dim Esito As Boolean = WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_VEN", causalecontabile, Data, ContoDare, Contoavere, Importo, Numeroregistrazione, Rigaimposta, Meseimposta, CodiceImposta, ImportoImposta, Numerodocumento, Numeroprotocollo, ValutaEstera, ImportoValutaEst, CausaleVendita, LordoNettoVE, Numeroregistrazione, Testoregistrazione, Integer.Parse(TestataFattura.DataCompetenza.ToString.Substring(4, 2)))
                If Esito = False Then
                    Throw New Exception("er_InsertTranMesoReg")
                End If


                'inserisco imposte variabili e liquidazione imposta
                ' RECUPERO IMPOSTA ED ALIQUOTA DEL CODICE IVA
                If HashImponibiIvaAggregate IsNot Nothing Then
                    ' Second pass over the same per-VAT totals. This pass also reads the
                    ' split-payment percentage and writes one row per code.
                    Dim Rigaimposta1 As Integer = 3

                    Dim En As IEnumerator = HashImponibiIvaAggregate.GetEnumerator
                    While En.MoveNext
                        Dim Importo1 As Decimal = En.Current.value
                        Dim AliquotaAssogg As Decimal = 0
                        Dim AssojggSplit As Decimal = 0
                        If HashAssoggettamentoFiscale.ContainsKey(En.Current.key) = True Then
                            AliquotaAssogg = HashAssoggettamentoFiscale(En.Current.key).Aliquota
                            AssojggSplit = HashAssoggettamentoFiscale(En.Current.key).SplitPayment
                        Else
                            Throw New Exception("er_AssoggettamentoFiscale_" & En.Current.key)
                        End If
                        ' Recomputed the same way as in the first pass, so the tax figures agree
                        ' before the split adjustment.
                        Dim importoservizio1 As Decimal = Math.Round(Importo1 / 100 * AliquotaAssogg, 2, MidpointRounding.AwayFromZero)

                        'Calcolo imposta split per calcolare poi importoDare e Haver
                        Dim importoservizioSplit As Decimal = 0
                        ' When SplitPayment > 0, only SplitPayment% of the tax is kept. Example:
                        ' tax 220.00 with SplitPayment 50 gives importoservizioSplit = 220 − 110 =
                        ' 110, so 110 remains. With SplitPayment 100 the full 220 remains, and 0
                        ' leaves the tax unchanged.
                        If AssojggSplit > 0 Then
                            importoservizioSplit = importoservizio1 - ((importoservizio1 / 100) * AssojggSplit)
                        End If
                        importoservizio1 = importoservizio1 - importoservizioSplit


                        Dim Numeroregistrazione1 As Integer = contaRegistrazioni
                        Data = TestataFattura.DataFattura
                        ContoDare = ""
                        ' Every VAT row credits the same fixed account code and has no debit
                        ' account.
                        Contoavere = "401000000010"
                        ' The row amount is taxable plus retained tax. Example: 1000 + 110 = 1110
                        ' in the split case above.
                        Importo = Importo1 + importoservizio1
                        Numeroregistrazione = Numeroregistrazione1
                        LordoNettoVE = "B"
                        Numeroriga = Numeroregistrazione1
                        ' Rigaimposta continues from the header's 1, so VAT rows are numbered 2,
                        ' 3, … in hashtable order. Because of the positional binding, this number
                        ' fills the Numeroriga column.
                        Rigaimposta = Rigaimposta + 1

                        ' The value mapped to the VAT code is passed in the Rigaimposta position.
                        ' A missing mapping aborts the export.
                        If HashConvImp.ContainsKey(En.Current.key) = True Then
                            Meseimposta = HashConvImp(En.Current.key)
                        Else
                            Throw New Exception("er_HashConvImp_" & En.Current.key)
                        End If

                        CodiceImposta = "1"
                        ImportoImposta = importoservizio1
                        ' Foreign-currency invoices convert the row amount and the tax separately.
                        ' The rate variable is reused, and each call is checked for a zero rate.
                        If Login.ValutaAzienda <> TestataFattura.Valuta Then
                            Dim tasso1 As Decimal = 0
                            ImportoValutaEst = Importo
                            Importo = Utility.CambioValuta(DBdataread, Login.ValutaAzienda, TestataFattura.Valuta, TestataFattura.DataFattura, ImportoValutaEst, tasso1)
                            If tasso1 = 0 Then
                                Throw New Exception("er_CambioUtilizzato")
                            End If
                            ImportoImposta = Utility.CambioValuta(DBdataread, Login.ValutaAzienda, TestataFattura.Valuta, TestataFattura.DataFattura, importoservizio1, tasso1)
                            If tasso1 = 0 Then
                                Throw New Exception("er_CambioUtilizzato")
                            End If
                        End If
                        ' VAT rows always pass "B" and an empty description, even when the header
                        ' was tagged "V". ImportoValutaEst keeps the header's 0 unless the
                        ' currency branch above set it for this row.
                        Esito = WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_VEN", causalecontabile, Data, ContoDare, Contoavere, Importo, Numeroregistrazione, Rigaimposta, Meseimposta, CodiceImposta, ImportoImposta, Numerodocumento, Numeroprotocollo, ValutaEstera, ImportoValutaEst, CausaleVendita, "B", Numeroregistrazione, "", Integer.Parse(TestataFattura.DataCompetenza.ToString.Substring(4, 2)))
                        If Esito = False Then
                            Throw New Exception("er_InsertTranMesoReg")
                        End If

                    End While
                End If

                ' Cursore sulle scadenze della fattura
                Dim NumeroRata As Integer = 1
                ' Installments stored with the invoice take priority. Their count decides the
                ' installment numbers, which start at 1.
                Dim ScadenzeFattura As ArrayList = FunzioniFatture.RecuperaListaScadenzeFattura(DBData, DBDataTran, TestataFattura.Chiave)
                If ScadenzeFattura IsNot Nothing AndAlso ScadenzeFattura.Count > 0 Then
                    For Each Scadenza As FunzioniFattureVendita.ScadenzaFatturaVendita In ScadenzeFattura
                        'recupero data scadenza
                        Dim Datascadenza As DateTime = DateTime.ParseExact(Scadenza.DataScadenza.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                        Dim datafattura2 As DateTime = DateTime.ParseExact(TestataFattura.DataFattura.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                        Dim diff As Integer = (Datascadenza - datafattura2).Days
                        Dim Clienteintestatario As String = TestataFattura.ClienteFatturazione
                        ' Every stored installment row carries its own stored amount.
                        Dim valorescad As Decimal = Scadenza.Importo

                        ' The empty account code and zero payment conditions are written as NULL
                        ' by the helper. ValutaEstera fills RigaVE, and the foreign amount is
                        ' always 0.
                        Esito = WinLine_InsertTranReg_Ft(DBDest, DBDestTran, "TRANS_REG_VEN_FT", TestataFattura.NumeroFattura, NumeroRata, valorescad, Numeroregistrazione, diff, TestataFattura.DataFattura, "", 0, Clienteintestatario, CausaleVendita, Testoregistrazione, ValutaEstera, 0)
                        If Esito = False Then
                            Throw New Exception("er_InsertTranMesoReg_Ft")
                        End If
                        NumeroRata += 1
                    Next
                Else
                    ' Se il cursore non ha effettuato alcuna lettura allora gli importi delle scadeze sono
                    ' rilevabili solo a partire dalle modalita di pagamento
                    ScadenzeFattura = Funzionimodpagamento.CalcoloScadenze(DBdataread, TestataFattura.DataFattura, MP, TestataFattura.Totale - TestataFattura.TotaleAcconti, TestataFattura.TotaleImposte, ParFin, 0, 0)
                    If ScadenzeFattura IsNot Nothing AndAlso ScadenzeFattura.Count > 0 Then
                        For Each Scadenza As FunzioniModalitaPagamento.Scadenza In ScadenzeFattura
                            'recupero data scadenza
                            Dim Datascadenza As DateTime = DateTime.ParseExact(Scadenza.DataScadenza.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                            Dim datafattura2 As DateTime = DateTime.ParseExact(TestataFattura.DataFattura.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                            Dim diff As Integer = (Datascadenza - datafattura2).Days
                            Dim Clienteintestatario As String = TestataFattura.ClienteFatturazione
                            ' Each computed installment carries its own share of the amount plus
                            ' its share of the tax.
                            Dim valorescad As Decimal = Scadenza.ValoreRata + Scadenza.ValoreIva

                            Esito = WinLine_InsertTranReg_Ft(DBDest, DBDestTran, "TRANS_REG_VEN_FT", TestataFattura.NumeroFattura, NumeroRata, valorescad, Numeroregistrazione, diff, TestataFattura.DataFattura, "", 0, Clienteintestatario, CausaleVendita, Testoregistrazione, ValutaEstera, 0)
                            If Esito = False Then
                                Throw New Exception("er_InsertTranMesoReg_Ft")
                            End If
                            NumeroRata += 1
                        Next
                    End If
                End If

            Else
                ' The invoice key is appended so the log shows which invoice failed the total
                ' check.
                Throw New Exception("er_TotFatRic_" & TestataFattura.Chiave)
            End If

            Return True

        Catch ex As Exception
            ' Rows already inserted through DBDestTran are not removed here. The caller receives
            ' False and decides what happens to the transaction.
            Utility.LogRecord(ex, "GALDANEX_ExpMesonic")
            Return False
        End Try

    End Function

    ' Inserimento record nella tabella temporanea indicata, utilizzato
    ' in ambiente WINLINE
    Public Function WinLine_InsertTranReg(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, _
                                          ByVal TransTableName As String, ByVal Causalecontabile As String, ByVal Data As Integer, ByVal ContoDare As String, _
                                          ByVal Contoavere As String, ByVal Importo As Decimal, ByVal Numeroregistrazione As Integer, _
                                          ByVal Numeroriga As Integer, ByVal Rigaimposta As Integer, ByVal CodiceImposta As String, _
                                          ByVal ImportoImposta As Decimal, ByVal Numerodocumento As String, ByVal Numeroprotocollo As String, _
                                          ByVal ValutaEstera As Integer, ByVal ImportoValutaEst As Decimal, ByVal Causale As FunzioniAnagrafiche.CausaleVendita, _
                                          ByVal LordoNettoVE As String, ByVal PrimanotaCOST As String, ByVal Testoregistrazione As String, ByVal MeseImposta As Integer)
        ' Inserts one ledger row into the named table. Amounts are negated when the sales reason
        ' is a credit note. Returns True only when exactly one row was affected; any exception is
        ' logged and turned into False.
        Try


            ' The table name is concatenated into the statement, and the 18 "?" markers bind
            ' positionally in the order of the AddWithValue calls below. Any column added or moved
            ' must be changed in both places.
            Dim SQL As String = "INSERT INTO " & TransTableName & " (Causalecontabile,Data,ContoDare,Contoavere,Importo,Numeroregistrazione,Numeroriga,LordoNettoVE,PrimanotaCOST,Rigaimposta,CodiceImposta,ImportoImposta,Numerodocumento,Numeroprotocollo,ValutaEstera,ImportoValutaEst,Testoregistrazione,Meseimposta)"
            SQL += " VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

            Dim cmd As OdbcCommand = Nothing
            ' Without a transaction the command runs directly on the connection.
            If DBDestTran Is Nothing Then
                cmd = New OdbcCommand(SQL, DBDest)
            Else
                cmd = New OdbcCommand(SQL, DBDest, DBDestTran)
            End If

            ' Gestione segno per contropartite note di accredito
            Dim NotaAccredito As Boolean = (Causale.Codice & "").Trim <> "" AndAlso Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito

            cmd.Parameters.AddWithValue("?", Causalecontabile & "")
            ' The yyyyMMdd integer date is sent as text.
            cmd.Parameters.AddWithValue("?", Data.ToString)
            ' In VB, a Nothing string compares equal to "", so both Nothing and an empty account
            ' become NULL. A string of spaces does not.
            If ContoDare = "" Then
                cmd.Parameters.AddWithValue("?", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("?", ContoDare)
            End If
            If Contoavere = "" Then
                cmd.Parameters.AddWithValue("?", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("?", Contoavere)
            End If

            If NotaAccredito Then
                ' Math.Round with two digits and no mode rounds half to even, so 0.125 becomes
                ' 0.12. The caller's own rounding is AwayFromZero.
                cmd.Parameters.AddWithValue("?", Math.Round(-Importo, 2))
            Else
                cmd.Parameters.AddWithValue("?", Math.Round(Importo, 2))
            End If

            cmd.Parameters.AddWithValue("?", Numeroregistrazione)
            cmd.Parameters.AddWithValue("?", Numeroriga)
            cmd.Parameters.AddWithValue("?", LordoNettoVE & "")
            cmd.Parameters.AddWithValue("?", PrimanotaCOST & "")
            cmd.Parameters.AddWithValue("?", Rigaimposta)
            cmd.Parameters.AddWithValue("?", CodiceImposta & "")

            If NotaAccredito Then
                cmd.Parameters.AddWithValue("?", Math.Round(-ImportoImposta, 2))
            Else
                cmd.Parameters.AddWithValue("?", Math.Round(ImportoImposta, 2))
            End If

            cmd.Parameters.AddWithValue("?", Numerodocumento & "")
            cmd.Parameters.AddWithValue("?", Numeroprotocollo & "")
            cmd.Parameters.AddWithValue("?", ValutaEstera)

            If NotaAccredito Then
                cmd.Parameters.AddWithValue("?", Math.Round(-ImportoValutaEst, 2))
            Else
                cmd.Parameters.AddWithValue("?", Math.Round(ImportoValutaEst, 2))
            End If

            ' The description is cut to its first 50 characters before binding.
            If Testoregistrazione.Length > 50 Then
                Testoregistrazione = Testoregistrazione.Substring(0, 50)
            End If
            cmd.Parameters.AddWithValue("?", Testoregistrazione & "")
            cmd.Parameters.AddWithValue("?", MeseImposta)
            Dim N As Integer = cmd.ExecuteNonQuery
            ' Any affected-row count other than 1 is reported with the table name in the error
            ' code.
            If N <> 1 Then
                Throw New Exception("er_InsertTranMesoReg_" & TransTableName)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "WinLine_InsertTranReg")
            Return False
        End Try

    End Function
    ' Inserimento record nella tabella temporanea delle scadenze indicata, utilizzato
    ' in ambiente WINLINE
    Private Function WinLine_InsertTranReg_Ft(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, _
                                ByVal TransTableName As String, ByVal Numerofattura As String, ByVal numRata As Integer, ByVal Importo As Decimal, _
                                ByVal Numeroregistrazione As Integer, ByVal Scadenzapagamento As Integer, ByVal Datafattura As Integer, _
                                ByVal Codicepartita As String, ByVal Condizionidipagamento As Integer, ByVal Codicecontoclientifornitori As String, ByVal Causale As FunzioniAnagrafiche.CausaleVendita, _
                                ByVal Testofattura As String, ByVal RigaVE As Integer, ByVal ImportoVE As Decimal)
        ' Inserts one installment row for the invoice into the named table, using the same
        ' connection, transaction and logging pattern as the ledger insert. No sign handling is
        ' applied to its amounts.
        Try

            Dim SQL As String = "INSERT INTO " & TransTableName & " (Numerofattura,Importo,Numeroregistrazione,Scadenzapagamento,Datafattura,Codicepartita,Condizionidipagamento,Codicecontoclientifornitori,Testofattura,RigaVE,ImportoVE)"
            SQL += " VALUES(?,?,?,?,?,?,?,?,?,?,?)"


            Dim cmd As OdbcCommand = Nothing
            If DBDestTran Is Nothing Then
                cmd = New OdbcCommand(SQL, DBDest)
            Else
                cmd = New OdbcCommand(SQL, DBDest, DBDestTran)
            End If

            ' The stored invoice number has the installment number appended, so installment 2 of
            ' invoice 123 is written as "123-2".
            cmd.Parameters.AddWithValue("?", Numerofattura & "-" & numRata.ToString)
            cmd.Parameters.AddWithValue("?", Math.Round(Importo, 2))
            cmd.Parameters.AddWithValue("?", Numeroregistrazione)
            cmd.Parameters.AddWithValue("?", Scadenzapagamento)
            cmd.Parameters.AddWithValue("?", Datafattura.ToString)
            ' A blank or Nothing account code is written as NULL.
            If (Codicepartita & "").Trim = "" Then
                cmd.Parameters.AddWithValue("?", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("?", Codicepartita)
            End If
            ' Zero payment conditions are written as NULL rather than 0.
            If Condizionidipagamento = 0 Then
                cmd.Parameters.AddWithValue("?", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("?", Condizionidipagamento)
            End If

            cmd.Parameters.AddWithValue("?", Codicecontoclientifornitori & "")
            cmd.Parameters.AddWithValue("?", Testofattura & "")
            ' RigaVE receives whatever currency code the caller passes, and ImportoVE is rounded
            ' half to even.
            cmd.Parameters.AddWithValue("?", RigaVE)
            cmd.Parameters.AddWithValue("?", Math.Round(ImportoVE, 2))
            Dim N As Integer = cmd.ExecuteNonQuery
            If N <> 1 Then
                Throw New Exception("er_InsertTranMesoReg_Ft_" & TransTableName)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "WinLine_InsertTranReg_Ft")
            Return False
        End Try

    End Function
    ' Inserimento record nella tabella temporanea dei centri di costo indicata, utilizzato
    ' in ambiente WINLINE
    Private Function WinLine_InsertTranReg_Co(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, _
                                    ByVal TransTableName As String, ByVal Centrodicosto As String, _
                                    ByVal Vocedicosto As String, ByVal Importo As Decimal, ByVal Numeroregistrazione As String,
                                    ByVal Contoavere As String, ByVal Numeroriga As Integer, ByVal Causale As FunzioniAnagrafiche.CausaleVendita, ByVal DataCompetenza As Integer)
        ' Inserts one cost-centre row, negating the amount for a credit-note reason just as the
        ' ledger insert does. Failures are logged and returned as False.
        Try

            Dim SQL As String = "INSERT INTO " & TransTableName & " (Centrodicosto,Vocedicosto,Importo,Numeroregistrazione,Contoavere,Numeroriga,Data)"
            SQL += " VALUES(?,?,?,?,?,?,?)"

            Dim cmd As OdbcCommand = Nothing
            If DBDestTran Is Nothing Then
                cmd = New OdbcCommand(SQL, DBDest)
            Else
                cmd = New OdbcCommand(SQL, DBDest, DBDestTran)
            End If

            cmd.Parameters.AddWithValue("?", Centrodicosto & "")
            cmd.Parameters.AddWithValue("?", Vocedicosto & "")
            ' Gestione segno per contropartite note di accredito
            If (Causale.Codice & "").Trim <> "" AndAlso Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                cmd.Parameters.AddWithValue("?", Math.Round(-Importo, 2))
            Else
                cmd.Parameters.AddWithValue("?", Math.Round(Importo, 2))
            End If

            cmd.Parameters.AddWithValue("?", Numeroregistrazione & "")
            cmd.Parameters.AddWithValue("?", Contoavere & "")
            cmd.Parameters.AddWithValue("?", Numeroriga)
            ' DataCompetenza must be a valid yyyyMMdd integer. It is written as yyyy-MM-dd text,
            ' and a bad value throws inside the Try, so the method returns False.
            cmd.Parameters.AddWithValue("?", DateTime.ParseExact(DataCompetenza.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"))
            Dim N As Integer = cmd.ExecuteNonQuery
            If N <> 1 Then
                Throw New Exception("er_InsertTranMesoReg_Co_" & TransTableName)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "WinLine_InsertTranReg_Co")
            Return False
        End Try

    End Function
    ' Inserimento record nella tabella temporanea dei pagamenti indicata, utilizzato
    ' in ambiente WINLINE
    Private Function WinLine_InsertTranReg_Pa(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, _
                                            ByVal TransTableName As String, ByVal Numerofattura As String, ByVal Pagamentoimporto As Decimal, _
                                            ByVal Pagamentoriduzionepagamento As Decimal, ByVal Numeroregistrazione As String,
                                            ByVal Flagfatturapagamento As Integer, ByVal CodiceProgetto As String, ByVal PagamentoVE As Integer, ByVal PagamentoimportoVE As Decimal)
        ' Inserts one payment row with its amounts rounded to two digits. Unlike the ledger and
        ' cost-centre inserts, it never flips signs.
        Try

            Dim SQL As String = "INSERT INTO " & TransTableName & " (Numerofattura,Pagamentoimporto,Pagamentoriduzionepagamento,Numeroregistrazione,Flagfatturapagamento,codiceprogetto,PagamentoVE,PagamentoimportoVE)"
            SQL += " VALUES(?,?,?,?,?,?,?,?)"

            Dim cmd As OdbcCommand = Nothing
            If DBDestTran Is Nothing Then
                cmd = New OdbcCommand(SQL, DBDest)
            Else
                cmd = New OdbcCommand(SQL, DBDest, DBDestTran)
            End If

            cmd.Parameters.AddWithValue("?", Numerofattura & "")
            cmd.Parameters.AddWithValue("?", Math.Round(Pagamentoimporto, 2))
            cmd.Parameters.AddWithValue("?", Math.Round(Pagamentoriduzionepagamento, 2))
            cmd.Parameters.AddWithValue("?", Numeroregistrazione & "")
            cmd.Parameters.AddWithValue("?", Flagfatturapagamento)
            cmd.Parameters.AddWithValue("?", CodiceProgetto & "")
            cmd.Parameters.AddWithValue("?", PagamentoVE)
            cmd.Parameters.AddWithValue("?", Math.Round(PagamentoimportoVE, 2))
            Dim N As Integer = cmd.ExecuteNonQuery
            ' A count other than one affected row is reported with the table name, then logged,
            ' and the method returns False.
            If N <> 1 Then
                Throw New Exception("er_InsertTranMesoReg_Pa_" & TransTableName)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "WinLine_InsertTranReg_Pa")
            Return False
        End Try

    End Function

#End Region


End Class
