' Posts the exchange-rate difference of one payment as a balanced two-row journal entry, and
' exports a list of sales invoices to a contabilita.txt file. PegasoWeb_InserisciDiffCambi works
' inside the caller's transaction and reports failure only through its Boolean result, so any
' rollback is left to the caller. GALDANEX_IbmACG_TransferToContabilita owns its connection and
' opens one transaction per invoice. It hands each invoice to
' GALDANEX_IbmACG_TransferToContabilita_Row together with a shared StreamWriter and a running
' progressive number. GALDANEX_IbmACG_ControllaFileContabilita checks the alias codes an invoice
' needs for that export and returns the problems as a single <BR>-separated message.
Imports System.Data.Odbc
Imports System.Text

Partial Public Class FunzioniContabilita

#Region "Funzioni di creazione registrazioni DIFF CAMBI"


    ''' <summary>
    ''' Reads the payment, its header, the due item and the configuration through DBDataRead, but
    ''' writes every record and counter, and runs the NUMREG lookup, through DBdata and DBdataTran.
    ''' On any failure it logs and returns False without rolling back, so the caller must roll back
    ''' DBdataTran to discard records already inserted.
    ''' </summary>
    Public Function PegasoWeb_InserisciDiffCambi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal KPag As Integer) As Boolean
        Try


            ' Key of the header journal record, reused as the header reference for the second row,
            ' as the parent of the analytic record and for the link to the payment.
            Dim Chiave As Integer = 0
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioneScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)

            Dim ParamContab = Utility.GetParameters("Coge", "", True)

            Dim descConto As String = ""
            Dim CmdMySql As OdbcCommand = Nothing

            Dim DataReg As Integer = 0
            Dim ElencoNumeriProtocolloUsati As New ArrayList


            'Recupero la scrittura contabile relativa al pagamento
            Dim PagamentoScad As FunzioniScadenziari.Pagamento = FunzioneScadenziari.RecuperaPagamento(DBDataRead, KPag)
            If PagamentoScad.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPagamento_" & KPag)
            End If

            ' DataReg is a yyyyMMdd integer; a payment without a date gets today's date in that
            ' form through implicit conversion. Its first four digits are later passed as the year
            ' for text substitution.
            DataReg = PagamentoScad.DataPagamento
            If DataReg = 0 Then
                DataReg = Date.Now.ToString("yyyyMMdd")
            End If

            Dim TestataPagamentoScad = FunzioneScadenziari.RecuperaTestataPagamento(DBDataRead, PagamentoScad.ChiavePagamento)
            If TestataPagamentoScad.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataPagamento_" & PagamentoScad.ChiavePagamento)
            End If

            Dim Scad As FunzioniScadenziari.Scadenza = FunzioneScadenziari.PrelevaScadenza(DBDataRead, PagamentoScad.ChiaveScadenza)
            If Scad.Chiave <= 0 Then
                Throw New Exception("er_PrelevaScadenza_" & PagamentoScad.ChiaveScadenza)
            End If


            Dim ContoDareDifCambAtt As String = ""
            Dim ContoAvereDifCambAtt As String = ""
            Dim ContoAvereCTerzi As String = ""
            Dim DescContoAvereCTerzi As String = ""

            Dim ContoDareCTerziAvere As String = ""
            Dim DescContoDareCTerziAvere As String = ""


            ' The six account codes and descriptions come from configuration keys that differ only
            ' by the CLIE or FORN part. For any other scadenziario type they stay empty strings.
            Select Case Scad.TipoScadenziario
                Case FunzioniScadenziari.TipoScadenziario.Cliente
                    ContoDareDifCambAtt = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDIFFCAMBICLIEATT")
                    ContoAvereCTerzi = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDCUTCLIE")
                    DescContoAvereCTerzi = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "VDCUTCLIE")

                    ContoAvereDifCambAtt = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDIFFCAMBICLIEPAS")

                    ContoDareCTerziAvere = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDCPECLIE")
                    DescContoDareCTerziAvere = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "VDCPECLIE")

                Case FunzioniScadenziari.TipoScadenziario.Fornitore
                    ContoDareDifCambAtt = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDIFFCAMBIFORNATT")
                    ContoAvereCTerzi = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDCUTFORN")
                    DescContoAvereCTerzi = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "VDCUTFORN")

                    ContoAvereDifCambAtt = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDIFFCAMBIFORNPAS")

                    ContoDareCTerziAvere = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDCPEFORN")
                    DescContoDareCTerziAvere = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "VDCPEFORN")
            End Select
            Dim StrCausaleDiffCambi As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CAUSALEDIFFCAMBI")
            ' Appending "" turns Nothing into an empty string, so a missing setting and a blank
            ' setting both raise the same error.
            If (StrCausaleDiffCambi & "").Trim = "" Then
                Throw New Exception("er_RecuperaValoreDefConfConta_CAUSALEDIFFCAMBI")
            End If

            Dim CausaleDiffCambi As FunzioniAnagrafiche.CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, StrCausaleDiffCambi)
            If (CausaleDiffCambi.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & StrCausaleDiffCambi)
            End If

            Dim SegnoRecordDare As SegnoRecord = SegnoRecord.Nessuno
            Dim SegnoRecordAvere As SegnoRecord = SegnoRecord.Nessuno

            ' The posted amounts are already in the main currency, so every journal record is
            ' written with rate 1.
            Dim CambioDefault As Decimal = 1
            ' Both values convert the same paid amount into the main currency, once at the due
            ' item's rate and once at the payment header's rate. Abs makes the sign of
            ' ValorePagato irrelevant. Example: paid 1100 with Scad.Cambio 1.10 and header Cambio
            ' 1.00 gives 1000 and 1100, so DiffValCambCalc is 100. A zero rate throws, which ends
            ' in the Catch with a False result.
            Dim ValorePagatoInValPrinc As Decimal = Math.Abs(PagamentoScad.ValorePagato / Scad.Cambio)
            Dim ValorePagatoInValPrincMomentoPageggio As Decimal = Math.Abs(PagamentoScad.ValorePagato / TestataPagamentoScad.Cambio)

            ' Positive when the payment-time rate yields more main currency than the original
            ' rate. Zero takes the Else branches below.
            Dim DiffValCambCalc = ValorePagatoInValPrincMomentoPageggio - ValorePagatoInValPrinc

            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = Nothing
            Dim CausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = Nothing

            Dim ContoDareCausale1 As String = ""
            Dim ContoAvereCausale1 As String = ""
            Dim DescContoAvereCausale1 As String = ""

            ' The account and signs depend on three things: customer or supplier, credit note or
            ' not, and the sign of the difference. A customer invoice and a supplier credit note
            ' share one layout, while a customer credit note and a supplier invoice share the
            ' mirrored one. In the example above (customer invoice, +100) the line account is
            ' CDIFFCAMBICLIEATT, the header is Positivo and the line is Negativo. The two signs
            ' are opposite in every branch.
            Select Case Scad.TipoScadenziario
                Case FunzioniScadenziari.TipoScadenziario.Cliente
                    CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, Scad.Causale)
                    If (CausaleVendita.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleVendita_" & Scad.Causale)
                    End If
                    If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        If DiffValCambCalc > 0 Then
                            ContoDareCausale1 = ContoAvereDifCambAtt
                            ' ContoAvereCausale1 and its description are used only as extra data
                            ' on the analytic record, never as a journal row account.
                            ContoAvereCausale1 = ContoDareCTerziAvere
                            DescContoAvereCausale1 = DescContoDareCTerziAvere
                            SegnoRecordDare = SegnoRecord.Negativo
                            SegnoRecordAvere = SegnoRecord.Positivo
                        Else
                            ContoDareCausale1 = ContoDareDifCambAtt
                            ContoAvereCausale1 = ContoAvereCTerzi
                            DescContoAvereCausale1 = DescContoAvereCTerzi
                            SegnoRecordDare = SegnoRecord.Positivo
                            SegnoRecordAvere = SegnoRecord.Negativo
                        End If
                    Else
                        If DiffValCambCalc > 0 Then
                            ContoDareCausale1 = ContoDareDifCambAtt
                            ContoAvereCausale1 = ContoAvereCTerzi
                            DescContoAvereCausale1 = DescContoAvereCTerzi
                            SegnoRecordDare = SegnoRecord.Positivo
                            SegnoRecordAvere = SegnoRecord.Negativo
                        Else
                            ContoDareCausale1 = ContoAvereDifCambAtt
                            ContoAvereCausale1 = ContoDareCTerziAvere
                            DescContoAvereCausale1 = DescContoDareCTerziAvere
                            SegnoRecordDare = SegnoRecord.Negativo
                            SegnoRecordAvere = SegnoRecord.Positivo
                        End If
                    End If

                Case FunzioniScadenziari.TipoScadenziario.Fornitore

                    CausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBDataRead, Scad.Causale)
                    If (CausaleAcquisto.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleAcquisto_" & Scad.Causale)
                    End If
                    If CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse
                        CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                        If DiffValCambCalc > 0 Then
                            ContoDareCausale1 = ContoDareDifCambAtt
                            ContoAvereCausale1 = ContoAvereCTerzi
                            DescContoAvereCausale1 = DescContoAvereCTerzi
                            SegnoRecordDare = SegnoRecord.Positivo
                            SegnoRecordAvere = SegnoRecord.Negativo
                        Else
                            ContoDareCausale1 = ContoAvereDifCambAtt
                            ContoAvereCausale1 = ContoDareCTerziAvere
                            DescContoAvereCausale1 = DescContoDareCTerziAvere
                            SegnoRecordDare = SegnoRecord.Negativo
                            SegnoRecordAvere = SegnoRecord.Positivo
                        End If
                    Else
                        If DiffValCambCalc > 0 Then
                            ContoDareCausale1 = ContoAvereDifCambAtt
                            ContoAvereCausale1 = ContoDareCTerziAvere
                            DescContoAvereCausale1 = DescContoDareCTerziAvere
                            SegnoRecordDare = SegnoRecord.Negativo
                            SegnoRecordAvere = SegnoRecord.Positivo
                        Else
                            ContoDareCausale1 = ContoDareDifCambAtt
                            ContoAvereCausale1 = ContoAvereCTerzi
                            DescContoAvereCausale1 = DescContoAvereCTerzi
                            SegnoRecordDare = SegnoRecord.Positivo
                            SegnoRecordAvere = SegnoRecord.Negativo
                        End If
                    End If

            End Select

            ' Loads the due item's holder. Its financial attributes must exist and carry a
            ' standard account, because that account receives the header record.
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, (Scad.Intestatario & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (Intestatario.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Scad.Intestatario)
            End If
            If Intestatario.AttributiFinanziari.Codice <= 0 OrElse (Intestatario.AttributiFinanziari.Codice > 0 AndAlso (Intestatario.AttributiFinanziari.ContoStandard & "").Trim = "") Then
                Throw New Exception("er_contostandard_vuoto")
            End If

            Dim DescrizioneRiga As String = CausaleDiffCambi.DescRigaDefCont
            ' Fills the causale's default row text with the invoice number, the holder's name and
            ' the year taken from the first four digits of DataReg.
            PegasoWeb_CostruisciTestoRegistrazione(DescrizioneRiga, CausaleDiffCambi, Scad.NumeroFattura, (Intestatario.RagioneSociale & "").Trim, TipoSostituzioneTxtDef.DescRiga, CInt(DataReg.ToString().Substring(0, 4)))

            Dim NumeroDocumento As String = CausaleDiffCambi.NumDocDef
            Dim NumeroProtocolloDef As String = CausaleDiffCambi.NumProtoDef
            Dim ElencoNumAutomatici As ArrayList = Nothing
            Dim ElencoNumProtocollo As ArrayList = Nothing

            ' With an automatic counter the document number is computed now, but the counter is
            ' stored only after both journal rows are in, inside the same transaction. Otherwise
            ' the causale's default text goes through placeholder substitution. The protocol
            ' number below follows the same pattern.
            If CausaleDiffCambi.TipoContNumDoc = FunzioniAnagrafiche.TipoContatore.Automatico Then
                NumeroDocumento = CalcolaNumDoc(DBdata, DBDataTran, CausaleDiffCambi, DataReg, "", 0, "", True, False, ElencoNumAutomatici)
            Else
                PegasoWeb_CostruisciTestoRegistrazione(NumeroDocumento, CausaleDiffCambi, Scad.NumeroFattura, (Intestatario.RagioneSociale & "").Trim, TipoSostituzioneTxtDef.NumDoc, CInt(DataReg.ToString().Substring(0, 4)))
            End If

            If CausaleDiffCambi.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                NumeroProtocolloDef = CalcolaNumProtocollo(DBdata, DBDataTran, CausaleDiffCambi, DataReg, "", 0, "", True, False, ElencoNumProtocollo, "")
            Else
                PegasoWeb_CostruisciTestoRegistrazione(NumeroProtocolloDef, CausaleDiffCambi, Scad.NumeroFattura, (Intestatario.RagioneSociale & "").Trim, TipoSostituzioneTxtDef.Protocollo, CInt(DataReg.ToString().Substring(0, 4)))
            End If

            ' The next registration number is the highest NUMREG in dt_coge_lg plus one, read
            ' inside the transaction. On an empty table MAX returns NULL and the number stays 1.
            Dim NumeroRegistrazione As Integer = 1
            Dim strQuery As String = "Select MAX(NUMREG) FROM dt_coge_lg"
            CmdMySql = New OdbcCommand(strQuery, DBdata, DBDataTran)
            Dim Numero As Object = CmdMySql.ExecuteScalar
            If Numero IsNot DBNull.Value Then
                NumeroRegistrazione = Integer.Parse(Numero) + 1
            End If

            descConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (Intestatario.AttributiFinanziari.ContoStandard & "").Trim)

            ' Header row 1, type "T": posts Abs(difference) on the holder's standard account with
            ' the Dare sign. It passes 0 where the second row passes Chiave, since the header has
            ' no parent yet.
            Chiave = InserisciRecordGiornale(DBdata, DBDataTran, SegnoRecordDare, False, NumeroRegistrazione, 1, (CausaleDiffCambi.Codice & "").Trim, "T", DescrizioneRiga, Scad.Valuta, 0, Math.Abs(DiffValCambCalc), CambioDefault, (Intestatario.AttributiFinanziari.ContoStandard & "").Trim, DataReg, NumeroDocumento, DataReg,
                                         DataReg, "", 0, NumeroProtocolloDef, "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, descConto, 0, (CausaleDiffCambi.CodContatoreNumProto & "").Trim)
            If Chiave <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_TESTATA")
            End If

            'attribuisco alla testata stessa Kreg
            If Not AttribuisciKregTestata(DBdata, DBDataTran, Chiave, Chiave) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & Chiave & "_KREGTESTATA_" & Chiave)
            End If

            descConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoDareCausale1 & "").Trim)

            ' Row 2, type "C": posts the same amount on the account chosen above with the opposite
            ' sign and references the header through Chiave, so the two rows balance.
            Dim KRecordPrimo = InserisciRecordGiornale(DBdata, DBDataTran, SegnoRecordAvere, False, NumeroRegistrazione, 2, (CausaleDiffCambi.Codice & "").Trim, "C", DescrizioneRiga, Scad.Valuta, 0, Math.Abs(DiffValCambCalc), CambioDefault, ContoDareCausale1, DataReg, NumeroDocumento, DataReg,
                             DataReg, "", 0, NumeroProtocolloDef, "", "", "", "", 0, 0, 0, 0, "", 0, Chiave, False, SezRegistrazione.PrimaNota, descConto, 0, (CausaleDiffCambi.CodContatoreNumProto & "").Trim)
            If KRecordPrimo <= 0 Then
                Throw New Exception("er_InseriscirecordGiornaleCCDiffCambi")
            End If

            ' Counters advance only after both rows were inserted, so an earlier failure leaves
            ' them untouched once the caller rolls back.
            If CausaleDiffCambi.TipoContNumDoc = FunzioniAnagrafiche.TipoContatore.Automatico Then
                If Not SettaContatoreNumDoc(DBdata, DBDataTran, CausaleDiffCambi, NumeroDocumento, DataReg) Then
                    Throw New Exception("er_SettaContatoreNumDoc_" & CausaleDiffCambi.CodContatoreNumDoc)
                End If
            End If


            If CausaleDiffCambi.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                If Not SettaContatoreProtocollo(DBdata, DBDataTran, CausaleDiffCambi.CodContatoreNumProto, NumeroProtocolloDef, DataReg) Then
                    Throw New Exception("er_SettaContatoreProtocollo_" & CausaleDiffCambi.CodContatoreNumProto)
                End If
            End If

            ' The line account must exist. An analytic record is added only when the causale does
            ' not exclude analytics and that account uses them. It hangs off the header key and
            ' carries the Avere sign.
            Dim Conto As FunzioniAnagraficheCoge.Conto = FunzioniAnagraficheCoge.RecuperaConto(DBDataRead, (ContoDareCausale1 & "").Trim, False)
            If (Conto.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaConto_" & (ContoDareCausale1 & "").Trim)
            End If
            If (Not CausaleDiffCambi.EscludiAnalitica AndAlso Conto.UsaAnalitica) Then
                Dim KRecAn As Integer = InserisciRecordGiornaleCoAn(DBdata, DBDataTran, Chiave, (Conto.Codice & "").Trim, (Conto.Codice & "").Trim, (ContoAvereCausale1 & "").Trim, (DescContoAvereCausale1 & "").Trim, 0, Math.Abs(DiffValCambCalc), DataReg, DataReg, SegnoRecordAvere, "", "")
                If KRecAn <= 0 Then
                    Throw New Exception("er_InserisciRecordGiornaleCoAn_DiffCambi")
                End If
            End If



            If Chiave > 0 Then
                ' Links the new registration to the payment record so the payment knows its
                ' exchange-difference entry.
                If Not FunzioneScadenziari.LegaRegistrazioneDiffCambiAPag(DBdata, DBDataTran, PagamentoScad.Chiave, Chiave, True, False) Then
                    Throw New Exception("er_LegaRegistrazioneDiffCambiAPag_" & PagamentoScad.Chiave)
                End If
            End If


            PegasoWeb_InserisciDiffCambi = True

        Catch ex As Exception
            Utility.LogRecord(ex, "PegasoWeb_InserisciDiffCambi")
            PegasoWeb_InserisciDiffCambi = False
        End Try
    End Function
#End Region

#Region "Trasferimento dati in contabilita"

    ''' <summary>
    ''' Returns an empty string when the invoice passes every check. Otherwise it returns one
    ''' "&lt;BR&gt;"-prefixed message per failed check, or "Errore generico" after logging an
    ''' exception. NumeroFattura is filled for the caller as soon as the invoice header is loaded.
    ''' </summary>
    Private Function GALDANEX_IbmACG_ControllaFileContabilita(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByRef NumeroFattura As String) As String

        Try

            Dim ErrorDescr As String = ""
            Dim FunzioniFatture As New FunzioniFattureVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)


            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFatture.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)
            Dim Soggetto As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            NumeroFattura = TestataFattura.NumeroFattura

            ' A customer without an alias code is reported as not coded on AS400.
            If Soggetto.AliasCodice = "" Then
                ErrorDescr = ErrorDescr & "<BR>Cliente " & Soggetto.Codice & " - " & Soggetto.RagioneSociale & " non codificato su AS400"
            End If


            ' Reads CAUSALEFISCALE of the invoice's sales causale from an_causaliven. Appending ""
            ' turns a missing value into an empty string, which is what the check tests.
            Dim CausaleFiscale As String = Utility.GetCodeValue(DBdata, "an_causaliven", TestataFattura.Causale, "CODICE", "CAUSALEFISCALE", True, Nothing, "", -1) & ""

            If CausaleFiscale = "" Then
                ErrorDescr &= "<BR>Causale fiscale su  " & TestataFattura.NumeroFattura & " non assegnata a causale " & TestataFattura.Causale & " - " & Utility.GetCodeValue(DBdata, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
            End If


            ' The currency must have a CODICEAS400 alias in dt_valute_alias. The message tells the
            ' user where to set it.
            Dim CodiceAlternativoValuta As String = Utility.GetCodeValue(DBdata, "dt_valute_alias", TestataFattura.Valuta, "CODICE", "CODICEAS400", True, Nothing, "", -1) & ""

            If CodiceAlternativoValuta = "" Then
                ErrorDescr &= "<BR>Alias Valuta su  " & TestataFattura.NumeroFattura & " non assegnata a VALUTA " & TestataFattura.Valuta & " ,impostalo in gestione alias valuta in gestione anagrafiche"
            End If

            GALDANEX_IbmACG_ControllaFileContabilita = ErrorDescr
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            GALDANEX_IbmACG_ControllaFileContabilita = "Errore generico"
        End Try
    End Function


    ''' <summary>
    ''' Writes contabilita.txt in the GENERIC path and returns that path in IndirizzoFile. It
    ''' returns True even when individual invoices fail, because those are only logged and rolled
    ''' back. It returns False only when the connection or file handling fails.
    ''' </summary>
    Public Function GALDANEX_IbmACG_TransferToContabilita(ByRef DBDataRead As OdbcConnection, ByVal ElencoFatture As String, ByRef IndirizzoFile As String, ByVal ListaKFattBollo As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()


            Dim HashAsoggetamentoFiscale As SortedList = Me.FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)

            'creo il file di contabilita Contabilita.txt e lo apro in scrittura
            Dim TextPath As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & "contabilita.txt"
            Dim ContFile As New System.IO.FileInfo(TextPath)

            ' Any previous file is deleted first because FileMode.CreateNew throws if the file
            ' already exists.
            If ContFile.Exists Then
                System.IO.File.Delete(TextPath)
            End If

            Dim FileC As New System.IO.FileStream(TextPath, IO.FileMode.CreateNew, IO.FileAccess.Write)
            ' With ASCII encoding, characters outside ASCII are written as "?".
            Dim wSW As New System.IO.StreamWriter(FileC, System.Text.Encoding.ASCII)

            ' progr grows only after a non-empty entry is transferred successfully. Failed
            ' invoices therefore leave no gap in the progressive numbers passed to the following
            ' rows.
            Dim progr As Integer = 1
            ' ElencoFatture holds comma-separated invoice keys. An empty entry, such as after a
            ' trailing comma, is skipped but still opens and commits an empty transaction. A
            ' non-numeric entry makes CInt throw into the inner Catch.
            For Each NumeroFattura In ElencoFatture.Split(",")

                Try

                    ' Each invoice gets its own transaction, so a failing invoice is rolled back
                    ' alone and the loop continues with the next one.
                    DBdataTran = DBdata.BeginTransaction()
                    If NumeroFattura <> "" Then
                        If Not GALDANEX_IbmACG_TransferToContabilita_Row(DBdata, DBdataTran, DBDataRead, wSW, CInt(NumeroFattura), progr, HashAsoggetamentoFiscale, ListaKFattBollo) Then
                            Throw New Exception("er_GALDANEX_IbmACG_TransferToContabilita_row")
                        End If
                        progr = progr + 1
                    End If

                    DBdataTran.Commit()

                Catch ex As Exception
                    Utility.LogRecord(ex, "GALDANEX_IbmACG_TransferToContabilita")
                    ' After Commit a transaction's Connection is Nothing, so this check skips
                    ' rolling back the previous invoice's committed transaction when
                    ' BeginTransaction itself fails. Rollback undoes database changes only, not
                    ' text already written to the file.
                    If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then
                        DBdataTran.Rollback()
                    End If
                End Try

            Next


            ' Closing the writer flushes it and closes the underlying FileStream.
            wSW.Close()

            IndirizzoFile = TextPath

            DBdata.Close()

            GALDANEX_IbmACG_TransferToContabilita = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            GALDANEX_IbmACG_TransferToContabilita = False
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection only when an error
            ' left it open.
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try
    End Function


#End Region


End Class
