' Builds a sales credit note from a commercial goods return, and wraps a complaint-based credit
' note in its own database transaction. CreaNotaAccreditoDaResoComm works inside a transaction
' supplied by the caller. It checks the customers and the sales reason, picks the document
' numbering configuration and creates the invoice header. It then adds one line for each returned
' product with a positive quantity, and finally updates the totals, the VAT exemption, the number
' counter and the link between return and note, in that order. CreaNotaAccreditoDaReclamo opens a
' write connection with a transaction plus a separate read connection, hands them to the overload
' that takes connections, and commits only on a positive key. Both report failure by logging the
' exception and returning -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web.HttpContext
Imports TelnoVan
Imports TelnoVan.Extensions.DictionaryExtensions

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Returns the new header key, or -1 on any failure. Lookups go through dbDataRead, while
    ''' writes and the return's own data go through DBdata under DBdataTran. Nothing is committed or
    ''' rolled back here, so a caller that receives -1 must roll back the transaction itself. Each
    ''' failed check throws an exception whose message starts with an er_ code, and the catch block
    ''' logs it.
    ''' </summary>
    Public Function CreaNotaAccreditoDaResoComm(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, _
                                     ByVal KReso As Integer, ByVal NumeroFattura As String, _
                                     ByVal DataFattura As Integer, ByVal codIntestatario As String, _
                                     ByVal codClieFat As String, ByVal IndirizzoClieFatt As Integer, ByVal rifClieSped As String, _
                                     ByVal IndirizzoClieSped As Integer, ByVal CodiceCausaleVendita As String, _
                                     ByVal ModalitaPagamento As String, ByVal Valuta As String, _
                                     ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, _
                                     ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, _
                                     ByVal Vettore As String, ByVal Vettore2 As String, ByVal EsenzioneIva As Integer, _
                                     ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, _
                                     ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, _
                                     ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal ContattoRifIntestatario As Integer, _
                                     ByVal IndirizzoIntestatario As Integer, ByVal BancaCliente As String, ByVal InserisciNoteElemento As Boolean, ByVal RicalcolaEsenzioneIVA As Boolean, _
                                     ByVal DataDecorrenzaPag As Integer, ByVal ComportamentoKitMellalia As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, _
                                     ByVal PreFattura As Boolean, ByVal Raggruppa As FunzioniFattureVendita.RaggrupaRighe, ByVal Origine As String, ByVal RiferimentiFatture As String, _
                                     ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, ByVal Cambio As Decimal, ByVal RifFattEle As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer) As Integer
        Try
            Dim NPE As New FunzioniProdotti(Login)
            Dim NFE As New FunzioniElementi(Login)
            Dim NFL As New FunzioniListini(Login)
            ' Parameters of the GestioneResiComm application are read once for the whole note;
            ' only the SCRIVIRIFERIMENTISURIGANC flag is consulted, once for each line.
            Dim Param As Dictionary(Of String, String) = Utility.GetParameters("GestioneResiComm", , True)

            Dim objClieInt As FunzioniElementi.AnagraficaElementi

            ' The header customer is mandatory: a blank code from the lookup means it was not
            ' found, and the whole note is aborted.
            objClieInt = NFE.PrelevaAnagraficaElementi(dbDataRead, codIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True)
            If Trim(objClieInt.Codice) = "" Then
                Throw New Exception("er_ObjClienteint_" & codIntestatario)
            End If

            Dim listino As String = ""
            ' The customer's sales price list is taken only when financial attributes exist
            ' (Codice > 0) and name a non-blank list; otherwise listino stays empty when passed to
            ' the tier lookup below.
            If objClieInt.AttributiFinanziari.Codice > 0 Then
                If Trim(objClieInt.AttributiFinanziari.ListinoVendita) <> "" Then
                    listino = objClieInt.AttributiFinanziari.ListinoVendita
                End If
            End If

            Dim objClieFat As FunzioniElementi.AnagraficaElementi
            ' The billing customer reuses the header customer object and is loaded separately only
            ' when its code differs.
            objClieFat = objClieInt
            If codClieFat <> codIntestatario Then
                objClieFat = NFE.PrelevaAnagraficaElementi(dbDataRead, codClieFat, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True)
                If Trim(objClieFat.Codice) = "" Then
                    Throw New Exception("er_objClieFatt_" & codClieFat)
                End If
            End If
            ' Only Nothing counts as failure here; the returned value is later passed to every
            ' inserted line.
            Dim Consorzio As String = NFE.RecuperaMegaConsorzio(dbDataRead, objClieFat)
            If Consorzio Is Nothing Then
                Throw New Exception("er_RecuperaMegaConsorzio_" & objClieFat.Codice)
            End If

            Dim codClieSped As String = ""
            If Trim(rifClieSped) <> "" Then
                ' Only a single shipping code is accepted. For example, "C1" gives codClieSped =
                ' "C1", while "C1,C2" splits into two parts, leaves codClieSped empty and makes
                ' shipping fall back to the billing customer.
                If Trim(rifClieSped).Split(","c).Count = 1 Then codClieSped = Trim(rifClieSped).Split(","c)(0)
            End If
            Dim objClieSped As FunzioniElementi.AnagraficaElementi
            objClieSped = objClieFat
            If codClieSped <> "" AndAlso codClieSped <> codClieFat Then
                objClieSped = NFE.PrelevaAnagraficaElementi(dbDataRead, codClieSped, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True)
                If Trim(objClieSped.Codice) = "" Then
                    Throw New Exception("er_objClieSped_" & codClieSped)
                End If
            End If
            Dim ContoCliente As String = CalcolaContoClienteTestataFattura(dbDataRead, codIntestatario)
            Dim NAC As New FunzioniAnagrafiche(Login)
            ' The sales reason drives the numbering configuration, the ledger accounts and every
            ' line, so a blank code stops the note before anything is written.
            Dim objCausaleFattura As FunzioniAnagrafiche.CausaleVendita = NAC.RecuperaCausaleVendita(dbDataRead, CodiceCausaleVendita)
            If Trim(objCausaleFattura.Codice) = "" Then
                Throw New Exception("er_CausaleVendita")
            End If

            Dim chiaveTestata As Integer = 0

            Dim confTestata As ArrayList = Nothing

            Dim NR As New FunzioniResiComm(Login)

            Dim NP As New FunzioniPegasoWeb(Login)

            Dim QC As New FunzioniControlloQualita(Login)

            'Recupero la testata del reso
            Dim objTestataReso As FunzioniResiComm.TestataReso = NR.RecuperaTestataReso(DBdata, DBdataTran, KReso)

            ' The return header is read on the write connection and transaction; a key of zero or
            ' less means the return was not found.
            If objTestataReso.Chiave <= 0 Then
                Throw New Exception("er_FunzioniResiComm" & KReso)
            End If

            Dim DataDoc As Date = Date.Now

            Dim Lista As ArrayList

            ' The return rows are read the same way; they are the only source of the credit note
            ' lines.
            Lista = NR.RecuperaRigheReso(DBdata, DBdataTran, objTestataReso.Chiave)
            Dim KTestata As Integer = 0

            'recupero la configurazione dei numeri
            Dim ConfDoc As ArrayList = Nothing

            ' Regular invoices use the FATVEN numbering and pro-forma documents use PREFAT; the
            ' same choice is passed to the counter update at the end.
            Dim tipoConfNumDoc As String = "FATVEN"

            If PreFattura Then
                tipoConfNumDoc = "PREFAT"
            End If

            ' Only the first value of the returned collection is used; an empty configuration
            ' aborts the note.
            ConfDoc = NP.recuperaConfNumDocDaCausale(DBdata, DBdataTran, tipoConfNumDoc, FunzioniAnagrafiche.TipoCausale.Vendita, objCausaleFattura.TipoCausale, objCausaleFattura.Codice).Values(0)

            If ConfDoc.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_" & tipoConfNumDoc)
            End If

            'Se è una prefattura devo recuperare il numero della fattura
            If PreFattura Then
                ' For a pro-forma the number passed in by the caller is replaced with a freshly
                ' computed one; otherwise NumeroFattura is used exactly as given.
                NumeroFattura = NP.calcolaNumDoc(DBdata, DBdataTran, tipoConfNumDoc, FunzioniAnagrafiche.TipoCausale.Vendita, objCausaleFattura.TipoCausale, objCausaleFattura.Codice, DataFattura, "", 0, "", "", ConfDoc, True)
            End If

            ' The header and lines are created only when the return has at least one row.
            If Not Lista Is Nothing AndAlso Lista IsNot DBNull.Value AndAlso Lista.Count > 0 Then

                KTestata = CreaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, NumeroFattura, DataFattura, codIntestatario, codClieFat,
                                                      IndirizzoClieFatt, rifClieSped, IndirizzoClieSped, objCausaleFattura.Codice, ModalitaPagamento,
                                                      Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione,
                                                      Vettore, Vettore2, EsenzioneIva, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio,
                                                      OrigineMerce, ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, BancaCliente, _
                                                      True, False, DataDecorrenzaPag, PreFattura, Raggruppa, Origine, RiferimentiFatture, RiferimentiDDT, _
                                                      DataDDTRiferimento, MotivazioneDoc, Cambio, False, RifFattEle, FattDaEmettere, DataFattDaEmettere)

                If KTestata <= 0 Then
                    Throw New Exception("er_CreaTestataFatturaVendita_" & NumeroFattura)
                End If

                Dim CausaleMag As String = ""
                Dim CodContoRicavo As String = ""
                Dim CodContoRicavo_Iva As String = ""

                Dim MadeInOri As String = ""
                Dim OriPref As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato

                ' The ByRef outputs filled by the lookups below are reset for each row, so values
                ' from the previous product cannot leak into this line.
                For Each objRiga As FunzioniResiComm.RigaReso In Lista

                    CausaleMag = ""

                    CodContoRicavo = ""

                    CodContoRicavo_Iva = ""

                    MadeInOri = ""

                    OriPref = FunzioniProdotti.OriginePreferenziale.NonImpostato

                    ' The revenue and VAT accounts and the warehouse reason are derived from the
                    ' product, the return's receiving warehouse, the sales reason and the header
                    ' customer; a False result aborts the note.
                    If Not NP.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Vendita, _
                                                TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, CodContoRicavo_Iva, _
                                                CausaleMag, CodContoRicavo, objRiga.CodiceProdotto, objTestataReso.magaRice, objCausaleFattura.Codice, False, False, objClieInt.Codice) Then

                        Throw New Exception("er_CalcolaCOntiCOnt_KrowReso_" & objRiga.ChiaveRiga)
                    End If

                    If Not NAC.RecuperaMadeInOriPrefEU(dbDataRead, Trim(objRiga.CodiceProdotto), MadeInOri, OriPref) Then
                        Throw New Exception("er_RecuperaMadeInOriPrefEU_" & Trim(objRiga.CodiceProdotto))
                    End If

                    ' A blank product code means the returned item no longer resolves to a
                    ' product, and the whole note fails rather than skipping the row.
                    Dim Prodotto As FunzioniProdotti.Prodotto = NPE.PrelevaProdotto(dbDataRead, objRiga.CodiceProdotto)
                    If Trim(Prodotto.Codice) = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & objRiga.CodiceProdotto)
                    End If

                    ' The description is resolved for the shipping customer; the sentinel
                    ' "er_description" signals that no description was found.
                    Dim Descrizione As String = NPE.RecuperaDescrizioneProdotto(dbDataRead, Prodotto, objClieSped, FunzioniProdotti.TipoDesc.CicloAttivo)
                    If Descrizione = "er_description" Then
                        Throw New Exception("er_RecuperaDescrizioneProdotto_" & Prodotto.Codice & "_" & _
                                                 objClieSped.Codice & "_Attivo_generica")
                    End If

                    Dim Prezzo As Decimal = 0
                    Dim Sconto1 As Decimal = 0
                    Dim Sconto2 As Decimal = 0
                    Dim Sconto3 As Decimal = 0
                    Dim Sconto4 As Decimal = 0
                    Dim Sconto5 As Decimal = 0
                    Dim Sconto6 As Decimal = 0
                    Dim Sconto7 As Decimal = 0
                    Dim Sconto8 As Decimal = 0
                    Dim Sconto9 As Decimal = 0
                    Dim ScontoNc As Decimal = 0
                    Dim scaglione As New FunzioniListini.Scaglione
                    Dim ListinoDett As New FunzioniListini.ListinoDettagliato

                    ' A price stored on the return row wins and is used with all discounts left at
                    ' zero. Only when that price is 0 is the price-list tier looked up, using
                    ' today's date and the received quantity.
                    If objRiga.Prezzo <> 0 Then
                        Prezzo = objRiga.Prezzo
                    Else
                        scaglione = NFL.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, Prodotto.Codice, Integer.Parse(Date.Now.ToString("yyyyMMdd")), objRiga.QuantitaRicevuta, Valuta, objClieSped.Tipo, 4, objClieSped.Codice, _
                                                                            objClieSped.ClienteFatturazione, objClieSped.CategoriaAppartenenza, objClieFat.Consorzio, objClieFat.Associazione, "", _
                                                                            False, listino, , Prodotto.UnitaMisura, 0)

                        ListinoDett = NFL.CalcolaListinoDettagliato(scaglione)

                        ' Without a valid tier (key 0 or less), Prezzo and every discount stay 0,
                        ' and the line is still inserted at zero price if its quantity is
                        ' positive.
                        If scaglione.Chiave > 0 Then
                            Prezzo = ListinoDett.Prezzo : Sconto1 = ListinoDett.Sconto1 : Sconto2 = ListinoDett.Sconto2 : Sconto3 = ListinoDett.Sconto3
                            Sconto4 = ListinoDett.Sconto4 : Sconto5 = ListinoDett.Sconto5 : Sconto6 = ListinoDett.Sconto6 : Sconto7 = ListinoDett.Sconto7
                            Sconto8 = ListinoDett.Sconto8 : Sconto9 = ListinoDett.Sconto9 : ScontoNc = ListinoDett.ScontoNC
                        End If

                    End If

                    ' The VAT rate is looked up for the shipping customer's billing customer, the
                    ' product and the requested exemption; a blank code aborts.
                    Dim aliquotaIva As FunzioniAnagrafiche.AssoggettamentoFiscale = _
                        NFL.RecuperaAssoggettamentoIva(dbDataRead, objClieSped.ClienteFatturazione, Prodotto.Codice, , EsenzioneIva, , FunzioniAnagrafiche.TipoCausale.Vendita)

                    If Trim(aliquotaIva.Codice) = "" Then
                        Throw New Exception("er_RecuperaAssoggettamentoIva")
                    End If

                    Dim CodAg As String = ""
                    Dim ProvAg As Decimal = 0
                    Dim CodCoord As String = ""
                    Dim ProvCoord As Decimal = 0
                    Dim CodCM As String = ""
                    Dim ProvCM As Decimal = 0

                    ' By default the credited quantity comes from the goods actually received.
                    Dim TipoNC As FunzioniResiComm.TipoNotaCredito = FunzioniResiComm.TipoNotaCredito.QtaRicevute

                    'Modifica 2014-12-19 perchè se quantità ricevuta è 0 devo vedere se sulla categoria c'è il flag che la setta in automatico
                    If Trim(objTestataReso.Categoria) <> "" Then
                        ' The return category may override the crediting mode through its TIPONC
                        ' column; a null or blank value keeps the default.
                        Dim tipoNCcateg As Object = Utility.GetCodeValue(dbDataRead, "an_resi_categ", objTestataReso.Categoria, "CODICE", "TIPONC", True)
                        If tipoNCcateg IsNot DBNull.Value AndAlso Not tipoNCcateg Is Nothing AndAlso (tipoNCcateg & "").trim <> "" Then
                            TipoNC = CInt(tipoNCcateg)
                        End If
                    End If

                    'Se in categoria è impostato che il tipoNC è tramite la quantità ricevuta: devo cambiare la quantità
                    Dim QuantitaDaMettereNC As Decimal = objRiga.Quantita
                    ' In received-quantity mode the row quantity is replaced by the sum of
                    ' supplier DDT rows linked to this return row. For example, 5 returned but 3
                    ' received gives 3; no linked rows or a non-positive sum gives 0.
                    If TipoNC = FunzioniResiComm.TipoNotaCredito.QtaRicevute Then
                        Dim QuantitaDDTRic As String = "SELECT SUM(QUANTITA) FROM dt_ddtfor_rows WHERE CHIAVERIGARESO = ?"
                        Dim comandoSQLQR As OdbcCommand = New OdbcCommand(QuantitaDDTRic, DBdata, DBdataTran)
                        comandoSQLQR.Parameters.AddWithValue("CHIAVERIGARESO", CStr(objRiga.ChiaveRiga))
                        ' Concatenating with "" turns a NULL sum into an empty string, which the
                        ' check below treats as zero.
                        Dim QtaRic As String = comandoSQLQR.ExecuteScalar() & ""
                        Dim QuantitaNC As Decimal = 0
                        If (Trim(QtaRic) <> "" AndAlso Decimal.Parse(Trim(QtaRic)) > 0) Then
                            QuantitaNC = Decimal.Parse(Trim(QtaRic))
                        End If
                        QuantitaDaMettereNC = QuantitaNC
                    End If

                    ' Rows with nothing to credit are skipped silently: no line and no error.
                    If QuantitaDaMettereNC > 0 Then

                        Dim Riferimenti As String = ""
                        Dim DataRiferimento As Integer = 0

                        ' With the flag set, the line reference comes from the dictionary text
                        ' riferimentinc, with %NUMERO% replaced by the return number. For example,
                        ' "Reso %NUMERO%" with number R12 gives "Reso R12". Without that text, the
                        ' bare return number is used; in both cases the reference date is the
                        ' return date.
                        If Param.GetFlag("SCRIVIRIFERIMENTISURIGANC") = True Then
                            Dim dizionario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneResiComm\Dictionary", "application")
                            If dizionario.ContainsKey("riferimentinc") Then
                                Riferimenti = dizionario("riferimentinc").Replace("%NUMERO%", objTestataReso.Numero)
                                DataRiferimento = objTestataReso.Data
                            Else
                                Riferimenti = objTestataReso.Numero
                                DataRiferimento = objTestataReso.Data
                            End If
                        End If
                        ' Commissions are computed from the final price and discounts. When the
                        ' return row carried its own price, scaglione is still the empty instance
                        ' created above.
                        If Not NFL.CalcolaProvvigioni(DBdata, DBdataTran, scaglione, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, objClieSped, objClieSped.AttributiFinanziari, CodAg, _
                                    ProvAg, CodCoord, ProvCoord, CodCM, ProvCM) Then

                            Throw New Exception("er_CalcolaProvvigioni")

                        End If
                        ' The line uses the return's receiving warehouse and the return date, and
                        ' passes QuantitaDaMettereNC and Prezzo twice, once as the quantity and
                        ' price and once next to the unit of measure; a result of 0 or less aborts
                        ' the note.
                        If InserisciRigaFatturaVendita(dbDataRead, DBdata, DBdataTran, KTestata, NumeroFattura, DataFattura,
                                                            0, 0, 0, 0, objCausaleFattura.Codice, objTestataReso.magaRice, codIntestatario, codClieFat, codClieSped, Valuta, objTestataReso.Data, Prodotto.TipoProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, _
                                                            Prodotto.Codice, Prodotto.UnitaMisura, QuantitaDaMettereNC, Prezzo, Sconto1, Sconto2, Sconto3,
                                                            Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimento, _
                                        aliquotaIva.Codice, Prodotto.Peso, 0, objClieSped.Capozona, objClieSped.AttributiFinanziari.ProvvigioneCapozona, _
                                        objClieSped.Agente, objClieSped.AttributiFinanziari.ProvvigioneAgente, objClieSped.Negozio, objClieSped.AttributiFinanziari.ProvvigioneNegozio, , , , , , , , , , ComportamentoKitMellalia, _
                                        InserisciDistintaBaseInTabellaDistinta, True, Prodotto.Descrizione, objClieFat.Consorzio, objClieFat.Associazione, objClieSped.AreaManager, ScontoPagamento, tipoScontoPag, , CausaleMag, CodContoRicavo, _
                                        CodContoRicavo_Iva, Cambio, , Consorzio, , Prodotto.UnitaMisura, QuantitaDaMettereNC, Prezzo, , MadeInOri, OriPref, , True) <= 0 Then

                            Throw New Exception("er_InserisciRigaFAttura")

                        End If

                    End If

                Next

            End If

            ' The header is recalculated only after every line exists, so its totals reflect all
            ' inserted rows.
            If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, KTestata, False, "creanotaaccreditodaresocommerciale", True, True, True, True) Then
                Throw New Exception("er_AggiornaTestataFatturaVendita_" & KTestata)
            End If

            ' The VAT exemption is recalculated after the header update, over the lines just
            ' written.
            If Not RicalcolaEsenzioneIVAFatturaVendita(DBdata, DBdataTran, KTestata, "inserimento") Then
                Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & KTestata)
            End If

            'Setto il contatore della fattura e metto il riferimento tra il reso e la nota di accredito 
            If Not SettaContatoreNumeroFatturaVendita(DBdata, DBdataTran, NumeroFattura, DataFattura.ToString.Substring(0, 4), ConfDoc) Then
                ' The counter is advanced for the year taken from the first four characters of
                ' DataFattura, using the same configuration that supplied the number.
                Throw New Exception("ER_SettaContatoreNumeroFatturaVendita")
            End If

            'Salvo il riferimento alla fattura nel reso e viceversa
            If Not NR.LegaNotaAccredito(DBdata, DBdataTran, KReso, KTestata) Then
                ' Linking the return and the note is the last write, so a return is never linked
                ' to a note whose header or counter update failed.
                Throw New Exception("er_legaNotaAccredito_Kreso_" & KReso)
            End If

            ' Reached only when every step above succeeded; committing is left to the caller.
            Return KTestata
        Catch ex As Exception
            ' Every failure ends here: the exception is logged for the current user and -1 is
            ' returned, with the caller's transaction left untouched.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point. It owns both connections and the transaction, so a failure
    ''' anywhere rolls back all writes made by the overload that takes connections.
    ''' </summary>
    Public Function CreaNotaAccreditoDaReclamo(ByVal KReclamo As Integer, ByVal NumeroFattura As String, _
                                     ByVal DataFattura As Integer, ByVal codIntestatario As String, _
                                     ByVal codClieFat As String, ByVal indirizzoClieFatt As Integer, ByVal rifClieSped As String, _
                                     ByVal IndirizzoClieSped As Integer, ByVal CausaleVendita As String, _
                                     ByVal ModalitaPagamento As String, ByVal Valuta As String, _
                                     ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, _
                                     ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, _
                                     ByVal Vettore As String, ByVal Vettore2 As String, ByVal EsenzioneIva As Integer, _
                                     ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, _
                                     ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, _
                                     ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal ContattoRifIntestatario As Integer, ByVal IndirizzoIntestatario As Integer, ByVal BancaCliente As String, ByVal InserisciNoteElemento As Boolean, _
                                     ByVal RicalcolaEsenzioneIVA As Boolean, ByVal DataDecorrenzaPag As Integer, ByVal ComportamentoKitMellalia As Boolean, _
                                     ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal PreFattura As Boolean, ByVal Raggruppa As FunzioniFattureVendita.RaggrupaRighe, _
                                     ByVal Origine As String, ByVal RiferimentiFatture As String, ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, _
                                     ByVal Cambio As Decimal, ByVal RifFattEle As String, ByVal ListaKReclami As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer) As Integer

        ' Two connections to the same company database: DBdata carries the transaction for writes,
        ' and dbDataRead serves lookups outside it.
        Dim DBdata As New OdbcConnection
        Dim dbDataTrans As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is started only on the write connection; dbDataRead is opened
            ' without one.
            dbDataTrans = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' All parameters are forwarded together with the open connections and transaction; the
            ' returned key decides between commit and rollback.
            Dim KTestata As Integer = CreaNotaAccreditoDaReclamo(DBdata, dbDataTrans, dbDataRead, KReclamo, NumeroFattura, DataFattura, codIntestatario, codClieFat, _
                                      indirizzoClieFatt, rifClieSped, IndirizzoClieSped, CausaleVendita, ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, _
                                      ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, EsenzioneIva, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ScontoPagamento, _
                                      tipoScontoPag, IndirizzoIntestatario, ContattoRifIntestatario, BancaCliente, InserisciNoteElemento, RicalcolaEsenzioneIVA, DataDecorrenzaPag, ComportamentoKitMellalia, _
                                      InserisciDistintaBaseInTabellaDistinta, PreFattura, Raggruppa, Origine, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, Cambio, RifFattEle, ListaKReclami, _
                                      FattDaEmettere, DataFattDaEmettere)

            ' A non-positive key is turned into an exception so that the rollback path below runs.
            If KTestata <= 0 Then Throw New Exception("er_CreaNotaAccreditoDaReclamo")

            ' Commit happens before the connections are closed; closing first would discard the
            ' pending work.
            dbDataTrans.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return KTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only if the transaction was actually started, because opening the
            ' connection or beginning the transaction may itself have failed.
            If Not dbDataTrans Is Nothing Then dbDataTrans.Rollback()
            Return -1
        Finally
            ' Closes whichever connection is still open after an exception; after a successful
            ' commit both are already closed, and these checks do nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try

    End Function

End Class
