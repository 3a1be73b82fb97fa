' Posts a supplier invoice's ledger and tax lines into the CGMOV00W movement table of a
' destination database, one row per posting. The transfer function first checks the supplier's
' financial parameters, payment mode, purchase reason and its fiscal accounting reason, then works
' out the currency and date values shared by every row. It then passes each ledger line and each
' tax line to the insert function with a running row number. The insert function writes one
' parameterized row on the destination connection inside the caller's transaction. Both functions
' log failures and return False instead of throwing. Two helpers translate account and currency
' codes through conversion tables.
Option Strict Off
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniContabilita


    ''' <summary>
    ''' Returns True only after every ledger and tax row has been inserted. Any validation failure
    ''' or failed insert throws inside the Try, is logged and becomes False. Rows inserted before
    ''' the failure are not removed here; they stay in DBDestTran, and the caller decides whether to
    ''' commit or roll back.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf_FTFO_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, Profilo As String, TestataFattura As FunzioniFattureFornitore.TestataFatturaFornitore, HashCausaliAcquisto As SortedList, HashAssoggettamentoFiscale As SortedList, hashNazioni As SortedList, Libreria As String, LibreriaContabilita As String, objIntestatario As FunzioniElementi.AnagraficaElementi, NumFatturaOnlyNum As String) As Boolean
        Dim DBdataPW As New OdbcConnection
        Try
            DBdataPW.ConnectionString = Login.DBString
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim FunzioniModalitaPagamento As New FunzioniModalitaPagamento(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim cmd As OdbcCommand = Nothing

            ' The company country is needed later as the key into hashNazioni, which supplies the
            ' fallback currency.
            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If
            Dim objNazioneFornitore As New FunzioniAnagrafiche.Nazione

            Dim objPfinIntestatario As FunzioniElementi.ParametriFinanziari = objIntestatario.AttributiFinanziari
            ' Without a code, the supplier's financial parameters were never set up, so the
            ' posting stops here.
            If If(CStr(objPfinIntestatario.Codice), "").Trim = "" Then
                Throw New Exception("er_PrelevaPfin_" & objIntestatario.Codice)
            End If

            Dim ContoCliFor As String = ""
            ' Account priority: the standard account from the financial parameters; then, for that
            ' one company code and only for suppliers, the element code with "O" inserted after
            ' its first character ("F123" becomes "FO123"); otherwise the invoice's element code.
            ' For that company, a non-supplier element leaves the account empty.
            If If(objPfinIntestatario.ContoStandard, "").Trim <> "" Then
                ContoCliFor = objPfinIntestatario.ContoStandard
            ElseIf Login.Azienda = "GARROREL" Then
                If objIntestatario.Tipo = "FORNITORE" Then
                    ContoCliFor = objIntestatario.Codice.Substring(0, 1) & "O" & objIntestatario.Codice.Substring(1, objIntestatario.Codice.Length - 1)
                End If
            Else
                ContoCliFor = TestataFattura.CodiceElemento
            End If

            'MODALITA PAGAMENTO
            Dim objModPag As FunzioniModalitaPagamento.ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBdataRead, TestataFattura.ModalitaPagamento, False)
            ' An unresolved payment mode comes back with a blank code. Its code is written only on
            ' header rows, as the payment code.
            If If(objModPag.Codice, "").Trim = "" Then
                Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)
            End If

            Dim objCausale As New FunzioniAnagrafiche.CausaleAcquisto
            ' A purchase reason that is missing from the preloaded list and one whose code is
            ' blank both raise the same error text.
            If HashCausaliAcquisto.ContainsKey(TestataFattura.Causale) Then
                objCausale = HashCausaliAcquisto(TestataFattura.Causale)
                If If(objCausale.Codice, "").Trim = "" Then
                    Throw New Exception("er_CausaleA_" & TestataFattura.Causale)
                End If
            Else
                Throw New Exception("er_CausaleA_" & TestataFattura.Causale)
            End If

            Dim TabellaAS_Da As New Hashtable
            Dim TabellaAS_Avere As New Hashtable
            Dim TabellaAS_None As New Hashtable

            'elementi relativi alla valuta dell'azienda, tengo qua perchè mi serve uguale per tutta la transazione
            objNazioneFornitore = hashNazioni(Login.NazioneAzienda)

            Dim AziendaFormaGiuridica As String = ""
            'FORMA GIURIDICA AZIENDA
            Dim LogConcBfac As String = ""
            Dim objConti As New FunzioniPegasoWeb.ContiContDefault

            Dim cliente As String = ""
            Dim lista As New Hashtable
            'costruisco la cache
            '1 RICAVO MERCE
            Dim lstText As ArrayList = FunzioniFattureFornitore.RecuperaListaCoGeFattura(DBdata, DBdataTran, TestataFattura.Chiave)
            If lstText Is Nothing OrElse lstText.Count <= 0 Then
                Throw New Exception("er_RecuperaListaCoGeFattura_" & TestataFattura.Chiave)
            End If
            '2 IMPOSTE
            Dim listaImposte As ArrayList = FunzioniFattureFornitore.RecuperaListaCoGeImposteFat(DBdata, DBdataTran, TestataFattura.Chiave)
            If listaImposte Is Nothing OrElse listaImposte.Count <= 0 Then
                Throw New Exception("er_RecuperaListaCoGeImposteFat_" & TestataFattura.Chiave)
            End If
            Dim causaleFisc As String = ""
            ' The purchase reason must point to a fiscal accounting reason, and that reason must
            ' resolve to a record that has a VAT register code.
            If If(objCausale.CausaleFiscale, "").Trim <> "" Then
                causaleFisc = objCausale.CausaleFiscale
            End If
            If causaleFisc = "" Then
                Throw New Exception("er_CausaleContabile_" & objCausale.Codice)
            End If
            Dim objCausaleFiscale As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBdataRead, If(causaleFisc, "").Trim)
            If If(objCausaleFiscale.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & causaleFisc)
            End If
            ' The trimmed register code is passed to the Integer RegistroIva parameter. Under
            ' Option Strict Off a non-numeric code fails that conversion at the call, and the
            ' transfer returns False.
            If If(objCausaleFiscale.CodRegIva, "").Trim = "" Then
                Throw New Exception("er_RegistroIvaCausaleContabile_" & objCausaleFiscale.CodRegIva)
            End If

            ' The row counter starts at 1. It advances after each non-zero ledger line (twice for
            ' gift lines) and after each tax line, so the rows of one invoice are numbered
            ' consecutively.
            Dim IndexOrdineTestata As Integer = 1

            'dati ind.dest
            Dim IndirizzoMerce As String = ""
            Dim LocalitaMerce As String = ""
            Dim ProvMerce As String = ""

            'gestione dei conti specifici che bloccano la contropartita
            Dim hashContiSpecifici As New Hashtable
            Dim ContoSpecifico As String = ""
            Dim totaleSconto As Decimal = 0
            Dim ImportoRicRicarichePLSconto As Decimal = 0
            Dim SommaImporti As Decimal = 0
            Dim SommaDareAvere As Decimal = 0
            Dim SommaImposte As Decimal = 0
            Dim ValutaTestataGalileo As String = ""
            Dim ValutaRiga As String = ""

            ' The first four characters of the date's text give DataYYYY. The fourth character
            ' alone gives DataNumerica, which is the last digit of the year when the text starts
            ' with the year. DataNumerica is passed positionally into the insert's AnnoOperazione
            ' parameter.
            Dim DataNumerica As Integer = CInt(TestataFattura.Data.ToString.Substring(3, 1))
            Dim DataYYYY As Integer = CInt(TestataFattura.Data.ToString.Substring(0, 4))
            ' By position in the insert call, ProgrMovimento fills Divisione, AnnoOperazione fills
            ' CodiceDitta, FlagIva goes to TPMVCM, FlagAgente to TipoManutenzione, FlagDocumento
            ' to Flag05, and the empty AziendaFormaGiuridica to Agente.
            Dim AnnoOperazione As String = "01"
            Dim ProgrMovimento As String = "0"
            ' The supplementary description is "VS. FT. " followed by the supplier's name, trimmed
            ' and cut to at most 25 characters.
            Dim descrizione As String = "VS. FT. " & objIntestatario.RagioneSociale & ""
            If descrizione.Trim.Length > 25 Then
                descrizione = descrizione.Trim.Substring(0, 25).Trim
            End If
            Dim ModalitaPagamento As String = objModPag.Codice
            Dim FlagDocumento As String = "E"
            Dim FlagAgente As String = "W"
            Dim FlagIva As String = "I"
            ' Currency comes from the invoice, then from the company country, otherwise the
            ' transfer fails. "EUR" is written as an empty code; any other code is cut to two
            ' characters ("USD" becomes "US"). A code shorter than two characters throws and
            ' returns False.
            If If(TestataFattura.Valuta, "").Trim <> "" Then
                ValutaTestataGalileo = TestataFattura.Valuta
            ElseIf If(objNazioneFornitore.CodiceValuta, "").Trim <> "" Then
                ValutaTestataGalileo = objNazioneFornitore.CodiceValuta
            Else
                Throw New Exception("er_Valuta")
            End If
            If ValutaTestataGalileo = "EUR" Then
                ValutaTestataGalileo = ""
            Else
                ValutaTestataGalileo = ValutaTestataGalileo.Substring(0, 2)
            End If

            If lstText.Count > 0 Then
                For Each Elemento As Object In lstText
                    Dim regCoge As FunzioniFattureFornitore.CoGeFattura = Elemento
                    ' Zero-amount lines write nothing and do not use up a row number.
                    If regCoge.Importo <> 0 Then
                        'scrivo riga riferita a RIC.MERCE dell'IVA
                        Dim nuovo As Boolean = False
                        ' A line that carries a customer/supplier account is the counterparty row.
                        ' Its amount and tax are negated, and it is inserted with IsTestata True,
                        ' which fills the document number, payment code and agent columns.
                        If If(regCoge.ContoClie, "").Trim <> "" Then
                            nuovo = True
                            regCoge.Importo *= -1
                            regCoge.Imposta *= -1
                        End If
                        ' Credit and debit notes negate again. Worked example: a counterparty line
                        ' of 100 becomes -100 and then 100, while a cost line of 100 becomes -100.
                        ' The two sides therefore keep opposite signs.
                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Or objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore Or objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaDebitoFornitore Then
                            regCoge.Importo *= -1
                            regCoge.Imposta *= -1
                        End If
                        If nuovo = True Then
                            If Lorrenix_JGalileo_CGMOV_insert_FTFO(DBDest, DBDestTran, IndexOrdineTestata, LibreriaContabilita, TestataFattura, regCoge.ContoClie, AziendaFormaGiuridica, "", causaleFisc, regCoge.Importo, 0, ValutaTestataGalileo, If(objCausaleFiscale.CodRegIva, "").Trim, FlagIva, FlagAgente, "", Profilo, FlagDocumento, ModalitaPagamento, descrizione, ProgrMovimento, AnnoOperazione, DataYYYY, DataNumerica, nuovo, regCoge.Importo, NumFatturaOnlyNum) = False Then
                                Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_FTFO_TESTATA")
                            End If
                        Else
                            ' A gift line writes two rows with the same amount: the cost row on
                            ' the counterpart account, then a row with no account, VAT code "99"
                            ' and the line's VAT account. The counter advances between the two
                            ' rows.
                            If regCoge.Omaggio Then
                                If Lorrenix_JGalileo_CGMOV_insert_FTFO(DBDest, DBDestTran, IndexOrdineTestata, LibreriaContabilita, TestataFattura, regCoge.Contropartita, AziendaFormaGiuridica, "", causaleFisc, regCoge.Importo, 0, ValutaTestataGalileo, If(objCausaleFiscale.CodRegIva, "").Trim, FlagIva, FlagAgente, "", Profilo, FlagDocumento, ModalitaPagamento, descrizione, ProgrMovimento, AnnoOperazione, DataYYYY, DataNumerica, nuovo, regCoge.Importo, NumFatturaOnlyNum) = False Then
                                    Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_FTFO_" & regCoge.Contropartita)
                                End If
                                IndexOrdineTestata += 1
                                'riga omaggio
                                If Lorrenix_JGalileo_CGMOV_insert_FTFO(DBDest, DBDestTran, IndexOrdineTestata, LibreriaContabilita, TestataFattura, "", AziendaFormaGiuridica, "99", causaleFisc, regCoge.Importo, 0, ValutaTestataGalileo, If(objCausaleFiscale.CodRegIva, "").Trim, FlagIva, FlagAgente, regCoge.ContoIva, Profilo, FlagDocumento, ModalitaPagamento, descrizione, ProgrMovimento, AnnoOperazione, DataYYYY, DataNumerica, nuovo, regCoge.Importo, NumFatturaOnlyNum) = False Then
                                    Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_FTFO_OMAGGIO_" & regCoge.Contropartita)
                                End If
                            Else
                                If Lorrenix_JGalileo_CGMOV_insert_FTFO(DBDest, DBDestTran, IndexOrdineTestata, LibreriaContabilita, TestataFattura, regCoge.Contropartita, AziendaFormaGiuridica, "", causaleFisc, regCoge.Importo, 0, ValutaTestataGalileo, If(objCausaleFiscale.CodRegIva, "").Trim, FlagIva, FlagAgente, "", Profilo, FlagDocumento, ModalitaPagamento, descrizione, ProgrMovimento, AnnoOperazione, DataYYYY, DataNumerica, nuovo, regCoge.Importo, NumFatturaOnlyNum) = False Then
                                    Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_FTFO_" & regCoge.Contropartita)
                                End If
                            End If
                        End If
                        IndexOrdineTestata += 1
                    End If
                Next

                If listaImposte.Count > 0 Then
                    For Each Elemento As Object In listaImposte
                        ' Tax rows carry no account, the VAT code, and both the taxable amount and
                        ' the tax. Their offsetting account is read late-bound from the
                        ' tax-liability entry, which relies on Option Strict Off.
                        Dim regCoge As FunzioniFattureFornitore.CoGeImposteFat = Elemento

                        'inverto segno importo e imposta per le note di credito e di debito
                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Or objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore Or objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaDebitoFornitore Then
                            regCoge.Importo *= -1
                            regCoge.Imposta *= -1
                        End If

                        ' A VAT code missing from HashAssoggettamentoFiscale yields Nothing.
                        ' Reading the member from Nothing then throws, and the transfer returns
                        ' False.
                        If Lorrenix_JGalileo_CGMOV_insert_FTFO(DBDest, DBDestTran, IndexOrdineTestata, LibreriaContabilita, TestataFattura, "", AziendaFormaGiuridica, regCoge.CodIva, causaleFisc, regCoge.Importo, regCoge.Imposta, ValutaTestataGalileo, If(objCausaleFiscale.CodRegIva, "").Trim, FlagIva, FlagAgente, CType(HashAssoggettamentoFiscale.Item(regCoge.CodIva), Object).ContoStandardAcquisti & "", Profilo, FlagDocumento, ModalitaPagamento, descrizione, ProgrMovimento, AnnoOperazione, DataYYYY, DataNumerica, False, regCoge.Importo, NumFatturaOnlyNum) = False Then
                            Throw New Exception("er_Lorrenix_JGalileo_CGMOV_insert_FTFO_ListaImposteCOGE")
                        End If

                        IndexOrdineTestata += 1
                    Next
                End If
            Else
                Throw New Exception("er_TotFatRic_" & TestataFattura.Chiave)
            End If

            Return True
        Catch ex As Exception
            ' Only the log is written here; nothing is rolled back, so the caller must act on the
            ' False result.
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return False
        Finally
            ' The connection is closed whenever its state is anything other than Closed.
            If DBdataPW.State <> ConnectionState.Closed Then
                DBdataPW.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' ODBC "?" markers are positional: parameter names are ignored, and the AddWithValue calls
    ''' must follow the order of the markers exactly. Columns given literal values add no parameter,
    ''' so adding, moving or removing a column means changing the text and the parameter list
    ''' together.
    ''' </summary>
    Private Function Lorrenix_JGalileo_CGMOV_insert_FTFO(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, NumRiga As Integer, LibreriaContabilita As String, objFattura As FunzioniFattureFornitore.TestataFatturaFornitore, ContoAS As String, Agente As String, AssoggIva As String, CausaleAS As String, Imponibile As Decimal, Imposta As Decimal, ValutaGalileo As String, RegistroIva As Integer, FlagIva As String, TipoManutenzione As String, ContoIva As String, Profilo As String, Flag05 As String, CodicePagamento As String, DescrizioneSuppl As String, Divisione As String, CodiceDitta As String, DataYYYY As Integer, AnnoOperazione As Integer, IsTestata As Boolean, ImportoVA As Decimal, NumFatturaOnlyNum As String) As Boolean

        Dim strSQL As String = ""
        Try
            Dim cmd As New Odbc.OdbcCommand("", DBDest, DBDestTran)
            strSQL = "INSERT INTO "
            ' When a library name is given it qualifies the table; otherwise the connection's
            ' default resolves it.
            If LibreriaContabilita <> "" Then
                strSQL &= LibreriaContabilita & "."
            End If
            strSQL &= "CGMOV00W (AT01CM,DT01CM,TPMVCM,CDDTCM,NPROCM,AAPRCM,ANNPCM,TPGICM,"
            strSQL &= "DTOPCM,NONPCM,NRRGCM,CONTCM,DIVICM,NPARCM,AAOPCM,DTRGCM,CAUSCM,DSUPCM,"
            strSQL &= "IMPOCM,CDVACM,CAMBCM,IMVACM,CDPGCM,DTDOCM,NRDOCM,NDOCCM,CDIVCM,IMPSCM,CDAGCM,"
            strSQL &= "DTIVCM,COPPCM,USERCM,DTUMCM,TPUMCM,UTIMCM,FL05CM) VALUES"

            ' AT01CM is always an empty literal, and DTOPCM below is always 0.
            strSQL &= "('', "
            strSQL &= "?, " 'DT01CM
            cmd.Parameters.AddWithValue("@DT01CM", objFattura.DataRegistrazione)
            strSQL &= "?, " 'TPMVCM
            cmd.Parameters.AddWithValue("@TPMVCM", If(FlagIva, ""))
            strSQL &= "?, " 'CDDTCM
            cmd.Parameters.AddWithValue("@CDDTCM", If(CodiceDitta, ""))
            strSQL &= "?, " 'NPROCM
            cmd.Parameters.AddWithValue("@NPROCM", objFattura.Protocollo & "")
            strSQL &= "?, " 'AAPRCM
            cmd.Parameters.AddWithValue("@AAPRCM", CStr(AnnoOperazione))
            strSQL &= "?, " 'ANNPCM
            cmd.Parameters.AddWithValue("@ANNPCM", DataYYYY)
            strSQL &= "?, " 'TPGICM
            cmd.Parameters.AddWithValue("@TPGICM", CStr(RegistroIva))
            strSQL &= "0, " 'DTOPCM
            strSQL &= "?, " 'NONPCM
            cmd.Parameters.AddWithValue("@NONPCM", If(NumFatturaOnlyNum, ""))
            strSQL &= "?, " 'NRRGCM
            cmd.Parameters.AddWithValue("@NRRGCM", NumRiga)
            strSQL &= "?, " 'CONTCM
            cmd.Parameters.AddWithValue("@CONTCM", If(ContoAS, ""))
            strSQL &= "?, " 'DIVICM
            cmd.Parameters.AddWithValue("@DIVICM", If(Divisione, ""))
            'SE TESTATA METTO IL NUMERO DOCUMENTO
            If IsTestata Then
                strSQL &= "?, " 'NPARCM
                cmd.Parameters.AddWithValue("@NPARCM", If(NumFatturaOnlyNum, ""))
            Else
                strSQL &= "0, " 'NPARCM
            End If

            strSQL &= "?, " 'AAOPCM
            cmd.Parameters.AddWithValue("@AAOPCM", DataYYYY)
            strSQL &= "?, " 'DTRGCM
            cmd.Parameters.AddWithValue("@DTRGCM", objFattura.DataRegistrazione)
            strSQL &= "?, " 'CAUSCM
            cmd.Parameters.AddWithValue("@CAUSCM", If(CausaleAS, ""))
            strSQL &= "?, " 'DSUPCM
            cmd.Parameters.AddWithValue("@DSUPCM", If(DescrizioneSuppl, ""))
            strSQL &= "? , " 'IMPOCM
            ' Amounts are rounded to two decimals away from zero: 10.005 becomes 10.01 and -10.005
            ' becomes -10.01.
            cmd.Parameters.AddWithValue("@IMPOCM", System.Math.Round(Imponibile, 2, MidpointRounding.AwayFromZero))
            strSQL &= "?, " 'CDVACM
            cmd.Parameters.AddWithValue("@CDVACM", If(ValutaGalileo, ""))
            ' This compares the raw invoice currency with the company currency, not the shortened
            ' code. When they differ, the rate is written to six decimals and ImportoVA (the
            ' caller passes the line amount) to two; when they match, both columns are 0.
            If Login.ValutaAzienda <> objFattura.Valuta Then
                strSQL &= "?, " 'CAMBCM
                cmd.Parameters.AddWithValue("@CAMBCM", System.Math.Round(objFattura.Cambio, 6, MidpointRounding.AwayFromZero))
                strSQL &= "? , " 'IMVACM
                cmd.Parameters.AddWithValue("@IMVACM", System.Math.Round(ImportoVA, 2, MidpointRounding.AwayFromZero))
            Else
                strSQL &= "0 , " 'CAMBCM
                strSQL &= "0 , " 'IMVACM
            End If

            If IsTestata Then
                strSQL &= "?, " 'CDPGCM
                cmd.Parameters.AddWithValue("@CDPGCM", If(CodicePagamento, ""))
            Else
                strSQL &= "'', " 'CDPGCM
            End If

            strSQL &= "?, " 'DTDOCM
            cmd.Parameters.AddWithValue("@DTDOCM", objFattura.Data)
            strSQL &= "?, " 'NRDOCM
            cmd.Parameters.AddWithValue("@NRDOCM", If(NumFatturaOnlyNum, ""))
            strSQL &= "?, " 'NDOCCM
            cmd.Parameters.AddWithValue("@NDOCCM", objFattura.Numero & "")
            strSQL &= "?, " 'CDIVCM
            cmd.Parameters.AddWithValue("@CDIVCM", If(AssoggIva, ""))

            strSQL &= "? , " 'IMPSCM
            cmd.Parameters.AddWithValue("@IMPSCM", System.Math.Round(Imposta, 2, MidpointRounding.AwayFromZero))
            If IsTestata Then
                strSQL &= "?, " 'CDAGCM
                cmd.Parameters.AddWithValue("@CDAGCM", If(Agente, ""))
            Else
                strSQL &= "'', " 'CDAGCM
            End If

            strSQL &= "?, " 'DTIVCM
            cmd.Parameters.AddWithValue("@DTIVCM", objFattura.DataRegistrazione)

            strSQL &= "?, " 'COPPCM
            cmd.Parameters.AddWithValue("@COPPCM", If(ContoIva, ""))
            strSQL &= "?, " 'USERCM
            cmd.Parameters.AddWithValue("@USERCM", If(Profilo, ""))
            strSQL &= "?, " 'DTUMCM
            ' The maintenance date is today's date as an integer in yyyyMMdd form.
            cmd.Parameters.AddWithValue("@DTUMCM", CInt(System.DateTime.Now.ToString("yyyyMMdd")))
            strSQL &= "?, " 'TPUMCM
            cmd.Parameters.AddWithValue("@TPUMCM", If(TipoManutenzione, ""))
            strSQL &= "?, " 'UTIMCM
            cmd.Parameters.AddWithValue("@UTIMCM", If(Profilo, ""))
            strSQL &= "? )" 'FL05CM
            cmd.Parameters.AddWithValue("@FL05CM", If(Flag05, ""))

            cmd.CommandText = strSQL
            ' The insert runs inside the caller's transaction, so it is only kept if the caller
            ' commits.
            cmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            ' The SQL text is logged at debug level. It contains only "?" markers, not the bound
            ' values.
            Me.Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Me.Utility.LogRecord("Lorrenix_JGalileo_CGMOV_insert_FTFO", strSQL, TelnoVan.TelnoVan.LogLevel.Debug, "Lorrenix_JGalileo")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Translates an account code through the conversion table. It returns "" when there is no row
    ''' or the value is null, and Nothing on error, so callers can tell a missing mapping from a
    ''' failure.
    ''' </summary>
    Function CalcolaContiASGalileo(ByRef DBAS400 As System.Data.Odbc.OdbcConnection, ByRef DBAS400Tran As System.Data.Odbc.OdbcTransaction, contoGalileo As String) As String
        Try
            Dim contoAS As String = ""
            Dim selectAS As String = "SELECT CONOR FROM CONVEGALI.TRASCON WHERE CONNU=?"
            Dim CMD As New System.Data.Odbc.OdbcCommand(selectAS, DBAS400, DBAS400Tran)
            CMD.Parameters.AddWithValue("@CONNU", If(contoGalileo, ""))
            Dim obj As Object = CMD.ExecuteScalar
            If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
                contoAS = obj.ToString
            End If
            Return contoAS
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers without a transaction; it delegates with Nothing.
    ''' </summary>
    Private Function CalcolaValuta(ByRef DBData As OdbcConnection, ByVal ValutaPW As String) As String
        Try
            Return CalcolaValuta(DBData, Nothing, ValutaPW)
        Catch ex As Exception
            Utility.LogRecord(ex, "CalcolaValuta")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Maps a currency code through the conversion table. Rows qualify when their type is VALUTA,
    ''' their state is empty or null, and their company is blank, null or the current company.
    ''' </summary>
    Private Function CalcolaValuta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ValutaPW As String) As String
        Try
            Dim valutaGalileo As String = ""
            ' A blank input returns "" without running the query.
            If If(ValutaPW, "").Trim <> "" Then
                Dim strSQL = "SELECT CODICEAS FROM lorrenix_convcodas WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND TIPO='VALUTA' AND CODICE=?"
                Dim CMDcod As OdbcCommand = Nothing
                ' The constructor is chosen so the command joins the transaction when one is
                ' supplied.
                If DBDataTran Is Nothing Then
                    CMDcod = New OdbcCommand(strSQL, DBData)
                Else
                    CMDcod = New OdbcCommand(strSQL, DBData, DBDataTran)
                End If
                CMDcod.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                CMDcod.Parameters.AddWithValue("@CODICE", ValutaPW)
                ' When no row matches, ExecuteScalar gives Nothing, and the concatenation turns
                ' that into "".
                valutaGalileo = CMDcod.ExecuteScalar & ""
            Else
                valutaGalileo = ""
            End If
            Return valutaGalileo
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "CalcolaValuta")
            ' On error the numeric 0 is converted to the String "0" under Option Strict Off.
            Return 0
        End Try
    End Function


End Class
