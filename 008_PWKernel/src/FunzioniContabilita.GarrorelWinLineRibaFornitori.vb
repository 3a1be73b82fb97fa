' Exports bank receipt effects (Ri.Ba.) and supplier invoices over ODBC into the staging tables of
' a destination accounting database. The effect routine reads installments, customer and invoice
' data from the company database and writes a header row, installment rows and traceability rows.
' When a payment batch header is present, it writes two more collection rows and advances the
' caller's ByRef row counter. The supplier routine opens its own company connection and reads the
' next registration number once. It then handles each listed invoice in a pair of transactions,
' one on the company connection and one on the destination connection, committing both on success
' or rolling both back and moving on. Failures are logged and turned into a NonInviato status or a
' False return, not rethrown.
Imports System.IO
Imports Ionic.Zip
Imports TelnoVan
Imports System.Web


Partial Public Class FunzioniContabilita

#Region "Export Aziende Cliente / Fornitore"

    ''' <summary>
    ''' Writes one effect's rows through the caller's open connections and transactions and never
    ''' commits or rolls them back itself. The installment part runs only for effects still marked
    ''' NonInviato. The collection part runs only when the payment header has a key and a
    ''' registration date. Any exception is logged and yields NonInviato, so the caller decides what
    ''' to do with rows already written in its transactions.
    ''' </summary>
    Private Function GARROREL_WinLine_TransferToContabilita_RibaClie_Dati_Insert(ByRef DBdata As Odbc.OdbcConnection, _
                                                                             ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                             ByRef DBDest As Odbc.OdbcConnection, _
                                                                             ByRef DBDestTran As Odbc.OdbcTransaction, _
                                                                             ByVal ObjEffetto As FunzioniScadenziari.Effetto, _
                                                                             ByRef contaRegistrazioni As Integer, _
                                                                             ByVal HashAssoggettamentoFiscale As SortedList, _
                                                                             ByVal HashConvImp As Hashtable, _
                                                                             ByVal HashconvValute As Hashtable, _
                                                                             ByVal ObjTestataPag As FunzioniScadenziari.TestataPagamento) As FunzioniScadenziari.StatoInvioContabilita

        Try


            ' res starts as Inviato, so an effect that is already sent and has no usable payment
            ' header returns Inviato with nothing written.
            Dim res As FunzioniScadenziari.StatoInvioContabilita = PWKernel.FunzioniScadenziari.StatoInvioContabilita.Inviato
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
            Dim FunzioniModalitaPagamento As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)

            Dim listaScadenze As ArrayList
            ' A Nothing list raises an error that the outer catch turns into NonInviato.
            listaScadenze = FunzioniScadenziari.PrelevaListaScadenzeDaEffetto(DBdata, DBdataTran, ObjEffetto.Chiave)
            If listaScadenze Is Nothing Then Throw New Exception("er_PrelevaListaScadenzeDaEffetto_" & ObjEffetto.Chiave)

            'prelevo elemento cliente
            Dim ElementoCliente As PWKernel.FunzioniElementi.AnagraficaElementi
            ElementoCliente = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, ObjEffetto.Cliente)
            ' An empty customer code is treated as a failed lookup.
            If (ElementoCliente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjEffetto.Cliente)
            'alimento la struttura finanziaria
            Dim StrutturaParamFin As PWKernel.FunzioniElementi.ParametriFinanziari = ElementoCliente.AttributiFinanziari
            If (StrutturaParamFin.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaPfin_" & ElementoCliente.Codice)

            Dim ctrcont As String = ""
            ' The standard account from the financial parameters wins; the customer code is used
            ' only when that account is blank.
            ctrcont = StrutturaParamFin.ContoStandard
            If (ctrcont & "").Trim = "" Then
                Select Case Login.Azienda
                    Case "GARROREL"
                        If ElementoCliente.Tipo = "CLIENTE" Then
                            ctrcont = ElementoCliente.Codice
                            ' For one company code, customers get an "L" inserted after the first
                            ' character: code "C001" becomes account "CL001". Other element types
                            ' of that company keep an empty account.
                            ctrcont = ctrcont.Substring(0, 1) & "L" & ctrcont.Substring(1, ctrcont.Length - 1)
                        End If
                    Case Else
                        ctrcont = ElementoCliente.Codice
                End Select
            End If
            Dim P_NCONTR As Decimal = 0
            ' "IN" marks the effect registration; it is replaced by "GA" before the collection
            ' rows are written.
            Dim P_COD_REG As String = "IN"
            Dim P_DATA_REG As Integer = ObjEffetto.DataRegistrazione
            Dim P_DATA_INI As Integer = 0
            Dim P_PORTAF As String = ""
            P_PORTAF = ObjEffetto.PortafoglioRiba
            ' Every row written below needs the portfolio, so a blank one aborts the whole effect.
            If (P_PORTAF & "").Trim = "" Then Throw New Exception("er_PORTAFOGLIORIBA_Effetto_" & ObjEffetto.Chiave)
            ' The due date is copied only when it passes the date check. Otherwise P_DATA_INI
            ' keeps 0, and the check on the next line rejects the effect.
            If Utility.IsDate(ObjEffetto.DataScadenza) = True Then
                P_DATA_INI = ObjEffetto.DataScadenza
            End If
            If Utility.IsDate(P_DATA_INI) = False Then Throw New Exception("er_DATASCADENZA_Effetto_" & ObjEffetto.Chiave)
            ' The registration date read from the effect above is replaced here, so the
            ' installment rows are dated with the document date.
            P_DATA_REG = ObjEffetto.DataDoc
            Dim P_CONTO As String = ctrcont
            Dim P_IMPORTO As Decimal = ObjEffetto.Importo
            Dim P_TIPO_RIGA As String = "B"
            Dim P_NRIGA As Integer = contaRegistrazioni
            Dim P_SEGNO As Integer = 1
            Dim P_IMPOS As Integer = 0
            Dim P_TipoIvaProvenienza As String = "0"
            Dim P_Aliquota As Decimal = 0
            Dim P_IdParam As Integer = 0
            Dim P_ImportoValuta As Decimal = 0
            ' For a foreign-currency effect, P_ImportoValuta keeps the original amount and
            ' P_IMPORTO becomes the company-currency amount at the document-date rate. The row
            ' type switches to "V".
            If Login.ValutaAzienda <> ObjEffetto.Valuta Then
                If HashconvValute.ContainsKey(ObjEffetto.Valuta & "") = True Then
                    ' A currency with no mapping leaves P_IdParam at 0 rather than failing.
                    P_IdParam = HashconvValute.Item(ObjEffetto.Valuta & "")
                End If
                P_TIPO_RIGA = "V"
                Dim cambioUsato As Decimal = 0
                P_ImportoValuta = P_IMPORTO
                P_IMPORTO = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, ObjEffetto.Valuta, ObjEffetto.DataDoc, P_IMPORTO, cambioUsato)
                ' A zero rate means no exchange rate was found, which aborts the effect.
                If cambioUsato = 0 Then Throw New Exception("er_CambioUtilizzato")
            End If

            Dim scritt As Boolean = False
            Dim Tracciabilta As String = ""

            If ObjEffetto.Inviato = FunzioniScadenziari.StatoInvioContabilita.NonInviato Then

                Dim NDoc As String = ""
                ' Collects the invoice numbers of installments linked to an invoice, each followed
                ' by a space. Installments without an invoice key add nothing.
                For Each Scadenza As FunzioniScadenziari.Scadenza In listaScadenze
                    'faccio una select per prelevare fatture
                    'questro codice l'ho fittizio per aderire all'esistente

                    If Scadenza.ChiaveFattura > 0 Then
                        Dim ObjTestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdata, DBdataTran, Scadenza.ChiaveFattura)
                        If Not ObjTestataFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Scadenza.ChiaveFattura)

                        NDoc &= ObjTestataFattura.NumeroFattura

                        NDoc &= " "
                    End If
                Next
                If NDoc <> "" Then
                    ' With invoices 101 and 102 the description becomes "Eff. Ri.Ba. ft. n.101 102
                    ' ". With no linked invoice it stays empty.
                    NDoc = "Eff. Ri.Ba. ft. n." & NDoc
                End If


                ' The last argument takes characters 5–6 of the yyyyMMdd registration date, which
                ' is its month number. The effect's NumeroDoc is passed for both document fields.
                scritt = CBool(WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_INCLIE", P_COD_REG, P_DATA_REG, P_PORTAF, _
                                       P_CONTO, P_IMPORTO, contaRegistrazioni, P_SEGNO, P_IMPOS, P_TipoIvaProvenienza, P_Aliquota, _
                                       ObjEffetto.NumeroDoc, _
                                       ObjEffetto.NumeroDoc, P_IdParam, P_ImportoValuta, Nothing, "0", "0", NDoc, CInt(P_DATA_REG.ToString.Substring(4, 2))))
                If scritt = False Then Throw New Exception("er_InsertTranMesoReg")

                ' Each installment gets one _PA row and one traceability row, both tied to the
                ' current value of contaRegistrazioni.
                For Each Scadenza As FunzioniScadenziari.Scadenza In listaScadenze
                    Dim ImportoScad As Decimal = Scadenza.Importo
                    Dim TIPO_RIGA As Integer = 1    'dare

                    If Scadenza.ChiaveFattura > 0 Then
                        Dim ObjTestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdata, DBdataTran, Scadenza.ChiaveFattura)
                        If Not ObjTestataFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Scadenza.ChiaveFattura)
                        Dim ObjCausaleFatture As FunzioniAnagrafiche.CausaleVendita = Me.FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, ObjTestataFattura.Causale)
                        If (ObjCausaleFatture.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & ObjTestataFattura.Causale)
                        ' Installments of credit notes get row type 0; other invoice installments
                        ' get 1.
                        If ObjCausaleFatture.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            TIPO_RIGA = 0
                        Else
                            TIPO_RIGA = 1
                        End If
                        ' The traceability key combines invoice number and installment order, e.g.
                        ' invoice 101, order 2 gives "101-2".
                        Tracciabilta = ObjTestataFattura.NumeroFattura & "-" & Scadenza.Ordine

                    Else
                        If P_COD_REG = "INS" Then
                            TIPO_RIGA = 1
                            Tracciabilta = Scadenza.NumeroFattura
                        Else
                            ' Installments without an invoice get type 3 when AvanzamentoPagamento
                            ' is "A" and type 2 otherwise, and they are traced by their own
                            ' invoice number text.
                            If Scadenza.AvanzamentoPagamento = "A" Then
                                TIPO_RIGA = 3
                            Else
                                TIPO_RIGA = 2
                            End If
                            Tracciabilta = Scadenza.NumeroFattura
                        End If
                    End If

                    ' Each installment is converted separately, with the same currency and
                    ' document date as the header row, and its original amount is kept alongside.
                    Dim ImportoScadValuta As Decimal = ImportoScad
                    If Login.ValutaAzienda <> ObjEffetto.Valuta Then
                        Dim cambioScad As Decimal = 0
                        ImportoScad = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, ObjEffetto.Valuta, ObjEffetto.DataDoc, ImportoScad, cambioScad)
                        If cambioScad = 0 Then Throw New Exception("er_CambioUtilizzato")
                    End If

                    scritt = WinLine_InsertTranReg_Pa(DBDest, DBDestTran, "TRANS_REG_INCLIE_PA", _
                                                        Tracciabilta, ImportoScad, 0, contaRegistrazioni, _
                                                         TIPO_RIGA, "", P_IdParam, ImportoScadValuta)
                    If scritt = False Then Throw New Exception("er_InsertTranMesoReg_Pa")

                    'aggiungo la riga sul file di Trace
                    Dim newDare As Integer = 1
                    ' Types 2 and 3 are passed through to the traceability row as they are, while
                    ' 0 and 1 both become 1.
                    If TIPO_RIGA = 2 OrElse TIPO_RIGA = 3 Then
                        newDare = TIPO_RIGA
                    Else
                        newDare = 1
                    End If
                    If WinLine_Tracciabilita_InsertTranReg(DBDest, DBDestTran, newDare, ctrcont, Tracciabilta, P_DATA_REG, "EXP") = False Then
                        Throw New Exception("er_WinLine_Tracciabilita_InsertTranReg_" & Tracciabilta)
                    End If
                Next
            End If


            ' A payment header needs both a key and a registration date before the two collection
            ' rows are written.
            If ObjTestataPag.Chiave > 0 AndAlso ObjTestataPag.DataRegistrazione > 0 Then
                'preparo, ci metto anche una causale
                '  con riferimento alla distinta
                Dim NumDoc As String = ""
                Dim ObjDistinta As FunzioniScadenziari.Distinta = FunzioniScadenziari.RecuperaDistinta(ObjTestataPag.ChiaveDistinta)
                ' A missing batch aborts the effect before any collection row is written.
                If Not ObjDistinta.Chiave > 0 Then Throw New Exception("er_RecuperaDistinta_" & ObjTestataPag.ChiaveDistinta)

                Dim ObjBancaAzi As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(ObjDistinta.ContoCorrente)

                If (ObjBancaAzi.CodiceBanca & "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & ObjDistinta.ContoCorrente)
                NumDoc = "Rif. Dist. " & ObjDistinta.Chiave
                ' When the batch has a description, its yyyyMMdd date is appended as " -
                ' dd/MM/yyyy ". ParseExact throws on any other shape, which also aborts the
                ' effect.
                If (ObjDistinta.Descrizione & "").Trim <> "" Then NumDoc &= " - " & Date.ParseExact(ObjDistinta.Data.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & " "
                'preparo info scadenze
                Dim NDocS As String = ""
                For Each Scadenza As FunzioniScadenziari.Scadenza In listaScadenze
                    'faccio una select per prelevare fatture
                    'questro codice l'ho fittizio per aderire all'esistente

                    If Scadenza.ChiaveFattura > 0 Then
                        Dim ObjTestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdata, DBdataTran, Scadenza.ChiaveFattura)
                        If Not ObjTestataFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Scadenza.ChiaveFattura)

                        NDocS &= ObjTestataFattura.NumeroFattura

                        NDocS &= " "
                    End If
                Next

                ' E.g. batch 57 with no description and invoices 101 and 102 gives "Rif. Dist.
                ' 57Ft. n.101 102 ".
                NumDoc = NumDoc & "Ft. n." & NDocS

                P_COD_REG = "GA"

                ' The counter is ByRef, so each collection row uses a new number and the caller
                ' sees it advanced by two.
                contaRegistrazioni += 1


                ' Advance-type collections draw the portfolio from the bank's advance account and
                ' the contra account from the bank's Ri.Ba. portfolio. Otherwise the bank's Ri.Ba.
                ' account and the payment header's portfolio are used.
                If ObjTestataPag.AnticipoRiba = True Then
                    P_PORTAF = ObjBancaAzi.ContoRibaAnticipi
                    If (P_PORTAF & "").Trim = "" Then Throw New Exception("er_ContoRibaAnticipi_BancaAzienda_" & ObjTestataPag.BancaAppoggio & "_kEffetto_" & ObjEffetto.Chiave)

                    P_CONTO = ObjBancaAzi.PortafoglioRiba : If (P_CONTO & "").Trim = "" Then Throw New Exception("er_PortafoglioRiba_BancaAzienda_" & ObjTestataPag.BancaAppoggio & "_kEffetto_" & ObjEffetto.Chiave)
                    P_DATA_REG = ObjTestataPag.DataRegistrazione
                    scritt = WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_INCLIE", P_COD_REG, P_DATA_REG, P_PORTAF, _
                                                                P_CONTO, P_IMPORTO, contaRegistrazioni, P_SEGNO, P_IMPOS, P_TipoIvaProvenienza, P_Aliquota, _
                                                                ObjTestataPag.NumeroDoc, _
                                                                ObjTestataPag.NumeroDoc, _
                                                                P_IdParam, P_ImportoValuta, Nothing, "0", "0", NumDoc, CInt(P_DATA_REG.ToString.Substring(4, 2)))
                    If scritt = False Then Throw New Exception("er_InsertTranMesoReg")
                Else
                    P_PORTAF = ObjBancaAzi.ContoRiba : If (P_PORTAF & "").Trim = "" Then Throw New Exception("er_CONTORIBA_BancaAzienda_" & ObjTestataPag.BancaAppoggio & "_kEffetto_" & ObjEffetto.Chiave)
                    P_CONTO = ObjTestataPag.PortafoglioRiba : If (P_CONTO & "").Trim = "" Then Throw New Exception("er_PORTAFOGLIORIBA_TestataPag_" & ObjTestataPag.Chiave & "_kEffetto_" & ObjEffetto.Chiave)
                    P_DATA_REG = ObjTestataPag.DataRegistrazione

                    scritt = WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_INCLIE", P_COD_REG, P_DATA_REG, P_PORTAF, _
                                                                P_CONTO, P_IMPORTO, contaRegistrazioni, P_SEGNO, P_IMPOS, P_TipoIvaProvenienza, P_Aliquota, _
                                                                  ObjTestataPag.NumeroDoc, _
                                                                  ObjTestataPag.NumeroDoc, _
                                                                  P_IdParam, P_ImportoValuta, Nothing, "0", "0", NumDoc, CInt(P_DATA_REG.ToString.Substring(4, 2)))
                    If scritt = False Then Throw New Exception("er_InsertTranMesoReg")
                End If

                ' The second collection row goes to a separate table with the same column set.
                Dim strTable As String = "TRANS_REG_INCLIE_RBTRAN"


                contaRegistrazioni += 1

                ' The second row's contra account is the account used as portfolio in the first
                ' row. Its portfolio is the bank's general ledger account, so the two rows chain
                ' through that shared account.
                If ObjTestataPag.AnticipoRiba = True Then
                    P_PORTAF = ObjBancaAzi.ContoCoge : If (P_PORTAF & "").Trim = "" Then Throw New Exception("er_ContoCoge_BancaAzienda_" & ObjTestataPag.BancaAppoggio & "_kEffetto_" & ObjEffetto.Chiave)
                    P_CONTO = ObjBancaAzi.ContoRibaAnticipi : If (P_CONTO & "").Trim = "" Then Throw New Exception("er_ContoRibaAnticipi_TestataPag_" & ObjTestataPag.Chiave & "_kEffetto_" & ObjEffetto.Chiave)
                    ' The second row is dated at the effect's due date, not at the payment
                    ' registration date.
                    P_DATA_REG = P_DATA_INI


                    scritt = WinLine_InsertTranReg(DBDest, DBDestTran, strTable, P_COD_REG, P_DATA_REG, P_PORTAF, _
                                          P_CONTO, P_IMPORTO, contaRegistrazioni, P_SEGNO, P_IMPOS, P_TipoIvaProvenienza, P_Aliquota, _
                                          ObjTestataPag.NumeroDoc, _
                                          ObjTestataPag.NumeroDoc, P_IdParam, P_ImportoValuta, Nothing, "0", "0", NumDoc, CInt(P_DATA_REG.ToString.Substring(4, 2)))
                    If scritt = False Then Throw New Exception("er_InsertTranMesoReg")
                Else
                    P_PORTAF = ObjBancaAzi.ContoCoge : If (P_PORTAF & "").Trim = "" Then Throw New Exception("er_CONTOCOGE_BancaAzienda_" & ObjTestataPag.BancaAppoggio & "_kEffetto_" & ObjEffetto.Chiave)
                    P_CONTO = ObjBancaAzi.ContoRiba : If (P_CONTO & "").Trim = "" Then Throw New Exception("er_CONTORIBA_BancaAzienda_" & ObjTestataPag.BancaAppoggio & "_kEffetto_" & ObjEffetto.Chiave)
                    P_DATA_REG = P_DATA_INI

                    scritt = WinLine_InsertTranReg(DBDest, DBDestTran, strTable, P_COD_REG, P_DATA_REG, P_PORTAF, _
                                                   P_CONTO, P_IMPORTO, contaRegistrazioni, P_SEGNO, P_IMPOS, P_TipoIvaProvenienza, P_Aliquota, _
                                                   ObjTestataPag.NumeroDoc, _
                                                   ObjTestataPag.NumeroDoc, P_IdParam, P_ImportoValuta, Nothing, "0", "0", NumDoc, CInt(P_DATA_REG.ToString.Substring(4, 2)))
                    If scritt = False Then Throw New Exception("er_InsertTranMesoReg")
                End If

                res = FunzioniScadenziari.StatoInvioContabilita.Inviato
            End If
            Return res

        Catch ex As Exception
            ' Rows already inserted in the caller's transactions stay pending; only the returned
            ' status tells the caller this effect failed.
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            Return FunzioniScadenziari.StatoInvioContabilita.NonInviato
        End Try

    End Function

    ''' <summary>
    ''' Returns True at once without reading the connection or the key. The catch fills Errore with
    ''' a generic text only when the caller left it empty.
    ''' </summary>
    Private Function GARROREL_WinLine_ControllaFileContabilita_For(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer, ByRef Errore As String) As Boolean

        Try
            Return True

        Catch ex As Exception
            If Errore = "" Then Errore = "Errore generico"
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ListaChiaviFatt is a comma-separated list of supplier invoice keys. Progress goes to the job
    ''' monitor on DBSys only when ChiaveTask is positive. The method returns True even when single
    ''' invoices fail, because those failures are only logged.
    ''' </summary>
    Private Function GARROREL_WinLine_TransferToContabilita_For(ByRef DBDest As Odbc.OdbcConnection, ByRef DBDataread As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByVal ChiaveTask As Integer) As Boolean

        Dim strSql As String = ""
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDestTran As Odbc.OdbcTransaction = Nothing

        Try

            ' This company connection is opened and closed here, while DBDest, DBDataread and
            ' DBSys belong to the caller.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'inizializzo Funzioni
            Dim FunzioniPegasoWeb As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            Dim FunzioniScadenziari As FunzioniScadenziari = New FunzioniScadenziari(Login)
            Dim FunzioniFattureFornitore As FunzioniFattureFornitore = New FunzioniFattureFornitore(Login)

            ' The lookup tables are loaded once and shared by every invoice in the list.
            Dim HashCauAcquisti As SortedList = Me.FunzioniAnagrafiche.RecuperaHashCausaliAcquisto(DBDataread)
            Dim HashAssoggettamentoFiscale As SortedList = Me.FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataread)
            Dim HashConvImp As Hashtable = WinLine_CaricaHashConvImposte(DBDest, Login.Azienda)
            Dim HashConvValutueEst As Hashtable = WinLine_CaricaHashConvVeluteEst(DBDest, Login.Azienda)
            Dim HashconvPag As Hashtable = WinLine_CaricaHashConvPagamenti(DBDest, Login.Azienda)


            Dim command As Odbc.OdbcCommand = Nothing
            Dim ObjTestataFatturaFornitore As FunzioniFattureFornitore.TestataFatturaFornitore
            ObjTestataFatturaFornitore = Nothing
            Dim sequeNumFatt As Integer = 0
            Dim contaprogre As Integer = 0


            'prelevo contaprogre
            strSql = "SELECT MAX(Numeroregistrazione) FROM TRANS_REG_FOR"
            ' DBDestTran is still Nothing here, so this read runs outside any transaction.
            command = New Odbc.OdbcCommand(strSql, DBDest, DBDestTran)
            Dim contaProgs As Object = command.ExecuteScalar
            If Not contaProgs Is DBNull.Value Then
                contaprogre = Integer.Parse(contaProgs) + 1
            Else
                contaprogre = 1
            End If

            If (ListaChiaviFatt & "").Trim <> "" Then

                If ChiaveTask > 0 Then
                    ' Progress is reported as "done-total". E.g. "0-3" for "12,15,18". The total
                    ' counts every item of the split list, blank and "null" ones included.
                    If FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, sequeNumFatt & "-" & (ListaChiaviFatt & "").Trim.Split(",").Count, "") = False Then
                        Errore = "er_aggJobMonitorState"
                        Throw New Exception("er_aggJobMonitorState")
                    End If
                End If

                Dim ArrayCliente() As String = (ListaChiaviFatt & "").Trim.Split(",")
                For Each ChiaveFattura As String In ArrayCliente

                    ' Blank and "null" entries are skipped without touching the progress count.
                    If (ChiaveFattura & "").Trim <> "" AndAlso (ChiaveFattura & "").Trim <> "null" Then

                        Try


                            ' Each invoice gets fresh transactions on both connections, so one
                            ' failed invoice does not undo those already committed.
                            DBdataTran = DBdata.BeginTransaction
                            DBDestTran = DBDest.BeginTransaction

                            ' A non-numeric key makes Integer.Parse throw. The inner catch logs it
                            ' and the loop moves to the next key.
                            ObjTestataFatturaFornitore = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBdata, DBdataTran, Integer.Parse((ChiaveFattura & "").Trim))
                            If Not ObjTestataFatturaFornitore.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Integer.Parse((ChiaveFattura & "").Trim))

                            'ritorno array scadenze fatte con kfittizo
                            'inserisco le scadenze
                            'controllo se tutte scadute
                            'se tutte scadute
                            Dim TutteScad As Boolean = True
                            ' TutteScad stays True only if every installment has
                            ' AvanzamentoPagamento "N" and LivelloSoll 0. An empty list also
                            ' leaves it True.
                            Dim ListaScadenzeFatt As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBdata, DBdataTran, ObjTestataFatturaFornitore.Chiave, FunzioniScadenziari.TipoScadenziario.Fornitore)
                            For Each Scadenza As FunzioniScadenziari.Scadenza In ListaScadenzeFatt
                                If Scadenza.AvanzamentoPagamento <> "N" OrElse Scadenza.LivelloSoll > 0 Then
                                    TutteScad = False : Exit For
                                End If
                            Next
                            If TutteScad Then
                                ' Only then are the invoice's installments inserted again into the
                                ' schedule, inside the same company transaction.
                                If FunzioniScadenziari.InserisciScadenziario(DBDataread, DBdata, DBdataTran, ObjTestataFatturaFornitore.Chiave, FunzioniScadenziari.TipoScadenziario.Fornitore) = False Then Throw New Exception("er_InserisciScadenziarioFatturaFornitore_" & ObjTestataFatturaFornitore.Chiave)
                            End If

                            ' The row data is written with the current registration number. The
                            ' invoice is then flagged as sent, and both steps must succeed before
                            ' anything is committed.
                            If GARROREL_WinLine_TransferToContabilita_For_Dati(DBdata, DBdataTran, DBDest, DBDestTran, DBDataread, ObjTestataFatturaFornitore, contaprogre, HashCauAcquisti, HashAssoggettamentoFiscale, HashConvImp, HashConvValutueEst) = False Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_For_Dati_" & ObjTestataFatturaFornitore.Chiave)
                            If FunzioniFattureFornitore.SettaFlagSentContabilita(DBdata, DBdataTran, ObjTestataFatturaFornitore.Chiave, True) = False Then Throw New Exception("er_SettaFlagSentContabilita_" & ObjTestataFatturaFornitore.Chiave)

                            ' The number advances only after a successful invoice, so a
                            ' rolled-back invoice does not use one up.
                            contaprogre += 1

                            ' The company transaction is committed before the destination one.
                            DBdataTran.Commit()
                            DBDestTran.Commit()

                            sequeNumFatt += 1

                            If ChiaveTask > 0 Then
                                If FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, sequeNumFatt & "-" & (ListaChiaviFatt & "").Trim.Split(",").Count, "") = False Then
                                    Errore = "er_aggJobMonitorState"
                                    Throw New Exception("er_aggJobMonitorState")
                                End If
                            End If

                        Catch ex As Exception
                            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
                            ' After a commit a transaction's Connection is Nothing, so a failure
                            ' in the later progress update does not try to roll back work already
                            ' committed.
                            If Not DBdataTran Is Nothing AndAlso Not DBdataTran.Connection Is Nothing Then DBdataTran.Rollback()
                            If Not DBDestTran Is Nothing AndAlso Not DBDestTran.Connection Is Nothing Then DBDestTran.Rollback()
                        End Try
                    End If
                Next
            End If

            ' Reaching this line means the loop ended, whatever the number of invoices that failed
            ' inside it.
            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            Return False
        Finally
            ' Closes the company connection on every path, including early exceptions before the
            ' loop.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try



    End Function

#End Region

End Class
