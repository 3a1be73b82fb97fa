' Transfers a sales invoice from the company database into the Galileo accounting tables. It
' resolves the invoice's customer, payment mode, sales causal and currency, then writes one
' CGMOV00W movement row for each non-zero accounting line and for each VAT line, with a shared
' running row number. It then marks the invoice header and lines as transferred in BOTE200F and
' BORI200F. For EU customers outside the company's country, on invoices that are not credit notes,
' it also calls the INTRA transfer. Every write uses the connections and transactions the caller
' passes in, and any helper returning False becomes an exception, so the caller decides whether to
' commit or roll back.
Imports System.IO
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

#Region "TRASFERIMENTO DATI AZIENDA LORRENIX IN GALILEO"

    ''' <summary>
    ''' Reads invoice lines and accounting lists through DBdata/DBdataTran and registry data through
    ''' DbDataRead, and writes only through DBDest/DBDestTran. Returns True only when every movement
    ''' row, both flag updates and any INTRA transfer succeed. Otherwise the failure is logged and
    ''' False is returned, with nothing rolled back here.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByRef DbDataRead As OdbcConnection, ByVal Profilo As String, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal HashCausaliVendita As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByVal HashAssoggettamentoFiscale As SortedList, ByVal hashNazioni As SortedList, ByVal Libreria As String, ByVal LibreriaContabilita As String, ByVal objIntestatario As FunzioniElementi.AnagraficaElementi) As Boolean

        Try
            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim FunzioniModalitaPagamento As New FunzioniModalitaPagamento(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            Dim CmdMySql As Odbc.OdbcCommand = Nothing

            '-- INTESTATARIO
            Dim IntestatarioFattura As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DbDataRead, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' The customer is looked up by IntestatarioOriginale, and a blank or missing code
            ' stops the transfer with an error naming that code.
            If (IntestatarioFattura.Codice Is Nothing OrElse DirectCast(IntestatarioFattura.Codice, String).Trim() = "") Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
            End If
            ' The local/foreign choice below compares against the company's country, so an empty
            ' company country is refused before any row is written.
            If (Login.NazioneAzienda = "") Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If
            Dim LocaEst As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            ' A null customer country counts as "", which never equals the non-empty company
            ' country, so it yields Estero. The chosen value is written into TPGICM on every
            ' movement row.
            If If(CStr(IntestatarioFattura.Nazione), "").Trim() = Login.NazioneAzienda Then
                LocaEst = FunzioniAnagrafiche.LocaEst.Locale
            Else
                LocaEst = FunzioniAnagrafiche.LocaEst.Estero
            End If

            '-- PFIN
            Dim PFIN As FunzioniElementi.ParametriFinanziari
            PFIN = IntestatarioFattura.AttributiFinanziari
            ' Financial attributes without a code count as missing and stop the transfer.
            If If(CStr(PFIN.Codice), "").Trim() = "" Then
                Throw New Exception("er_PrelevaPfin_" & IntestatarioFattura.Codice)
            End If
            '-- FINE PFIN

            Dim ContoAS As String = ""

            '-- CONTO CLIENTE
            If (PFIN.ContoStandard Is Nothing OrElse DirectCast(PFIN.ContoStandard, String).Trim() = "") Then
                ' The standard account from the financial attributes wins when it is set.
                ' Otherwise the rule depends on the logged-in company: GARROREL uses the pattern
                ' below, and any other company falls back to the invoice's original customer code.
                Select Case Login.Azienda

                    ' GARROREL customers: the first character of the code, then "L", then the rest.
                    ' For example, C123 becomes CL123. Other entity types in GARROREL leave ContoAS
                    ' empty.
                    Case "GARROREL" 'SE CLIENTE... CODICE ESTERNO + L* 
                        If IntestatarioFattura.Tipo = "CLIENTE" Then
                            ContoAS = IntestatarioFattura.Codice.Substring(0, 1) & "L" & IntestatarioFattura.Codice.Substring(1, IntestatarioFattura.Codice.Length - 1)
                        End If
                    Case Else
                        ContoAS = TestataFattura.IntestatarioOriginale
                End Select
            Else
                ContoAS = PFIN.ContoStandard
            End If
            '-- FINE CONTO CLIENTE
            '-- MODALITA PAGAMENTO
            Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento
            ' The payment-mode code becomes TipoPagamento, which is written into CDPGCM on the
            ' customer row only.
            ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DbDataRead, TestataFattura.ModalitaPagamento, False)
            If (ModalitaPagamento.Codice Is Nothing OrElse DirectCast(ModalitaPagamento.Codice, String).Trim() = "") Then
                Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)
            End If
            '-- FINE MODALITA PAGAMENTO
            '-- CAUSALE VENDITA
            Dim CausaleFattura As FunzioniAnagrafiche.CausaleVendita = Nothing
            ' A causal missing from the dictionary and a causal with a blank code both raise the
            ' same error.
            If (HashCausaliVendita.ContainsKey(TestataFattura.Causale)) Then
                CausaleFattura = HashCausaliVendita.Item(TestataFattura.Causale)
                If (CausaleFattura.Codice Is Nothing OrElse DirectCast(CausaleFattura.Codice, String).Trim() = "") Then
                    Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
                End If
            Else
                Throw New Exception("er_CausaleV_" & TestataFattura.Causale)
            End If
            '-- FINE CAUSALE
            '-- HASHTABLE TESTATA DB GALILEO
            Dim HashTestataMovimenti As New Hashtable
            Dim HashVersamenti As New Hashtable
            Dim HashScadenze As New Hashtable
            '-- FINE HASHTABLE TESTATA

            '_______________________________
            '  ELABORAZIONE TESTATA FATTURA
            '_______________________________

            '-- NAZIONE AZIENDA -------------------
            Dim NazioneFattura As FunzioniAnagrafiche.Nazione = hashNazioni.Item(Login.NazioneAzienda)
            '-- FINE NAZIONE

            '-- PARAMETRI
            Dim TotaleDiAReg As Decimal = 0
            Dim ImponibileFattura As Decimal = 0
            Dim ImponibileComprensivoSpeseEScBeniAltrui As Decimal = 0

            '-- FINE PARAMETRI


            '__________________________________
            '  ELABORAZIONE RIGHE FATTURA
            '__________________________________

            '-- RECUPERO RIGHE ---------------------------------
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBdata, DBdataTran, TestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")

            '-- FINE RECUPERO RIGHE ----------------------------

            '-- CICLO SULLE RIGHE DI FATTURA
            Dim HasRigheFattura As Boolean = False
            '---- HASHTABLE RIGHE DB GALILEO
            Dim HashRigheMovimenti As New Hashtable
            Dim HashRigheMovimentiPDC As New Hashtable
            Dim AliquotaSuRiga As String = ""
            Dim CodIvaSulRigo As String = ""
            Dim importoRigoRiga As Decimal = 0
            Dim ContiDefault As FunzioniPegasoWeb.ContiContDefault = Nothing
            Dim OmaggioGestito As Boolean = False
            Dim AssoggIva As String = ""
            Dim ImportoOmaggi As Decimal = 0

            '-- RIEPILOGO DA GALILEO --
            Dim Lorrenix_JGalileo_Cliente As String = ""
            Dim Lorrenix_JGalileo_MastroIvaVendite As String = ""
            Dim Lorrenix_JGalileo_Descrizione As String = ""

            Dim HashRigheMovimentiCausale As New Hashtable
            ' Both accounting lists must be non-empty, so the invoice must produce at least one
            ' accounting line and one tax line.
            Dim ListaCoGeFattura As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeFattura(DBdata, DBdataTran, TestataFattura.Chiave)
            If ListaCoGeFattura Is Nothing OrElse Not (ListaCoGeFattura.Count > 0) Then
                Throw New Exception("er_RecuperaListaCoGeFattura_" & TestataFattura.Chiave)
            End If
            Dim ListaImposteFattura As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBdata, DBdataTran, TestataFattura.Chiave)
            If ListaImposteFattura Is Nothing OrElse Not (ListaImposteFattura.Count > 0) Then
                Throw New Exception("er_RecuperaListaCoGeImposteFat_" & TestataFattura.Chiave)
            End If
            Dim CausaleAS As String = ""
            ' The fiscal causal of the sales causal becomes the CAUSCM value on every row, and a
            ' blank one stops the transfer.
            If (CausaleFattura.CausaleFiscale Is Nothing OrElse CausaleFattura.CausaleFiscale.Trim() = "") = False Then
                CausaleAS = CausaleFattura.CausaleFiscale
            End If
            If CausaleAS = "" Then
                Throw New Exception("er_CausaleContabile_" & CausaleFattura.Codice)
            End If
            Dim NRiga As Integer = 1
            Dim TipoManutenzione As String = ""    'INSERIMENTO
            Dim Divisione As String = ""
            Dim DescrizioneRigo As String = ""
            Dim ImponibileRiga As Decimal = 0
            Dim ImpostaRiga As Decimal = 0

            Dim OmaggioCessione As Decimal = 0
            Dim ImportoModuliBaseCessione As Decimal = 0
            Dim ImportoModuliBaseAppalto As Decimal = 0
            Dim CosiddettoNonImponibile As Decimal = 0

            Dim ValutaAS As String = ""
            Dim ValutaGalileo As String = ""
            Dim MastroSegnoPerConti As String = ""
            Dim SezionaleDefinitivo As String = ""
            Dim ProgressivoSezionaleDefinitivo As String = ""

            Dim Imposta As Decimal = 0
            Dim Bastonatura As String = ""
            Dim ImponibileVerificato As Decimal = 0
            Dim ImpostaVerificata As Decimal = 0

            Dim MeseRegistrazione As Integer = TestataFattura.DataFattura.ToString.Substring(3, 1) '-- es.  20130115 (yyyyMMgg)
            ' The invoice date is an integer in yyyyMMdd form, so its first four characters give
            ' the year: 20130115 gives 2013.
            Dim AnnoRegistrazione As Integer = TestataFattura.DataFattura.ToString.Substring(0, 4) '-- es.  20130115 (yyyyMMgg)

            Dim TipoRegistrazione As String = "01"    ' Registrazione normale 
            Dim CodiceRegistroIVA As String = "0"     ' spesometro 0 = non rientra
            ' The trimmed description is cut to 25 characters and trimmed again, so a trailing
            ' space at the cut is removed too.
            Dim DescrizioneMovimento As String = "NS. FT. " & objIntestatario.RagioneSociale & ""
            If DescrizioneMovimento.Trim.Length > 25 Then DescrizioneMovimento = DescrizioneMovimento.Trim.Substring(0, 25).Trim

            Dim TipoPagamento As String = ModalitaPagamento.Codice
            Dim AreaPresenzaConto As String = "E"
            Dim TipoManutenzioneMovimento As String = "W"
            Dim AreaProvenienza As String = "I"
            Dim CodiceMovimentoCollegato As String = ""
            Dim VAReg As Boolean = False ' in CGMOV TINYINT DEFAULT NULL COMMENT 'Registrazione in valuta straniera:   0=no, 1=sì'

            ' The payment discount is subtracted from the total: a total of 1220 with a discount
            ' of 20 gives 1200. For credit notes, both this value and the tax are then negated.
            Dim ImportoFatturaEfficace As Decimal = TestataFattura.Totale - TestataFattura.vaScontoPag
            Dim ImpostaFatturaEfficace As Decimal = TestataFattura.TotaleImposte

            Dim ImportoFatturaVA As Decimal = 0
            Dim Cambio As Decimal = 0

            If (CausaleFattura.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito) Then
                ImportoFatturaEfficace = Decimal.Multiply(ImportoFatturaEfficace, -1)
                ImpostaFatturaEfficace = Decimal.Multiply(ImpostaFatturaEfficace, -1)
            End If

            '-- Valuta cambia a seconda del documento, ma solitamente la troviamo nella testata  DBdata: AS_TEST_FATTURE FIELD: "TESOLVAL"
            If (TestataFattura.Valuta Is Nothing OrElse DirectCast(TestataFattura.Valuta, String).Trim() = "") = False Then
                ValutaGalileo = TestataFattura.Valuta
            ElseIf (NazioneFattura.CodiceValuta Is Nothing OrElse DirectCast(NazioneFattura.CodiceValuta, String).Trim() = "") = False Then
                ValutaGalileo = NazioneFattura.CodiceValuta
            Else
                Throw New Exception("er_Valuta")
            End If
            ' Euro is written as an empty code. Any other currency keeps only its first two
            ' characters, so "USD" becomes "US".
            If ValutaGalileo = "EUR" Then
                ValutaGalileo = ""
            Else
                ValutaGalileo = ValutaGalileo.Substring(0, 2)
            End If


            If (ListaCoGeFattura.Count > 0) Then
                Dim IOPdC As Boolean = False
                '_________________________________________________________________
                '__________________ COMPOSIZIONE RIGHI ____________________________

                For Each RigaFattura As FunzioniFattureVendita.CoGeFattura In ListaCoGeFattura

                    ' Zero-amount lines are skipped and do not consume a row number, because NRiga
                    ' is only incremented inside this block.
                    If (RigaFattura.Importo <> 0) Then
                        ' importo zero non va registrato
                        If (RigaFattura.ContoClie Is Nothing OrElse DirectCast(RigaFattura.ContoClie, String).Trim() = "") Then
                            RigaFattura.Importo *= -1
                            RigaFattura.Imposta *= -1
                        End If

                        If (CausaleFattura.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito) Then
                            RigaFattura.Importo *= -1
                            RigaFattura.Imposta *= -1
                        End If


#Disable Warning BC42016 ' Conversione da "Decimal" a "String".
                        ' Only the customer line is sent with IsTestata True, which fills the
                        ' partita number, payment code and agent. Gift lines and ordinary lines
                        ' post to Contropartita with IsTestata False and identical arguments.
                        If (RigaFattura.ContoClie Is Nothing OrElse DirectCast(RigaFattura.ContoClie, String).Trim() = "") = False Then
                            ' RIGO DEL CLIENTE
                            If Lorrenix_JGalileo_CGMOV_insert(DBDest, DBDestTran, NRiga, LibreriaContabilita, TestataFattura, RigaFattura.ContoClie, Lorrenix_JGalileo_Cliente, "", CausaleAS, RigaFattura.Importo, 0, ValutaGalileo, LocaEst, AreaProvenienza, TipoManutenzioneMovimento, "", Profilo, AreaPresenzaConto, TipoPagamento, DescrizioneMovimento, CodiceRegistroIVA, TipoRegistrazione, AnnoRegistrazione, MeseRegistrazione, True, RigaFattura.ImportoVa) = False Then
                                Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_TESTATA")
                            End If


                        ElseIf RigaFattura.Omaggio = True Then
                            If Lorrenix_JGalileo_CGMOV_insert(DBDest, DBDestTran, NRiga, LibreriaContabilita, TestataFattura, RigaFattura.Contropartita, Lorrenix_JGalileo_Cliente, "", CausaleAS, RigaFattura.Importo, 0, ValutaGalileo, LocaEst, AreaProvenienza, TipoManutenzioneMovimento, "", Profilo, AreaPresenzaConto, TipoPagamento, DescrizioneMovimento, CodiceRegistroIVA, TipoRegistrazione, AnnoRegistrazione, MeseRegistrazione, False, RigaFattura.ImportoVa) = False Then
                                Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_" & RigaFattura.Contropartita)

                            End If
                        Else

                            If Lorrenix_JGalileo_CGMOV_insert(DBDest, DBDestTran, NRiga, LibreriaContabilita, TestataFattura, RigaFattura.Contropartita, Lorrenix_JGalileo_Cliente, "", CausaleAS, RigaFattura.Importo, 0, ValutaGalileo, LocaEst, AreaProvenienza, TipoManutenzioneMovimento, "", Profilo, AreaPresenzaConto, TipoPagamento, DescrizioneMovimento, CodiceRegistroIVA, TipoRegistrazione, AnnoRegistrazione, MeseRegistrazione, False, RigaFattura.ImportoVa) = False Then
                                Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_" & RigaFattura.Contropartita)
                            End If


                        End If
                        NRiga += 1
                    End If
                Next

                If (ListaImposteFattura.Count > 0) Then
                    ' Tax lines are always negated, and credit notes negate them back. Each row
                    ' carries no account, the VAT code in CDIVCM, the taxable amount and the tax,
                    ' and the standard sales account for that code in COPPCM.
                    For Each ImpostaDellaFattura As FunzioniFattureVendita.CoGeImposteFat In ListaImposteFattura
                        ImpostaDellaFattura.Importo *= -1
                        ImpostaDellaFattura.Imposta *= -1
                        If (CausaleFattura.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito) Then
                            ImpostaDellaFattura.Importo *= -1
                            ImpostaDellaFattura.Imposta *= -1
                        End If
                        ' The VAT table is a SortedList, so a code missing from it yields Nothing
                        ' and the late-bound member access throws. The outer Catch turns that into
                        ' a False result.
                        If Lorrenix_JGalileo_CGMOV_insert(DBDest, DBDestTran, NRiga, LibreriaContabilita, TestataFattura, "", Lorrenix_JGalileo_Cliente, ImpostaDellaFattura.CodIva, CausaleAS, ImpostaDellaFattura.Importo, ImpostaDellaFattura.Imposta, ValutaGalileo, LocaEst, AreaProvenienza, TipoManutenzioneMovimento, HashAssoggettamentoFiscale.Item(ImpostaDellaFattura.CodIva).ContoStandardVendite & "", Profilo, AreaPresenzaConto, TipoPagamento, DescrizioneMovimento, CodiceRegistroIVA, TipoRegistrazione, AnnoRegistrazione, MeseRegistrazione, False, ImpostaDellaFattura.ImportoVa) = False Then
                            Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_ListaImposteCOGE")
                        End If
                        ' Numbering continues from the accounting-line loop, so the tax rows
                        ' follow the line rows without gaps.
                        NRiga += 1
                    Next
                End If

                '8- TUTTO OK AGGIORNA TESTATA JGALILEO
                If Lorrenix_JGalileo_UpdateFlag_Testata(DBDest, DBDestTran, Libreria, TestataFattura.NumeroFattura, TestataFattura.DataFattura) = False Then
                    Throw New Exception("er_Lorrenix_JGalileo_UpdateFlag_Testata_" & TestataFattura.NumeroFattura)
                End If

                '_________________________________________________________________________________

                If (Lorrenix_JGalileo_UpdateFlag_Righe(DBDest, DBDestTran, Libreria, TestataFattura.NumeroFattura, TestataFattura.DataFattura) = False) Then
                    Throw New Exception("er_Lorrenix_JGalileo_UpdateFlag_Righe" & TestataFattura.NumeroFattura)
                End If
                '_________________________________________________________________________________________________________________________________


                If hashNazioni.ContainsKey(If(CStr(objIntestatario.Nazione), "").Trim()) = False Then
                    Throw New Exception("er_hashNazioni_" & CStr(objIntestatario.Nazione))
                End If

                Dim NazioneIntestatario As FunzioniAnagrafiche.Nazione = hashNazioni.Item(If(CStr(objIntestatario.Nazione), "").Trim())


                ' INTRA rows are added only for EU countries other than the company's own, and
                ' never for credit notes. AggiornaTestata is passed as False here.
                If NazioneIntestatario.UE = True Then
                    If (NazioneIntestatario.Codice <> Login.NazioneAzienda) Then


                        '-- inserimento INTRA
                        If (CausaleFattura.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito) = False Then  ' INTRA SOLO sulle vendite e se non  è NOTA ACCREDITO

                            If Lorrenix_JGalileo_Transf_INTRA(DBdata, DBdataTran, DBDest, DBDestTran, DbDataRead, TestataFattura, HashCausaliVendita, HashAssoggettamentoFiscale, hashNazioni, LibreriaContabilita, objIntestatario, False) = False Then
                                Throw New Exception("er_Lorrenix_JGalileo_Transf_INTRA_" & TestataFattura.Chiave)
                            End If
                        End If
                    End If
                End If
            Else
                Throw New Exception("er_TotFatRic_" & TestataFattura.Chiave)
            End If
            Return True
        Catch ex As Exception
            ' Only the exception is logged. Rows already inserted stay in DBDestTran until the
            ' caller rolls it back.
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a single INSERT into CGMOV00W, qualified by LibreriaContabilita when that is not
    ''' empty. Some values are "?" markers and the rest are inline literals. ODBC binds markers by
    ''' position, so the order of Parametri.Add must match the order of "?" in the text. Each string
    ''' parameter goes through If(x, "") so Nothing is bound as an empty string.
    ''' </summary>
    Private Function Lorrenix_JGalileo_CGMOV_insert(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByVal NumRiga As Integer, ByVal LibreriaContabilita As String, ByVal objFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal ContoAS As String, ByVal Agente As String, ByVal AssoggIva As String, ByVal CausaleAS As String, ByVal Imponibile As Decimal, ByVal Imposta As Decimal, ByVal ValutaGalileo As String, ByVal LocaleEstero As FunzioniAnagrafiche.LocaEst, ByVal FlagIva As String, ByVal TipoManutenzione As String, ByVal ContoIva As String, ByVal Profilo As String, ByVal Flag05 As String, ByVal CodicePagamento As String, ByVal DescrizioneSuppl As String, ByVal Divisione As String, ByVal CodiceDitta As String, ByVal DataYYYY As Integer, ByVal AnnoOperazione As Integer, ByVal IsTestata As Boolean, ByVal ImportoVA As Decimal) As Boolean

        Dim testo As String = ""
        Dim Parametri As New List(Of String)
        Try
            testo = "INSERT INTO "
            If LibreriaContabilita <> "" Then testo += LibreriaContabilita & "."
            testo += "CGMOV00W (AT01CM,DT01CM,TPMVCM,CDDTCM,NPROCM,AAPRCM,ANNPCM,TPGICM,"
            testo += "DTOPCM,NONPCM,NRRGCM,CONTCM,DIVICM,NPARCM,AAOPCM,DTRGCM,CAUSCM,DSUPCM,"
            testo += "IMPOCM,CDVACM,CAMBCM,IMVACM,CDPGCM,DTDOCM,NRDOCM,CDIVCM,IMPSCM,CDAGCM,"
            testo += "DTIVCM,COPPCM,USERCM,DTUMCM,TPUMCM,UTIMCM,FL05CM) VALUES"

            testo += "('', "
            ' The yyyyMMdd date integer is concatenated unquoted as a number. The same value fills
            ' DTRGCM, DTDOCM and DTIVCM.
            testo += objFattura.DataFattura & ", " ' CMDTMV = Data di Movimento
            testo += "?, " ' CMTPMV = Tipo Movimento
            Parametri.Add(If(FlagIva, ""))
            testo += "?, " ' CMCDDT = Codice Ditta
            Parametri.Add(If(CodiceDitta, ""))
            testo += "?, " ' CMNPRO = Numero Protocollo
            Parametri.Add(If(objFattura.NumeroFattura, ""))
            testo += "'" & AnnoOperazione & "', " ' CMAAPR = Anno Protocollo
            testo += DataYYYY & ", " ' CMANPC = Anno Nascita Protocollo
            testo += "'" & LocaleEstero & "', " ' CMTPGI = Locale Estero - Vuoto=LOCALE 1=ESTERO   2=Intracomunitario
            testo += "0, " ' CMDTOP = Data Documento
            testo += "?, " ' CMNONP = Num Doc Protocollo
            Parametri.Add(If(objFattura.NumeroFattura, ""))
            testo += NumRiga & ", " ' CMNRRG = Numero Riga
            ' Inline text values are passed through Utility.ValidateString with LetterNumberDash
            ' and then wrapped in single quotes.
            testo += "'" & Utility.ValidateString(ContoAS, TelnoVan.TelnoVan.MatchType.LetterNumberDash) & "', " ' CMCONT = Conto
            testo += "?, " ' CMDIVI = Divisione
            Parametri.Add(If(Divisione, ""))
            ' Only the customer row (IsTestata) gets the invoice number as partita, the payment
            ' code and the agent. Every other row writes 0 or empty strings in those columns.
            If IsTestata = True Then
                testo += "?, " ' CMNPAR = Numero Partita
                Parametri.Add(If(objFattura.NumeroFattura, ""))
            Else
                testo += "0, " ' CMNPAR = Numero Partita
            End If
            testo += DataYYYY & ", " ' CMAAOP = Anno Operazione
            testo += objFattura.DataFattura & ", " ' CMDTRG = Data Scrittura
            testo += "'" & Utility.ValidateString(CausaleAS, TelnoVan.TelnoVan.MatchType.LetterNumberDash) & "', " ' CMCAUS = Causale
            testo += "'" & Utility.ValidateString(DescrizioneSuppl, TelnoVan.TelnoVan.MatchType.LetterNumberDash) & "', " ' CMDSUP = Descrizione Supplementare Riga
            ' Amounts are rounded to two decimals away from zero, and any comma is replaced by a
            ' point so a culture's decimal separator cannot split the value list. For example,
            ' 12.345 becomes 12.35, written as "12.35".
            testo += Math.Round(Imponibile, 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " , " ' CMIMPO = Importo -
            testo += "'" & Utility.ValidateString(ValutaGalileo, TelnoVan.TelnoVan.MatchType.LetterNumberDash) & "', " 'CMCDVA = Cod. Cambio 69 valute

            ' When the invoice currency differs from the company currency, the exchange rate is
            ' written to six decimals and the foreign amount ImportoVA to two. Otherwise both
            ' columns get 0.
            If Login.ValutaAzienda <> objFattura.Valuta Then
                testo += Math.Round(objFattura.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ", " ' CMCAMB = Cambio
                testo += Math.Round(ImportoVA, 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " , " ' CMIMVA = Imp in Euro
            Else
                testo += Math.Round(0, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " , " ' CMCAMB = Cambio
                testo += Math.Round(0, 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " , " ' CMIMVA = Imp in Euro
            End If

            If IsTestata = True Then
                testo += "'" & Utility.ValidateString(CodicePagamento, TelnoVan.TelnoVan.MatchType.LetterNumberDash) & "', " ' CMCDPG = Condizione Pagamento
            Else
                testo += "'', " ' CMCDPG = Condizione Pagamento
            End If


            testo += objFattura.DataFattura & ", " ' CMDTDO = Data Documento
            testo += "?, " ' CMNRDO = Numero Documento
            Parametri.Add(If(objFattura.NumeroFattura, ""))
            testo += "?, " ' CMCDIV = Aliquota IVA
            Parametri.Add(If(AssoggIva, ""))
            testo += Math.Round(Imposta, 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " , " ' CMIMPS = Imposta
            If IsTestata = True Then
                testo += "'" & Utility.ValidateString(Agente, TelnoVan.TelnoVan.MatchType.LetterNumberDash) & "', " ' CMCDAG = Agente
            Else
                testo += "'', " ' CMCDAG = Agente
            End If
            testo += objFattura.DataFattura & ", " ' CMDTIV = Data Competenza Iva
            testo += "?, " ' CMCOPP = Conto Partita Prestazione
            Parametri.Add(If(ContoIva, ""))
            testo += "?, " ' CMUSER = UTENTE
            Parametri.Add(If(Profilo, ""))
            ' The last-change date is the current local date in yyyyMMdd form, while user and
            ' maintenance type go in as parameters.
            testo += DateTime.Now.ToString("yyyyMMdd") & ", " ' CMDTUM = DATA ULTIMA MODIFICA
            testo += "?, " ' CMTPUM = TIPO ULTIMA MANUTENZIONE
            Parametri.Add(If(TipoManutenzione, ""))
            testo += "?, " ' CMUTIM = UTENTE ULTIMA MANUTENZIONE
            Parametri.Add(If(Profilo, ""))
            testo += "? )" ' CMFL05 = FLAG 05 LIVELLI DI USO
            Parametri.Add(If(Flag05, ""))
            ' The command is bound to DBDestTran, so the insert commits or rolls back with the
            ' caller's transaction.
            Dim CmdY As New OdbcCommand(testo, DBDest, DBDestTran)
            ' Every marker is added under the name "?", and their position in Parametri alone
            ' decides which column each value fills.
            For Each Valore As String In Parametri
                CmdY.Parameters.AddWithValue("?", Valore)
            Next
            CmdY.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            ' Besides the exception, the failing SQL text is logged together with its parameter
            ' values joined by "; ".
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Utility.LogRecord("Lorrenix_JGalileo_CGMOV_insert", testo & " [" & String.Join("; ", Parametri) & "]", TelnoVan.TelnoVan.LogLevel.Errori, "Lorrenix_JGalileo")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the header rows in BOTE200F whose ATV07 is empty as transferred ('S'), matching on
    ''' number and date. The number goes in unquoted after validation. The function returns True
    ''' even when no row matches.
    ''' </summary>
    Private Function Lorrenix_JGalileo_UpdateFlag_Testata(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByVal Libreria As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean
        Try
            Dim TestoUptTesta As String = "UPDATE " & Libreria & ".BOTE200F SET FTCTB = 'S' WHERE ATV07 = '' AND NRFTB = " & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.LetterNumberDash)
            TestoUptTesta &= " AND DTFTB = " & DataFattura

            Dim CmdUptTesta As New OdbcCommand(TestoUptTesta, DBDest, DBDestTran)
            CmdUptTesta.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Does the same for the invoice lines in BORI200F, setting FTCTS = 'S' where ATV08 is empty.
    ''' True is returned whatever the number of rows affected.
    ''' </summary>
    Private Function Lorrenix_JGalileo_UpdateFlag_Righe(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByVal Libreria As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean
        Try
            Dim TestoUptTesta As String = "UPDATE " & Libreria & ".BORI200F SET FTCTS = 'S'"
            TestoUptTesta &= " WHERE ATV08 = '' AND NRFTS = " & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.LetterNumberDash)
            TestoUptTesta &= " AND DTFTS = " & DataFattura
            Dim CmdUptTesta As New OdbcCommand(TestoUptTesta, DBDest, DBDestTran)
            CmdUptTesta.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return False
        End Try

    End Function

#End Region

#Region "TRASFERIMENTO MOVIMENTI INTRA LORRENIX IN GALILEO"

    ''' <summary>
    ''' Runs the INTRA transfer for a comma-separated list of invoice keys on its own connections.
    ''' DBdatai and DBDesti both open DBAziendaString, and DbDatasourcei opens DBAzienda2String. A
    ''' transaction is opened on DBDesti, held in DBdataTrani, and another on DbDatasourcei, held in
    ''' DBDestTrani.
    ''' </summary>
    Public Function Lorrenix_JGalileo_Transf_INTRA(ByVal ListaChiavi As String, ByVal LibreriaContabilita As String, ByVal AggiornaTestata As Boolean) As Boolean

        Dim DBdatai As New OdbcConnection
        Dim DBDesti As New OdbcConnection
        Dim DbDatasourcei As New OdbcConnection
        Dim DBdataTrani As OdbcTransaction = Nothing
        Dim DBDestTrani As OdbcTransaction = Nothing


        Try

            DBdatai.ConnectionString = Login.DBAziendaString
            DBDesti.ConnectionString = Login.DBAziendaString
            DbDatasourcei.ConnectionString = Login.DBAzienda2String

            DBdatai.Open()
            DBDesti.Open()
            DbDatasourcei.Open()

            DBdataTrani = DBDesti.BeginTransaction
            DBDestTrani = DbDatasourcei.BeginTransaction


            ' Positional mapping to the overload: DBDesti with DBdataTrani becomes the read/write
            ' source, DbDatasourcei with DBDestTrani becomes the destination, and DBdatai is the
            ' read connection without a transaction.
            Dim Test As Boolean = Lorrenix_JGalileo_Transf_INTRA(DBDesti, DBdataTrani, DbDatasourcei, DBDestTrani, DBdatai, ListaChiavi, LibreriaContabilita, AggiornaTestata)

            ' A False result rolls back both transactions, and the Finally block closes the
            ' connections.
            If Test = False Then
                DBdataTrani.Rollback()
                DBDestTrani.Rollback()
                Return False
            End If

            ' The two transactions commit one after the other. DBdataTrani is cleared after its
            ' commit so the Catch block will not try to roll back a transaction that is already
            ' committed.
            DBdataTrani.Commit()
            DBdataTrani = Nothing
            DBDestTrani.Commit()
            DBDesti.Close()
            DbDatasourcei.Close()
            DBdatai.Close()

            Return Test

        Catch ex As Exception
            ' After an exception, only transactions that are still referenced are rolled back.
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTrani Is Nothing Then
                DBdataTrani.Rollback()
            End If
            If Not DBDestTrani Is Nothing Then
                DBDestTrani.Rollback()
            End If
            Return False
        Finally
            ' The connections are closed here whatever the outcome, including after the early
            ' return on False.
            If DBdatai.State <> ConnectionState.Closed Then DBdatai.Close()
            If DBDesti.State <> ConnectionState.Closed Then DBDesti.Close()
            If DbDatasourcei.State <> ConnectionState.Closed Then DbDatasourcei.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the country, causal and VAT lookup tables once through DBdataRead and reuses them for
    ''' every key. A null or blank list returns True without doing any work. The first invoice that
    ''' fails stops the loop, and the method returns False.
    ''' </summary>
    Public Function Lorrenix_JGalileo_Transf_INTRA(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ListaChiavi As String, ByVal LibreriaContabilita As String, ByVal AggiornaTestata As Boolean) As Boolean

        Try
            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            '-- HASHTABLE
            Dim hashNazioni As SortedList = FunzioniAnagrafiche.RecuperaHashNazioni(DBdataRead)
            Dim HashCausaliVendita As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBdataRead, "")
            Dim HashAssoggettamentoFiscale As SortedList = FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBdataRead)
            '-- FINE HASHTABLE

            If (ListaChiavi Is Nothing OrElse DirectCast(ListaChiavi, String).Trim() = "") = False Then
                Dim TestataFattura As New FunzioniFattureVendita.TestataFatturaVendita
                Dim IntestatarioFattura As New FunzioniElementi.AnagraficaElementi
                ' The whole list is trimmed and then split on commas. "12, 15" gives "12" and "
                ' 15", and CInt accepts both. A non-numeric key throws and is caught as a failure.
                For Each ChiavePartita As String In DirectCast(ListaChiavi, String).Trim().Split(","c)
                    TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdata, DBdataTran, CInt(ChiavePartita))

                    ' A key that loads no header gives a key of zero or less and stops the
                    ' processing.
                    If TestataFattura.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiavePartita)
                    End If

                    ' The customer here comes from ClienteFatturazione, trimmed, whereas the
                    ' invoice transfer looks up IntestatarioOriginale.
                    IntestatarioFattura = FunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, If(TestataFattura.ClienteFatturazione, "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If (IntestatarioFattura.Codice Is Nothing OrElse DirectCast(IntestatarioFattura.Codice, String).Trim() = "") Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.ClienteFatturazione)
                    End If

                    ' AggiornaTestata is passed through from the caller. The invoice transfer, by
                    ' contrast, always passes False.
                    If Lorrenix_JGalileo_Transf_INTRA(DBdata, DBdataTran, DBDest, DBDestTran, DBdataRead, TestataFattura, HashCausaliVendita, HashAssoggettamentoFiscale, hashNazioni, LibreriaContabilita, IntestatarioFattura, AggiornaTestata) = False Then
                        Throw New Exception("er_Lorrenix_JGalileo_Transf_INTRA_" & TestataFattura.Chiave)
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region


End Class
