' Records a payment as a general-journal registration, using the caller's data connection and
' transaction for all reads and writes of journal and schedule rows; account, causal and registry
' lookups use a separate read connection. A header row is inserted first and its key (PosReg) is
' handed to one counterpart row for each linked schedule of the payment header. Each counterpart's
' company-currency amount is summed with a sign that depends on the register and the row sign.
' After the numbers, the note and the payment header are written back, that sum replaces the
' header's company-currency amount. When an expense amount is given, a second two-row registration
' with its own causal follows.
Imports System.Data.Odbc
Imports Ionic.Zip
Imports PWKernel.FunzioniScadenziari

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Inserts the payment registration and returns True, or logs any exception and returns False.
    ''' Dates are integers and the year used for text resolution is the first four characters of
    ''' DataRegistrazione as text. ListaKScadAnticipo is a comma-separated list of schedule keys
    ''' whose full schedule amount is used instead of the paid value. Rows written before a failure
    ''' are not removed here, so the outcome of the caller's transaction decides whether they
    ''' persist.
    ''' </summary>
    Public Function PegasoWeb_InserisciPagamento(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, DataDoc As Integer, DataRegistrazione As Integer, NumDoc As String, Valuta As String, ImportoPag As Decimal,
                                                                 ContoTestata As String, Nota As String, TipoScadenziario As FunzioniScadenziari.TipoScadenziario, KtestataPag As Integer, TipoPagamento As String, CodCausFisc As String, DataDocSpese As Integer,
                                                                 CodContoSpese As String, ImportoSpese As Decimal, CausFiscSpese As String, CentroCostoSpese As String, VoceCostoSpese As String, ValutaSpese As String, CambioSpese As Decimal,
                                                                 ListaKScadAnticipo As String,
                                                                 Optional InvertiSegnoSpese As Boolean = False, Optional SezReg As SezRegistrazione = SezRegistrazione.PrimaNota) As Boolean
        'Inserisce pagamento 
        Try
            ' Receives the key returned by InserisciRecordGiornale for the payment header row.
            ' Every counterpart row, the link to the payment and all later header updates refer to
            ' it. In the expense section it is reused for the expense header.
            Dim PosReg As Integer = 0
            ' Each helper is built with the same Login as this instance, so they all share its
            ' company currency and company country settings.
            Dim FunzionePW As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniScd As New FunzioniScadenziari(Me.Login)
            Dim FunzioniFattVen As New FunzioniFattureVendita(Me.Login)
            Dim FunzioniFattAcq As New FunzioniFattureFornitore(Me.Login)
            Dim FunzioniElem As New FunzioniElementi(Me.Login)
            Dim FunzioniPag As New FunzioniModalitaPagamento(Me.Login)
            Dim FunzioniCoge As New FunzioniAnagraficheCoge(Me.Login)
            Dim ParamCOGE As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim MyCommand As OdbcCommand = Nothing
            ' Country table read through the read-only connection and keyed by country code; it is
            ' looked up with Login.NazioneAzienda further down.
            Dim HashNazioni As SortedList = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)

            'Carico la testata del pagamento
            Dim TestataPag As FunzioniScadenziari.TestataPagamento = FunzioniScd.RecuperaTestataPagamento(DBdata, DBdataTran, KtestataPag)
            ' A key of zero or less is how the retrieval reports a missing payment header.
            ' Throwing here sends control to the Catch, which logs the error and returns False
            ' before anything is written.
            If TestataPag.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataPagamento_" & KtestataPag)
            End If

            'TESTATA
            If Login.NazioneAzienda = "" Then
                ' A company country must be configured, because the country table lookup below is
                ' keyed by it.
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If

            'Determino la causale fiscale
            Dim CausFisc As String = CodCausFisc
            ' Without an explicit causal code, a configured default is chosen by register type:
            ' the "INCASSO" setting for clients and the "PAGA" setting for suppliers. Any other
            ' register type keeps the blank value, and the check that follows rejects it.
            If (CausFisc Is Nothing OrElse CausFisc.Trim = "") AndAlso TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                CausFisc = FunzionePW.RecuperaValoreDefConfConta(DBDataRead, "INCASSO")
            ElseIf (CausFisc Is Nothing OrElse CausFisc.Trim = "") AndAlso TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Fornitore Then
                CausFisc = FunzionePW.RecuperaValoreDefConfConta(DBDataRead, "PAGA")
            End If
            ' The causal is still blank when neither the caller nor the default configuration
            ' supplied one.
            If CausFisc Is Nothing OrElse CausFisc.Trim = "" Then
                Throw New Exception("er_CausFisc")
            End If

            'Carico la causale
            Dim CausaleContabile As FunzioniAnagrafiche.CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausFisc)
            ' An empty Codice on the returned causal means the code was not found.
            If CausaleContabile.Codice Is Nothing OrElse CausaleContabile.Codice.Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & CausFisc)
            End If

            ' Position lists passed to the number calculators; they are not read again in this
            ' method.
            Dim Posizioni As ArrayList = Nothing
            Dim PosizioniProt As ArrayList = Nothing
            ' Protocol number for the registration. It stays blank when the causal's protocol
            ' counter is manual, and is filled from NumProtoDef further down in that case.
            Dim NumProto As String = ""
            ' Set only when NumDoc was taken from the document counter. The counter is advanced at
            ' the end only in that case, so a user-typed number under an automatic counter leaves
            ' the counter untouched.
            Dim RecuperatoNumDoc As Boolean = False
            'Se causale con contatore unico e automatico verifico se l'utente ha rinominato il numdoc
            If CausaleContabile.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico AndAlso
                    CausaleContabile.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico AndAlso
                    CausaleContabile.CodContatoreNumDoc = CausaleContabile.CodContatoreNumProto Then
                ' With both counters automatic and sharing the same counter code, one number
                ' serves as both the document number and the protocol number. A blank NumDoc is
                ' drawn from the protocol counter at the registration date; a typed NumDoc is
                ' reused as the protocol number.
                If NumDoc Is Nothing OrElse NumDoc.Trim = "" Then
                    NumProto = CalcolaNumProtocollo(DBdata, DBdataTran, CausaleContabile, DataRegistrazione, "", 0, "", True, False, PosizioniProt, "")
                    NumDoc = NumProto
                Else
                    NumProto = NumDoc
                End If
            Else
                ' Separate counters: the document number is drawn, at the document date, only when
                ' it is automatic and none was supplied. The protocol number is drawn, at the
                ' registration date, whenever its counter is automatic, even if the caller passed
                ' a document number.
                If CausaleContabile.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico AndAlso
                        (NumDoc Is Nothing OrElse NumDoc.Trim = "") Then
                    NumDoc = CalcolaNumDoc(DBdata, DBdataTran, CausaleContabile, DataDoc, "", 0, "", True, False, Posizioni)
                    RecuperatoNumDoc = True
                End If
                If CausaleContabile.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                    NumProto = CalcolaNumProtocollo(DBdata, DBdataTran, CausaleContabile, DataRegistrazione, "", 0, "", True, False, PosizioniProt, "")
                End If
            End If

            Dim NazioneAzienda As FunzioniAnagrafiche.Nazione = HashNazioni.Item(Login.NazioneAzienda)

            ' IMPOSTA RECORD
            Dim Sceneggiatura As String = ""
            ' Distinct document numbers of the settled invoices or schedules, comma-separated,
            ' used to resolve the text templates of the note and the numbers.
            Dim ListaNumDoc As String = ""
            ' Holds only the name of the last holder processed, because each branch below assigns
            ' it rather than appending.
            Dim ListaIntestatari As String = ""
            Dim RecAnagrafica As FunzioniElementi.AnagraficaElementi = Nothing
            Dim MyScadenza As FunzioniScadenziari.Scadenza = Nothing

            ' Three signs are derived from the causal sign. The header takes it as is.
            ' SegnoControp is its opposite and is used for ordinary counterparts.
            ' SegnoContropCliConti keeps the causal sign and is used for the cross cases. For
            ' example, a Positivo causal gives a Positivo header, Negativo ordinary counterparts
            ' and Positivo cross counterparts. Any sign other than Positivo or Negativo leaves all
            ' three equal.
            Dim SegnoTestata As FunzioniContabilita.SegnoRecord = CausaleContabile.Segno
            Dim SegnoControp As FunzioniContabilita.SegnoRecord = CausaleContabile.Segno
            Dim SegnoContropCliConti As FunzioniContabilita.SegnoRecord = CausaleContabile.Segno
            Dim DatiConto As String = ""

            Select Case SegnoTestata
                Case FunzioniContabilita.SegnoRecord.Positivo
                    SegnoControp = FunzioniContabilita.SegnoRecord.Negativo
                Case FunzioniContabilita.SegnoRecord.Negativo
                    SegnoControp = FunzioniContabilita.SegnoRecord.Positivo
            End Select

            ' Row number inside the registration: the header is row 1 and each counterpart
            ' increments it before insertion, so rows are numbered 2, 3, … in processing order.
            Dim NumReg As Integer = 1
            Dim Comando As String = ""
            ' Signed running total of counterpart amounts in company currency. At the end it
            ' replaces the header's company-currency amount, which was inserted from ImportoPag.
            Dim ImportoTotValAz As Decimal = 0

            'Ricavo l'importo in valuta azienda
            Dim ImportoValAz As Decimal = Math.Round(ImportoPag, 2, MidpointRounding.AwayFromZero)

            'Carico il cambio
            Dim CambioTestPag As Decimal = TestataPag.Cambio
            ' A zero rate is rejected even when the payment is already in company currency,
            ' because this check runs before the currency comparison; it also prevents the
            ' division below from failing.
            If CambioTestPag = 0 Then Throw New Exception("er_CambioReg_Pag_")
            ' Foreign amounts are divided by the payment header's rate and rounded half away from
            ' zero. For example, 110.00 at a rate of 1.1 gives 100.00, and 10.005 in company
            ' currency becomes 10.01.
            If Login.ValutaAzienda <> Valuta Then
                'Converto l'importo in euro
                ImportoValAz = Math.Round(ImportoPag / CambioTestPag, 2, MidpointRounding.AwayFromZero)
            End If

            ' Registration number = highest NUMREG in dt_coge_lg + 1, read inside the caller's
            ' transaction. An empty table returns DBNull and keeps 1; a maximum of 41 gives 42.
            ' The expense registration later uses this value + 1 without reading the table again.
            Dim Contatore As Integer = 1
            'CALCOLA Il PROSSIMO NUMERO DI REGISTRAZIONE
            Comando = "Select MAX(NUMREG) FROM dt_coge_lg"
            MyCommand = New OdbcCommand(Comando, DBdata, DBdataTran)
            Dim ValContatore As Object = MyCommand.ExecuteScalar
            If ValContatore IsNot DBNull.Value Then
                Contatore = Integer.Parse(CStr(ValContatore)) + 1
            End If
            ' The account description is stored on the header row. The header is inserted as type
            ' "T", row 1, with the provisional amounts ImportoPag and ImportoValAz and a header
            ' key of 0; the header key is filled in right after the insert.
            DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (ContoTestata & "").Trim)
            'INSERISCI LA TESTATA
            PosReg = InserisciRecordGiornale(DBdata, DBdataTran, SegnoTestata, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "T", Nota, Valuta,
                                             ImportoPag, ImportoValAz, CambioTestPag, ContoTestata, DataDoc, NumDoc, DataRegistrazione, DataRegistrazione,
                                             "", 0, NumProto, "", "", "", "", 0, 0, 0, 0,
                                             "", 0, 0, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim)
            ' A key of zero or less means the header row was not inserted.
            If PosReg <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_TESTATA")
            End If
            ' The header row points to itself as its own header. Counterparts pass PosReg in the
            ' same argument position to join this registration.
            If Not AttribuisciKregTestata(DBdata, DBdataTran, PosReg, PosReg) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & PosReg & "_KREGTESTATA_" & PosReg)
            End If

            'Carica le scadenze collegate alla registrazione
            Dim ListaPagamentiPag As ArrayList = FunzioniScd.RecuperaListaPagamentiDaChiaveTestata(DBdata, DBdataTran, TestataPag.Chiave)
            Dim PagamentoPag As FunzioniScadenziari.Pagamento
            Dim ImportoPagScaden As Decimal
            Dim ImportoPagScadenValAz As Decimal
            ' Schedules come from the payment lines of this payment header. With no lines, only
            ' the header exists, and ImportoTotValAz stays 0, so the rebalancing below sets the
            ' header's company-currency amount to 0 whenever it was not already 0.
            If ListaPagamentiPag IsNot Nothing AndAlso ListaPagamentiPag.Count > 0 Then
                For Each PagamentoPag In ListaPagamentiPag
                    ' Amounts are reset per payment line so a skipped line cannot carry values
                    ' into the next one.
                    ImportoPagScaden = 0
                    ImportoPagScadenValAz = 0
                    'Carica la scadenza
                    MyScadenza = FunzioniScd.PrelevaScadenza(DBdata, DBdataTran, PagamentoPag.ChiaveScadenza)
                    ' Every payment line must point to an existing schedule; a missing one aborts
                    ' the whole insert.
                    If MyScadenza.Chiave <= 0 Then
                        Throw New Exception("er_PrelevaScadenza_" & PagamentoPag.ChiaveScadenza)
                    End If

                    'Determina sel'importo referenziato è derivato da una registrazione di anticipo
                    'Se SI' O DI STORNO 
                    If ("," & ListaKScadAnticipo & ",").IndexOf("," & MyScadenza.Chiave & ",") <> -1 Then
                        'CalcolaImporto Totale Anticipo                
                        ImportoPagScaden = Math.Round(MyScadenza.Importo, 2, MidpointRounding.AwayFromZero)
                        ' Listed schedules use the whole schedule amount instead of the value paid
                        ' on this line. The membership test wraps both the list and the key in
                        ' commas, so key 12 matches ",5,12," but not ",112,". The company-currency
                        ' value divides the already rounded amount.
                        ImportoPagScadenValAz = ImportoPagScaden
                        If Login.ValutaAzienda <> Valuta Then
                            ImportoPagScadenValAz = Math.Round(ImportoPagScaden / CambioTestPag, 2, MidpointRounding.AwayFromZero)
                        End If
                    Else
                        'Calcola l'importo impacchettato dalla distinta (convertirlo in valuta di testata)
                        ImportoPagScaden = Math.Round(PagamentoPag.ValorePagato, 2, MidpointRounding.AwayFromZero)
                        ' Unlisted schedules use the value paid on this line. The company-currency
                        ' value divides the unrounded paid value and then rounds, so it can differ
                        ' by a cent from dividing the rounded figure.
                        ImportoPagScadenValAz = ImportoPagScaden
                        If Login.ValutaAzienda <> Valuta Then
                            ImportoPagScadenValAz = Math.Round(PagamentoPag.ValorePagato / CambioTestPag, 2, MidpointRounding.AwayFromZero)
                        End If
                    End If

                    'Se l'importo e l'importo in valuta azienda sono entrambi pari a 0 la scadenza viene saltata
                    If ImportoPagScaden = 0 AndAlso ImportoPagScadenValAz = 0 Then
                        ' A line whose amount and company-currency amount are both 0 produces no
                        ' row and does not advance NumReg.
                        Continue For
                    End If

                    ' The outer choice is the register passed by the caller. Inside, the rows
                    ' depend on whether the schedule has an invoice and on the schedule's own
                    ' register. Each combination picks its account, its sign and whether the
                    ' amount is added to or subtracted from the running total.
                    If TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                        RecAnagrafica = Nothing
                        ' Invoice-backed schedule: the account and document number come from the
                        ' invoice header rather than from the schedule.
                        If MyScadenza.ChiaveFattura > 0 Then
                            If MyScadenza.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                                ' Client schedule in the client register: a sales invoice, booked
                                ' on its client account.
                                Dim TestataFatt As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattVen.RecuperaTestataFatturaVendita(DBdata, DBdataTran, MyScadenza.ChiaveFattura)
                                If TestataFatt.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & MyScadenza.ChiaveFattura)
                                End If

                                'INCREMENTA posizione
                                DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (TestataFatt.ContoCliente & "").Trim)
                                ' NumReg advances only once the account description is ready and
                                ' just before the insert, so numbers stay consecutive across
                                ' skipped lines.
                                NumReg = NumReg + 1

                                ' Ordinary counterpart: opposite sign to the header, linked to
                                ' this header through PosReg. It also carries the invoice's
                                ' payment mode and invoice key.
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                           ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, TestataFatt.ContoCliente, DataDoc, TestataFatt.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                           TestataFatt.ModalitaPagamento, TestataFatt.Chiave, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                           "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                End If
                                ' In this branch the amount is always added, whatever the row
                                ' sign.
                                ImportoTotValAz = ImportoTotValAz + ImportoPagScadenValAz
                                'COSTRUISCI LISTA NUMDOC
                                If ("," & (ListaNumDoc & "").Trim & ",").IndexOf("," & (TestataFatt.NumeroFattura & "").Trim & ",") = -1 Then
                                    ListaNumDoc = ListaNumDoc & "," & (TestataFatt.NumeroFattura & "").Trim
                                End If
                                ' The append always puts a comma first, so the first entry leaves
                                ' ",F1", which is trimmed here to "F1". A number already present,
                                ' such as F1 in ",F1,F2,", is not added again.
                                If ListaNumDoc.StartsWith(",") Then ListaNumDoc = ListaNumDoc.TrimStart(","c)

                                'COSTRUISCI LISTA INTESTATARI
                                RecAnagrafica = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, (TestataFatt.IntestatarioOriginale & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                ' The holder is taken from the invoice's original holder, and a
                                ' missing registry record aborts the insert.
                                If (RecAnagrafica.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & (TestataFatt.IntestatarioOriginale & "").Trim)
                                End If
                                ' Only the holder name is recorded in this branch; the account is
                                ' the invoice's client account.
                                ListaIntestatari = RecAnagrafica.RagioneSociale
                            ElseIf MyScadenza.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Fornitore Then
                                ' Supplier schedule in the client register, the cross case: a
                                ' purchase invoice booked on the supplier's account.
                                Dim TestataFatt As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFattAcq.RecuperaTestataFatturaFornitore(DBdata, DBdataTran, MyScadenza.ChiaveFattura)
                                If TestataFatt.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataFatturaFornitore_" & MyScadenza.ChiaveFattura)
                                End If

                                'Carico l'anagrafica del fornitore
                                RecAnagrafica = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, (TestataFatt.CodiceElemento & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                If (RecAnagrafica.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & (TestataFatt.CodiceElemento & "").Trim)
                                End If
                                'Carico i parametri finanziari del fornitore
                                Dim PFinFornit As FunzioniElementi.ParametriFinanziari = RecAnagrafica.AttributiFinanziari
                                ' The supplier's financial attributes must exist, since they
                                ' decide the account.
                                If (PFinFornit.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaPfin_" & RecAnagrafica.Codice)
                                End If
                                Dim ContoFornit As String = ""
                                ' The standard account from the financial attributes is used when
                                ' it is set; otherwise the element code itself serves as the
                                ' account code.
                                If (PFinFornit.ContoStandard & "").Trim <> "" Then
                                    ContoFornit = PFinFornit.ContoStandard
                                Else
                                    'Copio il codice anagrafica in automatico
                                    ContoFornit = TestataFatt.CodiceElemento
                                End If

                                'INCREMENTA posizione
                                DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (ContoFornit & "").Trim)
                                NumReg = NumReg + 1

                                ' Cross counterpart: it keeps the causal sign, the same as the
                                ' header.
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoContropCliConti, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                           ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoFornit, DataDoc, TestataFatt.Numero, DataRegistrazione, DataRegistrazione,
                                                           TestataFatt.ModalitaPagamento, TestataFatt.Chiave, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                           "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                End If
                                ' Cross amounts are subtracted from the running total.
                                ImportoTotValAz = ImportoTotValAz - ImportoPagScadenValAz
                                'COSTRUISCI LISTA NUMDOC
                                If ("," & (ListaNumDoc & "").Trim & ",").IndexOf("," & (TestataFatt.Numero & "").Trim & ",") = -1 Then
                                    ListaNumDoc = ListaNumDoc & "," & (TestataFatt.Numero & "").Trim
                                End If
                                If ListaNumDoc.StartsWith(",") Then ListaNumDoc = ListaNumDoc.TrimStart(","c)
                            End If
                        Else
                            'Il pagamento non ha una fattura
                            RecAnagrafica = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, (MyScadenza.Intestatario & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                            ' No invoice: the schedule's own holder supplies the account, and the
                            ' document number comes from the schedule.
                            If (RecAnagrafica.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaAnagraficaElementi_" & (MyScadenza.Intestatario & "").Trim)
                            End If

                            'Carico i parametri finanziari del cliente
                            Dim PFinClient As FunzioniElementi.ParametriFinanziari = RecAnagrafica.AttributiFinanziari
                            ' The holder's financial attributes must exist, as in the invoice
                            ' branches.
                            If (PFinClient.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaPfin_" & RecAnagrafica.Codice)
                            End If
                            ListaIntestatari = RecAnagrafica.RagioneSociale

                            ' The account falls back to the registry code when no standard account
                            ' is set.
                            Dim ContoClient As String = ""
                            If (PFinClient.ContoStandard & "").Trim <> "" Then
                                ContoClient = PFinClient.ContoStandard
                            Else
                                'Copio il codice anagrafica in automatico
                                ContoClient = RecAnagrafica.Codice
                            End If

                            'INCREMENTA posizione
                            DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (ContoClient & "").Trim)
                            ' Remembers which sign the inserted row used, so that the total update
                            ' after the insert matches it.
                            Dim SegnoContropPag As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Nessuno
                            NumReg = NumReg + 1
                            ' Client schedules and supplier schedules with causale "ANT" get the
                            ' opposite sign; other supplier schedules keep the causal sign.
                            If MyScadenza.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                                SegnoContropPag = SegnoControp
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                           ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoClient, DataDoc, MyScadenza.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                           "", 0, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                           "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                End If
                            Else
                                ' The three inserts differ only in sign; account, amounts and
                                ' document number are the same.
                                If MyScadenza.Causale = "ANT" Then
                                    SegnoContropPag = SegnoControp
                                    If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                            ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoClient, DataDoc, MyScadenza.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                            "", 0, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                            "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                        Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                    End If
                                Else
                                    SegnoContropPag = SegnoContropCliConti
                                    If InserisciRecordGiornale(DBdata, DBdataTran, SegnoContropCliConti, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                            ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoClient, DataDoc, MyScadenza.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                            "", 0, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                            "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                        Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                    End If
                                End If
                            End If
                            'COSTRUISCI LISTA NUMDOC
                            If ("," & (ListaNumDoc & "").Trim & ",").IndexOf("," & (MyScadenza.NumeroFattura & "").Trim & ",") = -1 Then
                                ListaNumDoc = ListaNumDoc & "," & (MyScadenza.NumeroFattura & "").Trim
                            End If
                            If ListaNumDoc.StartsWith(",") Then ListaNumDoc = ListaNumDoc.TrimStart(","c)

                            'Aumento l'importo in funzione del segno
                            If SegnoContropPag = FunzioniContabilita.SegnoRecord.Negativo Then
                                ImportoTotValAz = ImportoTotValAz + ImportoPagScadenValAz
                            Else
                                ImportoTotValAz = ImportoTotValAz - ImportoPagScadenValAz
                            End If

                        End If


                    ElseIf TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Fornitore Then
                        ' The supplier register mirrors the client one: same-register schedules
                        ' take the opposite sign and add, cross schedules keep the causal sign and
                        ' subtract.
                        RecAnagrafica = Nothing
                        If MyScadenza.ChiaveFattura > 0 Then
                            If MyScadenza.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Fornitore Then
                                ' Supplier schedule in the supplier register: a purchase invoice
                                ' booked on the supplier's account.
                                Dim TestataFatt As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFattAcq.RecuperaTestataFatturaFornitore(DBdata, DBdataTran, MyScadenza.ChiaveFattura)
                                If TestataFatt.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataFatturaFornitore_" & MyScadenza.ChiaveFattura)
                                End If

                                'Carico l'anagrafica del fornitore
                                RecAnagrafica = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, (TestataFatt.CodiceElemento & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                If (RecAnagrafica.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & (TestataFatt.CodiceElemento & "").Trim)
                                End If
                                'Carico i parametri finanziari del fornitore
                                Dim PFinFornit As FunzioniElementi.ParametriFinanziari = RecAnagrafica.AttributiFinanziari
                                If (PFinFornit.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaPfin_" & RecAnagrafica.Codice)
                                End If
                                ' As in the client register, the standard account wins and the
                                ' element code is the fallback.
                                Dim ContoFornit As String = ""
                                If (PFinFornit.ContoStandard & "").Trim <> "" Then
                                    ContoFornit = PFinFornit.ContoStandard
                                Else
                                    'Copio il codice anagrafica in automatico
                                    ContoFornit = TestataFatt.CodiceElemento
                                End If
                                'INCREMENTA posizione
                                DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (ContoFornit & "").Trim)
                                NumReg = NumReg + 1

                                ' Unlike the client-register invoice row, this insert passes a
                                ' blank payment mode and only the invoice key.
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                           ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoFornit, DataDoc, TestataFatt.Numero, DataRegistrazione, DataRegistrazione,
                                                           "", TestataFatt.Chiave, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                           "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                End If
                                ' Same-register invoice amounts always add.
                                ImportoTotValAz = ImportoTotValAz + ImportoPagScadenValAz
                                'COSTRUISCI LISTA NUMDOC
                                If ("," & (ListaNumDoc & "").Trim & ",").IndexOf("," & (TestataFatt.Numero & "").Trim & ",") = -1 Then
                                    ListaNumDoc = ListaNumDoc & "," & (TestataFatt.Numero & "").Trim
                                End If
                                If ListaNumDoc.StartsWith(",") Then ListaNumDoc = ListaNumDoc.TrimStart(","c)

                                'COSTRUISCI LISTA INTESTATARI
                                ListaIntestatari = RecAnagrafica.RagioneSociale
                            ElseIf MyScadenza.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                                ' Client schedule in the supplier register, the cross case: a
                                ' sales invoice.
                                Dim TestataFatt As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattVen.RecuperaTestataFatturaVendita(DBdata, DBdataTran, MyScadenza.ChiaveFattura)
                                If TestataFatt.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & MyScadenza.ChiaveFattura)
                                End If

                                'Determina il codice cliente (specificato nell'anagrafica dell'intestatario originale) da utilizzare
                                RecAnagrafica = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, (TestataFatt.IntestatarioOriginale & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                If (RecAnagrafica.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & (TestataFatt.IntestatarioOriginale & "").Trim)
                                End If
                                'Carico i parametri finanziari del cliente
                                Dim PFinClient As FunzioniElementi.ParametriFinanziari = RecAnagrafica.AttributiFinanziari
                                If (PFinClient.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaPfin_" & RecAnagrafica.Codice)
                                End If

                                'INCREMENTA posizione
                                DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (TestataFatt.ContoCliente & "").Trim)
                                NumReg = NumReg + 1

                                ' Cross counterpart with the causal sign.
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoContropCliConti, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                           ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, TestataFatt.ContoCliente, DataDoc, TestataFatt.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                           "", TestataFatt.Chiave, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                           "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                End If
                                ' Cross invoice amounts are subtracted.
                                ImportoTotValAz = ImportoTotValAz - ImportoPagScadenValAz
                                'COSTRUISCI LISTA NUMDOC
                                If ("," & (ListaNumDoc & "").Trim & ",").IndexOf("," & (TestataFatt.NumeroFattura & "").Trim & ",") = -1 Then
                                    ListaNumDoc = ListaNumDoc & "," & (TestataFatt.NumeroFattura & "").Trim
                                End If
                                If ListaNumDoc.StartsWith(",") Then ListaNumDoc = ListaNumDoc.TrimStart(","c)

                                'COSTRUISCI LISTA INTESTATARI
                                ListaIntestatari = RecAnagrafica.RagioneSociale
                            End If


                        Else
                            'Il pagamento non ha una fattura
                            RecAnagrafica = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, (MyScadenza.Intestatario & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                            ' No invoice: the schedule's holder supplies the account; a missing
                            ' registry record aborts the insert.
                            If (RecAnagrafica.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaAnagraficaElementi_" & (MyScadenza.Intestatario & "").Trim)
                            End If

                            'COSTRUISCI LISTA INTESTATARI
                            ListaIntestatari = RecAnagrafica.RagioneSociale

                            'Carico i parametri finanziari del firnitore
                            Dim PFinFornit As FunzioniElementi.ParametriFinanziari = RecAnagrafica.AttributiFinanziari
                            ' The holder's financial attributes must exist before the account can
                            ' be chosen.
                            If (PFinFornit.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaPfin_" & RecAnagrafica.Codice)
                            End If

                            ' The standard account is used when set, otherwise the registry code.
                            Dim ContoFornit As String = ""
                            If (PFinFornit.ContoStandard & "").Trim <> "" Then
                                ContoFornit = PFinFornit.ContoStandard
                            Else
                                'Copio il codice anagrafica in automatico
                                ContoFornit = RecAnagrafica.Codice
                            End If

                            'INCREMENTA posizione
                            DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (ContoFornit & "").Trim)
                            ' Remembers the sign of the inserted row for the total update below.
                            Dim SegnoContropPag As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Nessuno
                            NumReg = NumReg + 1

                            ' Client schedules with causale "ANT" take the opposite sign, other
                            ' client schedules keep the causal sign, and supplier schedules take
                            ' the opposite sign.
                            If MyScadenza.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                                If MyScadenza.Causale = "ANT" Then
                                    'Aumento l'importo in funzione del segno
                                    SegnoContropPag = SegnoControp
                                    If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                               ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoFornit, DataDoc, MyScadenza.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                               "", 0, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                               "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                        Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                    End If
                                Else
                                    'Diminiuisco l'importo in funzione del segno
                                    SegnoContropPag = SegnoContropCliConti
                                    If InserisciRecordGiornale(DBdata, DBdataTran, SegnoContropCliConti, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                               ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoFornit, DataDoc, MyScadenza.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                               "", 0, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                               "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                        Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                    End If
                                End If
                            Else
                                'Diminiuisco l'importo in funzione del segno
                                SegnoContropPag = SegnoControp
                                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, Contatore, NumReg, (CausaleContabile.Codice & "").Trim, "C", Nota, Valuta,
                                                           ImportoPagScaden, ImportoPagScadenValAz, CambioTestPag, ContoFornit, DataDoc, MyScadenza.NumeroFattura, DataRegistrazione, DataRegistrazione,
                                                           "", 0, NumProto, "", "", "", "", 0, 0, 0, 0,
                                                           "", 0, PosReg, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                                End If
                            End If

                            'COSTRUISCI LISTA NUMDOC
                            If ("," & (ListaNumDoc & "").Trim & ",").IndexOf("," & (MyScadenza.NumeroFattura & "").Trim & ",") = -1 Then
                                ListaNumDoc = ListaNumDoc & "," & (MyScadenza.NumeroFattura & "").Trim
                            End If
                            If ListaNumDoc.StartsWith(",") Then ListaNumDoc = ListaNumDoc.TrimStart(","c)

                            'Aumento l'importo in funzione del segno
                            If SegnoContropPag = FunzioniContabilita.SegnoRecord.Positivo Then
                                ImportoTotValAz = ImportoTotValAz + ImportoPagScadenValAz
                            Else
                                ImportoTotValAz = ImportoTotValAz - ImportoPagScadenValAz
                            End If
                        End If
                    End If
                Next
            End If

            'Se il pagamento è maturato durante la prima nota lego la sua registrazione all'effetto
            If KtestataPag > 0 Then
                ' The new registration is linked to the payment header only after all counterparts
                ' have been inserted.
                If Not FunzioniScd.LegaRegistrazioneAPagamento(DBdata, DBdataTran, KtestataPag, PosReg) Then
                    Throw New Exception("er_LegaRegistrazioneAPagamento_" & KtestataPag)
                End If
            End If

            'AGGIORNA NOTA SE NON COMPILATA
            If (Nota & "").Trim = "" Then
                ' A blank note falls back to the causal's default row description.
                Nota = CausaleContabile.DescRigaDefCont
            End If

            'AGGIORNA NUMDOC SE NON COMPILATO
            If (NumDoc & "").Trim = "" AndAlso CausaleContabile.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Manuale Then
                ' Defaults apply only to manual counters; automatic numbers were already drawn
                ' above.
                NumDoc = CausaleContabile.NumDocDef
            End If
            'AGGIORNA NUMERO DI PROTOCOLLO SE NON COMPILATO
            If (NumProto & "").Trim = "" AndAlso CausaleContabile.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Manuale Then
                ' The protocol default is applied only for a manual protocol counter. Next, the
                ' note text is resolved against the collected document numbers and holder name and
                ' the year from DataRegistrazione. A DataRegistrazione shorter than four
                ' characters makes Substring throw, which ends in False.
                NumProto = CausaleContabile.NumProtoDef
            End If

            'RISOLVE LE DESCRIZIONI RIGA
            PegasoWeb_CostruisciTestoRegistrazione(Nota, CausaleContabile, ListaNumDoc, ListaIntestatari, TipoSostituzioneTxtDef.DescRiga, DataRegistrazione.ToString.Substring(0, 4))

            'SETTA CONTATORI E NUMERI DOCUMENTO DEFINITIVI
            If CausaleContabile.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico AndAlso
                    CausaleContabile.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico AndAlso
                    CausaleContabile.CodContatoreNumDoc = CausaleContabile.CodContatoreNumProto Then
                'RISOLVE NUM DOC
                If Not SettaContatoreProtocollo(DBdata, DBdataTran, CausaleContabile.CodContatoreNumProto, NumProto, DataRegistrazione) Then
                    ' With a shared automatic counter only the protocol counter is advanced, with
                    ' the number that also serves as NumDoc.
                    Throw New Exception("er_SettaContatoreNumDoc_" & CausaleContabile.CodContatoreNumProto)
                End If
            Else
                'RISOLVE NUM DOC
                If CausaleContabile.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                    ' The document counter is advanced only for a number it supplied.
                    If RecuperatoNumDoc Then
                        If Not SettaContatoreNumDoc(DBdata, DBdataTran, CausaleContabile, NumDoc, DataRegistrazione) Then
                            Throw New Exception("er_SettaContatoreNumDoc_" & CausaleContabile.CodContatoreNumDoc)
                        End If
                    End If
                Else
                    ' Manual document numbers are resolved as templates and written to the header
                    ' row, which was inserted with the unresolved value.
                    PegasoWeb_CostruisciTestoRegistrazione(NumDoc, CausaleContabile, ListaNumDoc, ListaIntestatari, TipoSostituzioneTxtDef.NumDoc, DataRegistrazione.ToString.Substring(0, 4))
                    If Not ModificaNumDocTestata(DBdata, DBdataTran, PosReg, NumDoc) Then
                        Throw New Exception("er_ModificaNumDocTestata_" & PosReg)
                    End If
                End If

                'RISOLVE NUM PROTO
                If CausaleContabile.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                    ' An automatic protocol counter is advanced with the number drawn before the
                    ' rows were inserted.
                    If Not SettaContatoreProtocollo(DBdata, DBdataTran, CausaleContabile.CodContatoreNumProto, NumProto, DataRegistrazione) Then
                        Throw New Exception("er_SettaContatoreNumDoc_" & CausaleContabile.CodContatoreNumProto)
                    End If
                Else
                    ' A manual protocol number is resolved like the document number and written to
                    ' the header together with the protocol counter code.
                    PegasoWeb_CostruisciTestoRegistrazione(NumProto, CausaleContabile, ListaNumDoc, ListaIntestatari, TipoSostituzioneTxtDef.Protocollo, DataRegistrazione.ToString.Substring(0, 4))
                    If Not ModificaNumProtoTestata(DBdata, DBdataTran, PosReg, NumProto, (CausaleContabile.CodContatoreNumProto & "").Trim) Then
                        Throw New Exception("er_ModificaNumProtoTestata_" & PosReg)
                    End If
                End If

            End If
            ' Stores the resolved note on the registration; the rows were inserted with the raw
            ' note.
            If Not ModificaNotaRegistrazione(DBdata, DBdataTran, PosReg, Nota) Then
                Throw New Exception("er_ModificaNotaRegistrazione_" & PosReg)
            End If

            'MODIFICA L'HASCODE DELLA TESTATA DEL PAGAMENTO
            TestataPag = FunzioniScd.RecuperaTestataPagamento(DBdata, DBdataTran, KtestataPag)
            ' The payment header is read again after the writes above. All its stored fields are
            ' passed back unchanged except NumDoc and Nota, which take the final values.
            If TestataPag.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataPagamento_" & KtestataPag)
            End If
            If Not FunzioniScd.ModificaTestataPagamento(DBdata, DBdataTran, TestataPag.Chiave, TestataPag.DataRegistrazione, TestataPag.DataDoc, NumDoc, TestataPag.Cliente, TestataPag.Valuta, TestataPag.Importo,
                                                        TestataPag.BancaAppoggio, Nota, TestataPag.Inviato, TestataPag.DataEmissioneRiba, TestataPag.PortafoglioRiba, TestataPag.AnticipoRiba,
                                                        TestataPag.ChiaveDistinta, TestataPag.TipoPagamento, TestataPag.Cambio, False) Then
                Throw New Exception("er_Modificatestatapag_" & TestataPag.Chiave)
            End If

            'SE NECCESSARIO RIBILANCIA LA TESTATA DELLO STANDARD FISCALE
            Dim RecTest As FunzioniContabilita.RecordGiornale = Me.RecuperaRecordGiornale(DBdata, DBdataTran, PosReg)
            ' The header journal row is read back to compare its company-currency amount with the
            ' counterpart total.
            If RecTest.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRecordGiornale_" & PosReg)
            End If
            ' Only the company-currency amount is replaced; the transaction-currency amount is
            ' passed back unchanged. For example, a header of 100.00 with counterparts adding to
            ' 99.99 after rounding becomes 99.99.
            If RecTest.ImportoMovValAz <> ImportoTotValAz Then
                If Not ModificaRecord(DBdata, DBdataTran, RecTest.Chiave, RecTest.ImportoMov, ImportoTotValAz) Then
                    Throw New Exception("er_ModificaRecord_ " & RecTest.Chiave)
                End If
            End If


            'Se Ci sono le spese aggiungi il record per la registrazione delle spese
            If ImportoSpese <> 0 Then
                ' Expenses form a separate registration with the next number and their own causal.
                ' The note is cleared so it takes the expense causal's default, while a non-blank
                ' NumDoc from the payment carries over.
                Contatore = Contatore + 1
                Nota = ""
                'RECUPERA LA CAUSALE CONTABILE
                CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausFiscSpese)
                ' The expense causal must exist; the payment causal is no longer used after this
                ' point.
                If CausaleContabile.Codice Is Nothing OrElse CausaleContabile.Codice.Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleContabile_" & CausFiscSpese)
                End If

                'AGGIORNA NOTA SE NON COMPLETATA
                If (Nota & "").Trim = "" Then
                    Nota = CausaleContabile.DescRigaDefCont
                End If
                'AGGIORNA NUMDOC SE NON COMPILATO
                If (NumDoc & "").Trim = "" AndAlso CausaleContabile.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Manuale Then
                    ' Only for a manual document counter; an automatic one is handled after the
                    ' rows are inserted.
                    NumDoc = CausaleContabile.NumDocDef
                End If

                'INSERISCI TESTATA SPESA
                Dim RecContr As FunzioniAnagraficheCoge.Conto = FunzioniCoge.RecuperaConto(DBDataRead, (CodContoSpese & "").Trim, False)
                ' The expense account must exist; its code and description go on the counterpart
                ' row.
                If (RecContr.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaConto_" & (CodContoSpese & "").Trim)
                End If

                'Ricavo l'importo in valuta azienda
                Dim ImportoValAzSpese As Decimal = ImportoSpese
                ' Expenses use their own currency and rate. When the currencies differ, a zero
                ' CambioSpese makes the division throw. When they match, the amount is taken
                ' unrounded, unlike the payment amount.
                If Login.ValutaAzienda <> ValutaSpese Then
                    'Converto l'importo in euro
                    ImportoValAzSpese = Math.Round(ImportoSpese / CambioSpese, 2, MidpointRounding.AwayFromZero)
                End If

                'RISOLVE LE DESCRIZIONI RIGA
                PegasoWeb_CostruisciTestoRegistrazione(Nota, CausaleContabile, ListaNumDoc, ListaIntestatari, TipoSostituzioneTxtDef.DescRiga, DataRegistrazione.ToString.Substring(0, 4))

                ' The expense rows reuse the signs derived from the payment causal, not from the
                ' expense causal. The flag swaps both signs; any sign other than Positivo or
                ' Negativo is left unchanged.
                If InvertiSegnoSpese Then
                    If SegnoTestata = SegnoRecord.Positivo Then
                        SegnoTestata = SegnoRecord.Negativo
                        SegnoControp = SegnoRecord.Positivo
                    ElseIf SegnoTestata = SegnoRecord.Negativo Then
                        SegnoTestata = SegnoRecord.Positivo
                        SegnoControp = SegnoRecord.Negativo
                    End If
                End If

                'Trasposta testata della spesa
                DatiConto = FunzioniCoge.RecuperaDescrizioneConto(DBDataRead, (ContoTestata & "").Trim)
                ' Expense header: row 1 on the payment's header account, using the expense date
                ' and a blank protocol number.
                PosReg = InserisciRecordGiornale(DBdata, DBdataTran, SegnoTestata, False, Contatore, 1, (CausaleContabile.Codice & "").Trim, "T", Nota, ValutaSpese,
                                                 ImportoSpese, ImportoValAzSpese, CambioSpese, ContoTestata, DataDocSpese, NumDoc, DataRegistrazione, DataRegistrazione,
                                                 "", 0, "", "", "", "", "", 0, 0, 0, 0,
                                                 "", 0, 0, False, SezReg, DatiConto, 0, (CausaleContabile.CodContatoreNumProto & "").Trim)
                If PosReg <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_TESTATA")
                End If
                ' The expense header points to itself. The following counterpart is row 2 on the
                ' expense account with SegnoControp and the same amounts.
                If Not AttribuisciKregTestata(DBdata, DBdataTran, PosReg, PosReg) Then
                    Throw New Exception("er_AttribuisciKregTestata_KREG_" & PosReg & "_KREGTESTATA_" & PosReg)
                End If

                'Controparte della spesa
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, Contatore, 2, (CausaleContabile.Codice & "").Trim, "C", Nota, ValutaSpese,
                                           ImportoSpese, ImportoValAzSpese, CambioSpese, (RecContr.Codice & "").Trim, DataDocSpese, NumDoc, DataRegistrazione, DataRegistrazione,
                                           "", 0, "", "", "", "", "", 0, 0, 0, 0,
                                           "", 0, PosReg, False, SezReg, (RecContr.Descrizione & "").Trim, 0, (CausaleContabile.CodContatoreNumProto & "").Trim) <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                End If

                'RISOLVE NUM DOC
                If CausaleContabile.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                    ' Here the document number is drawn after the rows exist, at the expense
                    ' document date, then written to the header and the counter advanced. A blank
                    ' number is rejected when the causal requires one.
                    NumDoc = CalcolaNumDoc(DBdata, DBdataTran, CausaleContabile, DataDocSpese, "", 0, "", True, False, Nothing)
                    If (NumDoc & "").Trim = "" AndAlso CausaleContabile.ObbNumDoc Then
                        Throw New Exception("er_obbnumdoc")
                    End If
                    If Not ModificaNumDocTestata(DBdata, DBdataTran, PosReg, NumDoc) Then
                        Throw New Exception("er_ModificaNumDocTestata_" & PosReg)
                    End If
                    If Not SettaContatoreNumDoc(DBdata, DBdataTran, CausaleContabile, NumDoc, DataRegistrazione) Then
                        Throw New Exception("er_SettaContatoreNumDoc_" & CausaleContabile.CodContatoreNumDoc)
                    End If
                Else
                    ' A manual expense document number is resolved as a template and written to
                    ' the expense header.
                    PegasoWeb_CostruisciTestoRegistrazione(NumDoc, CausaleContabile, ListaNumDoc, ListaIntestatari, TipoSostituzioneTxtDef.NumDoc, DataRegistrazione.ToString.Substring(0, 4))
                    If Not ModificaNumDocTestata(DBdata, DBdataTran, PosReg, NumDoc) Then
                        Throw New Exception("er_ModificaNumDocTestata_" & PosReg)
                    End If
                End If

                'Inserisci anche la registrazione analitica 
                If Not CausaleContabile.EscludiAnalitica AndAlso (RecContr.Codice & "").Trim <> "" AndAlso RecContr.UsaAnalitica Then
                    ' The analytic row is added only when the causal does not exclude it and the
                    ' expense account uses analytic accounting. It uses the expense account, cost
                    ' centre, cost item and the counterpart sign.
                    If InserisciRecordGiornaleCoAn(DBdata, DBdataTran, PosReg, (CodContoSpese & "").Trim, (CodContoSpese & "").Trim, (CentroCostoSpese & "").Trim, (VoceCostoSpese & "").Trim,
                                                   ImportoSpese, ImportoValAzSpese, DataRegistrazione, DataRegistrazione, SegnoControp, "", "") <= 0 Then
                        Throw New Exception("ER_InserisciRecordGiornaleCoAn_" & PosReg)
                    End If
                End If
            End If

            ' Reached only after every insert and update has succeeded.
            Return True
        Catch ex As Exception
            ' Every failure, including the explicit checks above, is logged under this method's
            ' name and reported only as False.
            Utility.LogRecord(ex, "PegasoWeb_InserisciPagamento")
            Return False
        End Try
    End Function

End Class
