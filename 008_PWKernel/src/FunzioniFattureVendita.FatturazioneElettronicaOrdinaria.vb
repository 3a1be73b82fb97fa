' Turns one sales invoice into a FatturaPA 1.2 XML file. Checks on the header, rows, customer,
' sales reason and e-invoice configuration come first, then a single XmlTextWriter writes the
' header (transmission data, seller, customer, intermediary) and the body. DatiTrasporto, the
' rows, discounts, weight row, VAT summary, payment terms and PDF attachment are handed to sibling
' writers of the same partial class. Nation, customer and destination records are cached in local
' dictionaries, and the shared ObjNazione variable is overwritten by each nation lookup, so every
' prefix removal depends on which nation was read last. A transmission counter is taken before
' writing and stored only after the file is closed, and the Errore accumulator decides whether a
' failure ends as Failed or OnError.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Class FunzioniFattureVendita
    ''' <summary>
    ''' Builds one FatturaPA 1.2 XML file for invoice KFatt and, on success, adds "file name;full
    ''' path" to Indirizzo under the invoice key. It returns Succeeded, Failed when a data check has
    ''' put a code in Errore, or OnError for any other exception. Errore is both an out value and an
    ''' accumulator: most checks append their code with &amp;=, so a warning set earlier stays in
    ''' front of a later error code. ParametroErrore names the record at fault. In preview mode the
    ''' sent/excluded state checks are skipped, but a transmission number is still taken and saved.
    ''' HashKFattKDoc is used only by the PDF attachment writer.
    ''' </summary>
    Private Function GeneraDocumentoFatturazioneElettronica_Ordinaria(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFatt As Integer, ByRef Errore As String, ByRef ParametroErrore As String, ByRef Indirizzo As Hashtable, ByVal HashKFattKDoc As Hashtable, ByVal ModalitaAnteprima As Boolean) As TelnoVan.TelnoVan.stResult
        ' A separate connection, opened from Login.DBString, is used for company, representative,
        ' intermediary and payment data. It is closed on success and again in Finally if still
        ' open.
        Dim DBdataFatt As New Odbc.OdbcConnection
        ' Declared outside both Try blocks so that Finally can close the writer whatever failed.
        Dim XTW As XmlTextWriter = Nothing
        ' The outer Try turns any exception that reaches it into a logged OnError instead of
        ' letting it escape to the caller. That covers the checks above the inner Try, the
        ' exceptions rethrown by the inner Catch when Errore is empty, and those raised inside the
        ' inner Catch itself by the dequeue or unlock calls. Finally runs after both Return
        ' statements and closes the extra connection and the writer.
        Try
            ' Detail code kept only inside this call. The inner Catch appends it to
            ' ParametroErrore as "(codice specifico: ...)" in the warning log, but it is never
            ' handed back to the caller. The sibling writers called near the end receive it as an
            ' argument, so their own checks can set it too.
            Dim CodiceSpecificoErrore As String = ""
            ' Checks placed before the inner Try end in the outer Catch. They return OnError even
            ' though Errore is set, and neither the counter unlock nor the queue reset runs for
            ' them.
            If Not KFatt > 0 Then
                ' Errore is assigned rather than appended here, so any text the caller left in it
                ' is replaced by this code.
                Errore = "at_nessunafatturasel"
                Throw New Exception(Errore)
            End If

            ' The unit-of-measure check runs unless UTILIZZAUMVENDITA is present, not blank and
            ' parses as True. A value other than True or False makes Boolean.Parse throw, which
            ' ends as OnError.
            If Not (Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA")))) Then
                ' ControllaDatiFatturaUMVendita receives the transaction connection and the
                ' transaction, not DBdataRead. A False result gives Errore "at_errorevaloretotale"
                ' and, as with the check above, the throw happens outside the inner Try.
                If Not ControllaDatiFatturaUMVendita(DBdata, DBdataTran, KFatt) Then
                    Errore = "at_errorevaloretotale"
                    CodiceSpecificoErrore = CStr(KFatt)
                    Throw New Exception(Errore)
                End If
            End If

            Dim FormatoNumeri As New Globalization.NumberFormatInfo
            FormatoNumeri.CurrencyDecimalSeparator = ","
            Dim ParametriFatture As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim nDecimali As String = ""
            ' NumDecimali starts at 6, the same fallback the configuration check uses. It is
            ' overwritten by the parse of nDecimali once the e-invoice configuration has been
            ' read, and only that parsed value reaches the row and discount writers.
            Dim NumDecimali As Integer = 6

            ' DBdataFatt is opened before the inner Try, so a failure to open ends in the outer
            ' Catch as OnError without a counter being taken. From here on Finally is what closes
            ' it on every failing path.
            DBdataFatt.ConnectionString = Login.DBString
            DBdataFatt.Open()

            ' Every helper is built from the same Login, which also supplies the company code,
            ' company nation, currency and user name used throughout. The helpers are created once
            ' per call and reused for every lookup below.
            Dim objFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            ' ObjTestataDDT and ObjTestataOrdine are overwritten for each invoice row that refers
            ' to a DDT or an order. The value comes either from HashDDTVendita and
            ' HashOrdiniVendita or from a fresh read through the transaction, so they describe
            ' only the row being processed at that moment.
            Dim ObjTestataDDT As New FunzioniDDTVendita.TestataDDTVendita
            Dim ObjTestataOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita

            ' A blank Codice means the company was not found. Its nation, VAT number and address
            ' feed the transmitter and seller data.
            Dim ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda = objFunzioniPegasoWeb.RecuperaAzienda(DBdataFatt, Login.Azienda)
            ' Both company lookups go through DBdataFatt rather than DBdataRead or the
            ' transaction. Their exception texts carry the company code, but Errore stays unset,
            ' so a missing company or heading ends as OnError.
            If Trim(ObjAzienda.Codice) = "" Then
                Throw New Exception("er_RecuperaAzienda_" & Login.Azienda)
            End If

            Dim ObjCausaleVen As New FunzioniAnagrafiche.CausaleVendita
            Dim TestataFatt As New FunzioniFattureVendita.TestataFatturaVendita
            Dim ObjIntestatario As New FunzioniElementi.AnagraficaElementi
            Dim ObjIntermediario As New FunzioniAnagrafiche.Intermediario
            Dim ObjRappFiscale As New FunzioniAnagrafiche.RapprFiscale
            Dim ObjConfigFattEle As New FunzioniPegasoWeb.ConfigFattEle

            ' The company heading supplies the seller's Denominazione when there is no
            ' self-invoice supplier.
            Dim ObjIntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = objFunzioniPegasoWeb.RecuperaIntestazioneAzienda(DBdataFatt, ObjAzienda.Codice)
            If Trim(ObjIntestazioneAzienda.Codice) = "" Then
                Throw New Exception("er_RecuperaIntestazioneAzienda_" & ObjAzienda.Codice)
            End If

            Dim ObjNazione As New FunzioniAnagrafiche.Nazione
            Dim ObjAnagrafica As New FunzioniElementi.AnagraficaElementi
            Dim ObjIndirizzoSede As New FunzioniElementi.AnagraficaIndirizzo
            Dim ObjRitenuta As New FunzioniAnagrafiche.RitenutaAcconto
            Dim ObjIndirizzoClieFatt As New FunzioniElementi.AnagraficaIndirizzo
            Dim ObjIndirizzoClieDest As New FunzioniElementi.AnagraficaIndirizzo
            Dim ObjContattoSped As New FunzioniElementi.AnagraficaContatti
            Dim ObjContatto As New FunzioniElementi.AnagraficaContatti
            Dim ObjIndirizzoDest As New FunzioniElementi.AnagraficaIndirizzo
            Dim ecc As Exception = Nothing
            '
            Dim HashAssoggetamentoFiscale As SortedList = objFunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBdataRead)

            ' These dictionaries live only for this call and cache records by key, so a repeated
            ' key is not read again. HashModPag and HashBancheAzienda are only handed to the
            ' payment writer. HashDDTVendita is filled by the line-reference loops and then passed
            ' to the transport writer. HashNazioni is shared by the nation lookups in the header.
            Dim HashModPag As New Dictionary(Of String, FunzioniModalitaPagamento.ModalitaPagamento)
            Dim HashDDTVendita As New Dictionary(Of Integer, FunzioniDDTVendita.TestataDDTVendita)
            Dim HashOrdiniVendita As New Dictionary(Of Integer, FunzioniOrdiniVendita.TestataOrdineVendita)
            Dim HashDDT As New Dictionary(Of String, String)
            ' HashNazioni is keyed by the trimmed text of a nation code, for example "82". A code
            ' from a numeric field through CStr and the company's text field ObjAzienda.Nazione
            ' therefore share one entry when their text matches.
            Dim HashNazioni As New Dictionary(Of String, FunzioniAnagrafiche.Nazione)
            ' hashIntestatari holds both the customer and the self-invoice supplier under their
            ' trimmed codes, while hashDestinatari holds shipping destinations under the code
            ' returned by the registry. A code used both as customer and as supplier is read only
            ' once, with the options of whichever lookup ran first.
            Dim hashIntestatari As New Dictionary(Of String, FunzioniElementi.AnagraficaElementi)
            Dim hashDestinatari As New Dictionary(Of String, FunzioniElementi.AnagraficaElementi)
            Dim HashBancheAzienda As New Dictionary(Of String, FunzioniPegasoWeb.StrutturaBancaAzienda)
            ' HashNaturaIva, like the subjection table, is read once through DBdataRead and handed
            ' to the row and VAT-summary writers.
            Dim HashNaturaIva As Hashtable = objFunzioniAnagrafiche.RecuperaHashNaturaIva(DBdataRead)
            '
            Dim hashRigheIvaWithDescrizione As New Specialized.OrderedDictionary
            Dim hashRigheIvaWithDescrizioneRif2204 As New Specialized.OrderedDictionary
            '
            Dim AllRigheFatt As ArrayList = Nothing
            Dim RigheFatt As ArrayList = Nothing
            Dim AllNoteFatt As ArrayList = Nothing
            ' listDest collects destination registries in RifClieSped order. It is scanned from
            ' the start for RiferimentoAmministrazione, the NAD and EDI codes and the contract
            ' blocks, and it is also passed to the transport and row writers.
            Dim listDest As ArrayList = Nothing

            'costanti
            Dim nextprogrnum As Integer = -1
            Dim NomeFile As String = ""
            Dim NomefileCompleto As String = ""
            ' versionexml holds FPR12 or FPA12 once the customer's financial attributes are
            ' checked. It is written both as the versione attribute of the root and as
            ' FormatoTrasmissione, so the two always match.
            Dim versionexml As String = ""
            ' nomefileXML is the bare file name and NomefileCompleto the full path. Both are
            ' joined as "name;path" in the Indirizzo entry at the end, so a caller splitting on
            ' ";" gets the name first.
            Dim nomefileXML As String = ""
            ' This separator splits document number from date in the reference keys. Every key is
            ' built with it, and the writers read part (1) of the split. A number or reference
            ' text that itself contains "~" is cut at that point when written.
            Dim CarattereSeparatore As String = "~"
            ' iaservizi stays False unless the customer nation is 148. It is read by the
            ' recipient-code rules and the TD28 check, and it is passed to the row writer.
            Dim iaservizi As Boolean = False

            ' Everything from here on reports data problems by appending to Errore and throwing,
            ' including the sibling writers called near the end. The inner Catch turns those into
            ' Failed and passes exceptions with an empty Errore on to the outer Catch.
            Try
                ' Errore is cleared at the start of the inner Try, so any code in it when the
                ' Catch runs was produced by this call.
                Errore = ""
                '
                listDest = New ArrayList
                '

                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, DBdataRead, KFatt, False, "fatturazioneelettronica", False, False, False, False) Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita_" & KFatt)
                End If

                ' Read after the update above, so the header reflects it through the same
                ' DBdataTran.
                TestataFatt = RecuperaTestataFatturaVendita(DBdata, DBdataTran, KFatt)
                ' A header key of 0 or less means the read found nothing. As with the update
                ' failure, Errore is still empty here, so the call ends as OnError.
                If Not TestataFatt.Chiave > 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & KFatt)
                End If

                '
                AllRigheFatt = RecuperaRigheFatturaVendita(DBdata, DBdataTran, TestataFatt.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "")
                If AllRigheFatt Is Nothing Then
                    Errore &= "er_RecuperaRigheFatturaVendita"
                    CodiceSpecificoErrore = TestataFatt.Chiave
                    ParametroErrore = TestataFatt.NumeroFattura
                    Throw New Exception(Errore)
                End If

                ' With grouping, RigheFatt keeps the original rows and AllRigheFatt is replaced by
                ' the grouped rows, which are the ones written as lines. Without grouping
                ' RigheFatt stays empty and only AllRigheFatt is used.
                RigheFatt = New ArrayList
                ' Grouping is applied only when the header asks for it and at least one row
                ' exists. With an empty row list, RigheFatt stays empty and AllRigheFatt is used
                ' as read.
                If TestataFatt.RaggruppaRighe = RaggrupaRighe.Raggruppa AndAlso AllRigheFatt IsNot Nothing AndAlso AllRigheFatt IsNot DBNull.Value AndAlso AllRigheFatt.Count > 0 Then
                    RigheFatt = AllRigheFatt
                    ' The grouped list returned here replaces AllRigheFatt. The original rows stay
                    ' in RigheFatt for the line-reference matching further down, where each
                    ' original row is compared with every grouped row.
                    AllRigheFatt = RicalcolaRigheConRaggruppamento(AllRigheFatt, TestataFatt)
                    If AllRigheFatt Is Nothing Then
                        Throw New Exception("er_RicalcolaRigheConRaggruppamento")
                    End If
                End If

                'Ritenuta
                Dim codRitAcconto As String = ""
                ' Only when the header has a withholding total: the code of the first row that
                ' carries one is taken, and that single code drives DatiRitenuta for the whole
                ' document.
                If TestataFatt.TotRitenuta <> 0 Then
                    ' The scan stops at the first row with a non-blank withholding code, so later
                    ' rows with other codes do not change the code used. Example: rows with codes
                    ' "", "R1" and "R2" give "R1".
                    Dim RigaFatt As New RigaFattura
                    For Each RigaFatt In AllRigheFatt
                        If Trim(RigaFatt.CodRitenuta) <> "" Then
                            codRitAcconto = Trim(RigaFatt.CodRitenuta)
                            Exit For
                        End If
                    Next
                End If

                ' When no row carries a code, even with a withholding total on the header,
                ' ObjRitenuta keeps its empty Codice and DatiRitenuta is not written. A code that
                ' cannot be found throws while Errore is still empty, so it ends as OnError.
                If Trim(codRitAcconto) <> "" Then
                    ObjRitenuta = objFunzioniAnagrafiche.RecuperaRitenutaAccontoDaCodice(DBdataRead, Trim(codRitAcconto))
                    If Trim(ObjRitenuta.Codice) = "" Then
                        Throw New Exception("er_RecuperaRitenutaAccontoDaCodice_" & Trim(codRitAcconto))
                    End If
                End If

                ' A zero total is accepted as long as there is at least one row.
                If TestataFatt.TotaleFattura = 0 AndAlso (AllRigheFatt.Count <= 0) Then
                    Errore &= "at_totale_fattura_0"
                    Throw New Exception(Errore)
                End If

                ' Excluded invoices stop here. Invoices already sent or confirmed only get the
                ' warning code appended and generation continues, so a successful return can still
                ' carry text in Errore.
                If Not ModalitaAnteprima Then
                    Select Case TestataFatt.StatoFattElettronica
                        Case FunzioniFattureVendita.StatoFatturazioneElettronica.Esclusa
                            Errore = "at_fattura_esclusa"
                            Throw New Exception(Errore)
                        Case FunzioniFattureVendita.StatoFatturazioneElettronica.Inviato, FunzioniFattureVendita.StatoFatturazioneElettronica.InviatoSdi, FunzioniFattureVendita.StatoFatturazioneElettronica.Confermata
                            Errore &= "at_fattura_gia_inviata"
                    End Select
                End If

                ' Cambio must be positive because it divides the taxes and the payment discount
                ' when ImportoTotaleDocumento is computed.
                If TestataFatt.Cambio <= 0 Then
                    ' The exchange-rate failure sets the invoice key as the detail code and the
                    ' invoice number as ParametroErrore, so the warning log reads "number (codice
                    ' specifico: key)".
                    Errore &= "er_CambioFattura"
                    CodiceSpecificoErrore = TestataFatt.Chiave
                    ParametroErrore = TestataFatt.NumeroFattura

                    Throw New Exception(Errore)
                End If

                'searchDestinatari
                Dim listRifDest() As String = TestataFatt.RifClieSped.Split(","c)
                Dim anagDest As New FunzioniElementi.AnagraficaElementi
                For Each elemento As String In listRifDest
                    If Trim(elemento) <> "" Then
                        anagDest = New FunzioniElementi.AnagraficaElementi
                        If hashDestinatari.ContainsKey(elemento) Then
                            anagDest = hashDestinatari.Item(elemento)
                        Else
                            ' Destinations are read through the transaction with every address,
                            ' and the flags are passed as they stand. A blank Codice in the result
                            ' means the destination does not exist, and the throw does not set
                            ' Errore.
                            anagDest = objFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, elemento, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaTutti, False, True, False, True, False)
                            If Trim(anagDest.Codice) = "" Then
                                Throw New Exception("er_PrelevaAnagraficaElementi_" & elemento)
                            End If
                            ' Cached under the registry's own code. A repeated code reuses the
                            ' cached registry and is added to listDest again.
                            hashDestinatari.Add(anagDest.Codice, anagDest)
                        End If
                        ' Every non-blank entry is appended to listDest in RifClieSped order.
                        ' Later code scans listDest from the start for RiferimentoAmministrazione
                        ' and the NAD or EDI codes, so an earlier destination wins over a later
                        ' one.
                        listDest.Add(anagDest)
                    End If
                Next

                '
                ObjCausaleVen = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBdataRead, TestataFatt.Causale)
                If Trim(ObjCausaleVen.Codice) = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & TestataFatt.Causale)
                End If

                ' A sales reason flagged NoFattEle cannot produce an electronic invoice;
                ' ParametroErrore names the reason code.
                If ObjCausaleVen.NoFattEle Then
                    Errore &= "er_ObjCausaleVen.NoFattEle"
                    ParametroErrore = ObjCausaleVen.Codice
                    Throw New Exception(Errore)
                End If
                '
                If hashIntestatari.ContainsKey(Trim(TestataFatt.IntestatarioOriginale)) Then
                    ObjIntestatario = hashIntestatari.Item(Trim(TestataFatt.IntestatarioOriginale))
                Else
                    ObjIntestatario = objFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Trim(TestataFatt.IntestatarioOriginale), FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaTutti, True, True, False, True, False)
                    hashIntestatari.Add(Trim(TestataFatt.IntestatarioOriginale), ObjIntestatario)
                End If
                If Trim(ObjIntestatario.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFatt.IntestatarioOriginale)
                End If

                ' Nation code 148 sets iaservizi. This picks the default CodiceDestinatario for
                ' private customers, and it is the only case in which TipoDocumento TD28 is
                ' accepted.
                iaservizi = (ObjIntestatario.Nazione = 148)
                If HashNazioni.ContainsKey(Trim(CStr(ObjIntestatario.Nazione))) Then
                    ObjNazione = HashNazioni.Item(Trim(CStr(ObjIntestatario.Nazione)))
                Else
                    ' CInt of the trimmed text turns the nation back into a number for
                    ' RecuperaNazione, while the text itself is the cache key. The same pattern is
                    ' repeated for the other nation lookups, except the uncached customer lookup
                    ' in CessionarioCommittente.
                    ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjIntestatario.Nazione))))
                    If Not ObjNazione.Codice > 0 Then
                        Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjIntestatario.Nazione)))
                    End If
                    HashNazioni.Add(Trim(CStr(ObjIntestatario.Nazione)), ObjNazione)
                End If


                ' LocaEst classifies the customer against the company nation: the same nation is
                ' Locale, otherwise the nation's UE flag chooses Cee or ExtraCee. It is one of the
                ' three keys that select the e-invoice configuration.
                Dim LocaEst As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
                ' CDbl makes Login.NazioneAzienda comparable with the numeric nation code; a
                ' non-numeric company nation makes CDbl throw and ends in the Catch. Example:
                ' company nation "82" and customer nation 82 give Locale.
                If ObjNazione.Codice = CDbl(Login.NazioneAzienda) Then
                    LocaEst = FunzioniAnagrafiche.LocaEst.Locale
                Else
                    If ObjNazione.UE Then
                        LocaEst = FunzioniAnagrafiche.LocaEst.Cee
                    Else
                        LocaEst = FunzioniAnagrafiche.LocaEst.ExtraCee
                    End If
                End If

                'ObjIntestatario del fornitore in caso di autofattura
                If ObjCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.AutoFattura AndAlso Trim(TestataFatt.FornitoreAutofattura) <> "" Then
                    ' A self-invoice with a supplier set makes the supplier the CedentePrestatore,
                    ' with its first address as the Sede. From here on, a non-blank
                    ' ObjAnagrafica.Codice is the switch between supplier data and company data in
                    ' every seller element, and in the choice of fiscal representative.
                    If hashIntestatari.ContainsKey(Trim(TestataFatt.FornitoreAutofattura)) Then
                        ObjAnagrafica = hashIntestatari.Item(Trim(TestataFatt.FornitoreAutofattura))
                    Else
                        ' The supplier is read with the default addresses only. When the supplier
                        ' code equals the customer code, the customer record cached above, read
                        ' with all addresses, is reused instead, and Indirizzi.Item(0) is then the
                        ' customer's first address.
                        ObjAnagrafica = objFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Trim(TestataFatt.FornitoreAutofattura), FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, False, True, False)
                        hashIntestatari.Add(Trim(TestataFatt.FornitoreAutofattura), ObjAnagrafica)
                    End If

                    If Trim(ObjAnagrafica.Codice) = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFatt.FornitoreAutofattura)
                    End If

                    ' Indirizzi.Item(0) is taken as the supplier's seat; a supplier without
                    ' addresses stops generation.
                    If ObjAnagrafica.Indirizzi.Count > 0 Then
                        ObjIndirizzoSede = DirectCast(ObjAnagrafica.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                    Else
                        Errore &= "er_indirizzo_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                End If


                'Configurazione Fattura elettronica
                ObjConfigFattEle = objFunzioniPegasoWeb.RecuperaConfigurazioneFattEle(DBdataRead, LocaEst, ObjCausaleVen.Codice, ObjIntestatario.Codice)
                ' The configuration is chosen by nation class, sales reason and customer; without
                ' one, generation stops.
                If Not ObjConfigFattEle.Chiave > 0 Then
                    ' The exception text carries all three keys, for example
                    ' "er_RecuperaConfigurazioneFattEle_1_V01_C001" for a LocaEst whose numeric
                    ' value is 1, reason "V01" and customer "C001". Errore is not set by this
                    ' throw.
                    Throw New Exception("er_RecuperaConfigurazioneFattEle_" & CInt(LocaEst) & "_" & ObjCausaleVen.Codice & "_" & ObjIntestatario.Codice)
                End If

                'decimali
                Dim NumDec As Integer = 0
                ' NumeroDecimali from the configuration is kept only when it is an integer from 2
                ' to 8. Blank, non-numeric or out-of-range values fall back to 6. Example: "4"
                ' gives 4, "9" gives 6, "x" gives 6.
                If Trim(ObjConfigFattEle.NumeroDecimali) = "" Then
                    nDecimali = "6"
                Else
                    If Integer.TryParse(Trim(ObjConfigFattEle.NumeroDecimali), NumDec) Then
                        If NumDec < 2 OrElse NumDec > 8 Then
                            nDecimali = "6"
                        Else
                            nDecimali = NumDec.ToString()
                        End If
                    Else
                        nDecimali = "6"
                    End If
                End If
                ' nDecimali holds digits on every path above; the parse only converts it for the
                ' row writers.
                If Not Integer.TryParse(nDecimali, NumDecimali) Then
                    Throw New Exception("er_NumeroDecimali_" & nDecimali)
                End If

                'NOMI FILE
                '********************************
                'NOME XML FATTURE ELETTRONICHE
                '********************************
                'Progressivo dei file inviati

                nextprogrnum = CInt(Utility.GetNextNumber(DBdata, DBdataTran, "PROGINVIO_FATTELE", Login.Azienda, True, True, -1, "", "Funzioni Fatture Vendita"))

                ' The transmission number is taken before anything is written because it appears
                ' both in the file name and in ProgressivoInvio. It is saved with SetNextNumber
                ' only after the file is closed. Every failure inside the inner Try reaches the
                ' Catch, which calls UnlockCounter instead.
                If nextprogrnum <= 0 Then
                    ' A counter that returns 0 or less stops generation before any file exists.
                    ' The inner Catch still calls UnlockCounter for it.
                    Throw New Exception("er_PROGINVIO_FATTELE")
                End If

                ' The file name is "IT", then the company VAT number with every "IT" removed, then
                ' "_" and the transmission number. For a company nation other than 82, the fixed
                ' prefix "IT99999999999_" is used. Example: VAT "IT01234567890" and number 15 give
                ' "IT01234567890_15.xml".
                If CDbl(Trim(ObjAzienda.Nazione)) = 82 Then
                    ' The "IT" added in front restores the prefix removed by Replace, so
                    ' "IT01234567890" and "01234567890" give the same name.
                    nomefileXML = "IT" & ObjAzienda.PartitaIva.Replace("IT", "") & "_" & nextprogrnum & ".xml"
                Else
                    ' Here the name depends only on the transmission number, for example
                    ' "IT99999999999_15.xml" for number 15.
                    nomefileXML = "IT99999999999_" & nextprogrnum & ".xml"
                End If

                ' The file goes into the generic path. XmlTextWriter overwrites an existing file
                ' with the same name.
                NomefileCompleto = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GenericPath, "GENERIC", "", "", 0, "") & nomefileXML

                ' From here on, a failure leaves the partly written file in place: Finally closes
                ' the writer but does not remove the file.
                XTW = New XmlTextWriter(NomefileCompleto, New UTF8Encoding(False))
                XTW.Formatting = Formatting.Indented

                ' The XML declaration is written as raw text instead of through
                ' WriteStartDocument, so its wording is fixed here and the writer adds none of its
                ' own.
                XTW.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8""?>")

                ' The root name carries the p prefix as literal text. The prefix is bound by the
                ' xmlns:p attribute written next, and every child element is written without a
                ' prefix.
                XTW.WriteStartElement("p:FatturaElettronica")

                ' The namespace declarations must be written while the root start tag is still
                ' open, that is, before the first child element. The versione attribute joins the
                ' same tag further down, once FormatoTrasmissione has been chosen.
                XTW.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
                XTW.WriteAttributeString("xmlns:p", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2")
                XTW.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")

                versionexml = ""
                ' FormatoTrasmissione comes from the customer's financial attributes: a private
                ' subject gets FPR12 and a public administration FPA12. A customer without
                ' financial attributes (Codice 0) or with another PaPr value stops here, after the
                ' root element has already been started.
                If ObjIntestatario.AttributiFinanziari.Codice > 0 AndAlso ObjIntestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.SoggettoPrivato Then
                    versionexml = "FPR12"
                ElseIf ObjIntestatario.AttributiFinanziari.Codice > 0 AndAlso ObjIntestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione Then
                    versionexml = "FPA12"
                Else
                    Errore &= "er_formatotrasmissione_papr"
                    Throw New Exception(Errore)
                End If

                ' Both attributes still land on the root because no child has been started yet.
                ' The FormatoTrasmissione check above therefore has to stay before
                ' FatturaElettronicaHeader is opened.
                XTW.WriteAttributeString("versione", versionexml)
                XTW.WriteAttributeString("xsi:schemaLocation", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2 http://www.fatturapa.gov.it/export/fatturazione/sdi/fatturapa/v1.2/Schema_del_file_xml_FatturaPA_versione_1.2.xsd")
                '
                'FatturaElettronicaHeader
                XTW.WriteStartElement("FatturaElettronicaHeader")
                '
                'DatiTrasmissione
                XTW.WriteStartElement("DatiTrasmissione")
                '
                'IdTrasmittente
                XTW.WriteStartElement("IdTrasmittente")
                '
                'IdPaese
                XTW.WriteStartElement("IdPaese")

                ' The transmitter's country is the company nation. This lookup also leaves
                ' ObjNazione on the company nation, whose PrefissoNazione2 the IdCodice below
                ' strips from the VAT number. ObjNazione is reused throughout, and each prefix
                ' removal takes the prefix of the most recent lookup.
                If Trim(ObjAzienda.Nazione) <> "" Then
                    If HashNazioni.ContainsKey(Trim(ObjAzienda.Nazione)) Then
                        ObjNazione = HashNazioni.Item(Trim(ObjAzienda.Nazione))
                    Else
                        ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(ObjAzienda.Nazione)))
                        If Not ObjNazione.Codice > 0 Then
                            Throw New Exception("Er_RecuperaNazione_" & Trim(ObjAzienda.Nazione))
                        End If
                        HashNazioni.Add(Trim(ObjAzienda.Nazione), ObjNazione)
                    End If

                    ' WriteRaw writes text unescaped, which is why field values pass through
                    ' Utility.ValidateString before being written. Values produced by the code
                    ' itself, such as numbers and fixed codes, are written directly.
                    XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                Else
                    Errore &= "er_nazione_azienda"
                    Throw New Exception(Errore)
                End If

                ' This closes the transmitter's IdPaese; IdCodice follows inside IdTrasmittente.
                XTW.WriteEndElement()
                'IdCodice
                XTW.WriteStartElement("IdCodice")
                ' For a company in nation 82, the transmitter code is the codice fiscale with
                ' leading "I" characters trimmed. For other nations it is the VAT number without
                ' the company nation's two-letter prefix.
                If Integer.Parse(ObjAzienda.Nazione) = 82 Then
                    If Trim(ObjAzienda.CodiceFiscale) <> "" Then
                        ' The codice fiscale is trimmed, loses only its leading "I" characters and
                        ' is upper-cased. Example: " 01234567890 " is written as "01234567890".
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.CodiceFiscale).TrimStart("I"c).ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_idcodice_azienda_cfisc"
                        Throw New Exception(Errore)
                    End If
                Else
                    If Trim(ObjAzienda.PartitaIva) <> "" Then
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.PartitaIva).Replace(Trim(ObjNazione.PrefissoNazione2), "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_idcodice_azienda_piva"
                        Throw New Exception(Errore)
                    End If
                End If

                ' The first call closes IdCodice and the second closes IdTrasmittente, returning
                ' to DatiTrasmissione for ProgressivoInvio.
                XTW.WriteEndElement()
                XTW.WriteEndElement()
                'ProgressivoInvio
                XTW.WriteStartElement("ProgressivoInvio")
                ' ProgressivoInvio reuses nextprogrnum, the same number that is in the file name,
                ' so the two cannot differ. The number is written as plain digits without padding.
                XTW.WriteRaw(CStr(nextprogrnum))
                XTW.WriteEndElement()
                'FormatoTrasmissione
                XTW.WriteStartElement("FormatoTrasmissione")
                ' versionexml is written raw because it is always one of the two fixed codes
                ' chosen above.
                XTW.WriteRaw(versionexml)
                XTW.WriteEndElement()
                'CodiceDestinatario
                XTW.WriteStartElement("CodiceDestinatario")

                ' Recipient code rules. A public administration needs exactly 6 characters. A
                ' private customer needs 7 characters or none. With none, nation 82 gets
                ' "0000000", iaservizi gets "2R4GTO8", and any other nation gets "XXXXXXX"; a
                ' customer nation of 0 or less is an error. Only the "0000000" case can add
                ' PECDestinatario below.
                Dim CodiceDestinatarioFattura As String = Trim(ObjIntestatario.AttributiFinanziari.CodDestFatEl).ToUpper()

                ' versionexml was set from PaPr above, and any other PaPr value already stopped
                ' generation. For a customer that reaches this point, exactly one of the two
                ' branches runs.
                If versionexml = "FPA12" OrElse ObjIntestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione Then
                    ' Example: "ufabc1" becomes "UFABC1" and is accepted. A five- or
                    ' seven-character code is rejected with the customer code in ParametroErrore.
                    If CodiceDestinatarioFattura = "" OrElse CodiceDestinatarioFattura.Length <> 6 Then
                        Errore &= "er_sdidestinatario"
                        ParametroErrore = ObjIntestatario.Codice
                        Throw New Exception(Errore)
                    End If
                ElseIf versionexml = "FPR12" OrElse ObjIntestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.SoggettoPrivato Then
                    ' With no code on file, a default is chosen from the customer nation alone.
                    If CodiceDestinatarioFattura = "" Then
                        If ObjIntestatario.Nazione <= 0 Then
                            Errore &= "er_ObjIntestatario.Nazione"
                            ParametroErrore = ObjIntestatario.Codice
                            Throw New Exception(Errore)
                        ElseIf ObjIntestatario.Nazione = 82 Then
                            CodiceDestinatarioFattura = "0000000"
                        ElseIf iaservizi Then
                            CodiceDestinatarioFattura = "2R4GTO8"
                        ElseIf ObjIntestatario.Nazione <> 82 Then
                            CodiceDestinatarioFattura = "XXXXXXX"
                        End If
                    ElseIf CodiceDestinatarioFattura.Length <> 7 Then
                        Errore &= "er_sdidestinatario"
                        ParametroErrore = ObjIntestatario.Codice
                        Throw New Exception(Errore)
                    End If
                End If
                ' The code is trimmed again before it is written. By now it is either an accepted
                ' code or one of the defaults.
                XTW.WriteRaw(Utility.ValidateString(Trim(CodiceDestinatarioFattura), CType(20, TelnoVan.TelnoVan.MatchType)))
                XTW.WriteEndElement()

                ' Contacts are collected in this order: customer reference, billing reference,
                ' shipping reference. Each one set on the header must exist. The shipping contact
                ' is also kept for the ContattoSpedizione Causale.
                Dim listContattiEle As New ArrayList
                If TestataFatt.ContattoRifIntestatario > 0 Then
                    ' Contacts are read through DBdataRead, with the key passed as text. A Codice
                    ' of 0 or less in the result means the contact recorded on the header is
                    ' missing.
                    ObjContatto = objFunzioniElementi.PrelevaContatto(DBdataRead, CStr(TestataFatt.ContattoRifIntestatario))
                    If ObjContatto.Codice <= 0 Then
                        Errore &= "er_ObjContattoInt"
                        ParametroErrore = TestataFatt.NumeroFattura
                        CodiceSpecificoErrore = TestataFatt.ContattoRifIntestatario
                        Throw New Exception(Errore)
                    End If
                    listContattiEle.Add(ObjContatto)
                End If

                If TestataFatt.ContattoRifFatturazione > 0 Then
                    ObjContatto = objFunzioniElementi.PrelevaContatto(DBdataRead, CStr(TestataFatt.ContattoRifFatturazione))
                    If ObjContatto.Codice <= 0 Then
                        Errore &= "er_ObjContattoFatt"
                        ParametroErrore = TestataFatt.NumeroFattura
                        CodiceSpecificoErrore = TestataFatt.ContattoRifFatturazione
                        Throw New Exception(Errore)
                    End If
                    listContattiEle.Add(ObjContatto)
                End If

                If TestataFatt.ContattoRiFSpedizione > 0 Then
                    ObjContatto = objFunzioniElementi.PrelevaContatto(DBdataRead, CStr(TestataFatt.ContattoRiFSpedizione))
                    If ObjContatto.Codice <= 0 Then
                        Errore &= "er_ObjContattoSped"
                        ParametroErrore = TestataFatt.NumeroFattura
                        CodiceSpecificoErrore = TestataFatt.ContattoRiFSpedizione
                        Throw New Exception(Errore)
                    End If
                    listContattiEle.Add(ObjContatto)

                    ' ObjContattoSped keeps the shipping contact even when it is not assigned to
                    ' FATEL, because the ContattoSpedizione Causale uses it either way.
                    ObjContattoSped = ObjContatto
                End If

                ' Billing and shipping addresses are optional. When set they must exist, and they
                ' are used later for the GLN and shop codes and passed to the transport data.
                If TestataFatt.IndirizzoClieFatt <> 0 Then
                    ' Addresses are read through DBdataRead by key. A Codice of 0 or less means
                    ' the address recorded on the header no longer exists.
                    ObjIndirizzoClieFatt = objFunzioniElementi.PrelevaAnagraficaIndirizzo(DBdataRead, TestataFatt.IndirizzoClieFatt)
                    If ObjIndirizzoClieFatt.Codice <= 0 Then
                        Errore &= "er_ObjIndiClieFatt"
                        ParametroErrore = TestataFatt.NumeroFattura
                        CodiceSpecificoErrore = TestataFatt.IndirizzoClieFatt
                        Throw New Exception(Errore)
                    End If
                End If

                If TestataFatt.IndirizzoClieSped <> 0 Then
                    ObjIndirizzoClieDest = objFunzioniElementi.PrelevaAnagraficaIndirizzo(DBdataRead, TestataFatt.IndirizzoClieSped)
                    If ObjIndirizzoClieDest.Codice <= 0 Then
                        Errore &= "er_ObjIndiClieSped"
                        ParametroErrore = TestataFatt.NumeroFattura
                        CodiceSpecificoErrore = TestataFatt.IndirizzoClieSped
                        Throw New Exception(Errore)
                    End If
                End If


                ' Only the first collected contact whose DocumentiAssegnati contains "FATEL"
                ' becomes ContattiTrasmittente; without one the element is omitted. Its phone,
                ' with spaces removed, must have at least 5 characters and is cut to 12. Its email
                ' must have at least 7 characters. Example: "+39 02 1234 56789" becomes
                ' "+3902123456789" (14 characters) and is written as "+39021234567".
                For Each ObjContatto In listContattiEle
                    ' IndexOf is a case-sensitive substring test, so DocumentiAssegnati may list
                    ' other document codes around FATEL.
                    If ObjContatto.DocumentiAssegnati.IndexOf("FATEL") <> -1 Then
                        XTW.WriteStartElement("ContattiTrasmittente")
                        XTW.WriteStartElement("Telefono")
                        If Trim(ObjContatto.Telefono).Replace(" ", "").Length < 5 Then
                            Errore &= "er_telefono_contatto"
                            ParametroErrore = ObjContatto.Descrizione
                            CodiceSpecificoErrore = ObjContatto.Codice
                            Throw New Exception(Errore)
                        ElseIf Trim(ObjContatto.Telefono).Replace(" ", "").Length >= 5 AndAlso Trim(ObjContatto.Telefono).Replace(" ", "").Length < 13 Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjContatto.Telefono).Replace(" ", ""), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjContatto.Telefono).Replace(" ", "").Substring(0, 12), CType(20, TelnoVan.TelnoVan.MatchType)))
                        End If
                        XTW.WriteEndElement()

                        XTW.WriteStartElement("Email")
                        If Trim(ObjContatto.Email).Length < 7 Then
                            Errore &= "er_email_contatto"
                            ParametroErrore = ObjContatto.Descrizione
                            CodiceSpecificoErrore = ObjContatto.Codice
                            Throw New Exception(Errore)
                        End If

                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjContatto.Email), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                        ' This closes ContattiTrasmittente after Telefono and Email.
                        XTW.WriteEndElement()

                        Exit For
                    End If
                Next


                ' PECDestinatario is written only with the "0000000" code and a non-blank PEC; an
                ' empty PEC omits it.
                If Trim(CodiceDestinatarioFattura) = "0000000" Then
                    ' The PEC is taken only from the customer's financial attributes. A customer
                    ' with a real seven-character code never gets PECDestinatario, even with a PEC
                    ' on file.
                    If Trim(ObjIntestatario.AttributiFinanziari.PecDestFatEl) <> "" Then
                        XTW.WriteStartElement("PECDestinatario")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.AttributiFinanziari.PecDestFatEl), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If

                End If

                ' This closes DatiTrasmissione. CedentePrestatore follows as its sibling inside
                ' FatturaElettronicaHeader.
                XTW.WriteEndElement()
                '
                'CedentePrestatore
                XTW.WriteStartElement("CedentePrestatore")
                '
                'DatiAnagrafici
                XTW.WriteStartElement("DatiAnagrafici")
                '
                'IdFiscaleIVA
                XTW.WriteStartElement("IdFiscaleIVA")
                '
                'IdPaese
                XTW.WriteStartElement("IdPaese")
                ' The seller's IdPaese is the supplier nation for a self-invoice and the company
                ' nation otherwise. This lookup sets ObjNazione, whose prefix is removed in
                ' IdCodice just below.
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    If Trim(CStr(ObjAnagrafica.Nazione)) <> "" Then
                        If HashNazioni.ContainsKey(Trim(CStr(ObjAnagrafica.Nazione))) Then
                            ObjNazione = HashNazioni.Item(Trim(CStr(ObjAnagrafica.Nazione)))
                        Else
                            ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjAnagrafica.Nazione))))
                            If Not ObjNazione.Codice > 0 Then
                                Throw New Exception("er_RecuperaNazione_" & Trim(CStr(ObjAnagrafica.Nazione)))
                            End If
                            HashNazioni.Add(Trim(CStr(ObjAnagrafica.Nazione)), ObjNazione)
                        End If


                        XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                    End If
                Else
                    If Trim(ObjAzienda.Nazione) <> "" Then
                        If HashNazioni.ContainsKey(Trim(ObjAzienda.Nazione)) Then
                            ObjNazione = HashNazioni.Item(Trim(ObjAzienda.Nazione))
                        Else
                            ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(ObjAzienda.Nazione)))
                            If Not ObjNazione.Codice > 0 Then
                                Throw New Exception("Er_RecuperaNazione_" & Trim(ObjAzienda.Nazione))
                            End If
                            HashNazioni.Add(Trim(ObjAzienda.Nazione), ObjNazione)
                        End If
                        XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                    End If
                End If
                ' This closes the seller's IdPaese. ObjNazione now holds the seller nation whose
                ' prefix IdCodice removes.
                XTW.WriteEndElement()
                '
                'IdCodice
                XTW.WriteStartElement("IdCodice")
                ' The supplier needs a VAT number. Without a supplier, the company VAT number is
                ' used with the prefix of the nation looked up just above.
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    If Trim(ObjAnagrafica.PartitaIVA) <> "" Then
                        '
                        XTW.WriteRaw(Utility.ValidateString(ObjAnagrafica.PartitaIVA.Trim().Replace(ObjNazione.PrefissoNazione2, "").ToUpper(), CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_idcodice_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If Trim(ObjAzienda.PartitaIva) <> "" Then
                        XTW.WriteRaw(Utility.ValidateString(ObjAzienda.PartitaIva.Trim().Replace(ObjNazione.PrefissoNazione2, "").ToUpper(), CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_idcodice_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                ' These calls close IdCodice and then IdFiscaleIVA. CodiceFiscale, when written,
                ' follows as a sibling inside DatiAnagrafici.
                XTW.WriteEndElement()
                XTW.WriteEndElement()
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    ' CodiceFiscale is written only when it is 11 to 16 characters long after
                    ' trimming; other lengths are left out without an error.
                    If Trim(ObjAnagrafica.CodiceFiscale) <> "" AndAlso Trim(ObjAnagrafica.CodiceFiscale).Length >= 11 AndAlso Trim(ObjAnagrafica.CodiceFiscale).Length <= 16 Then
                        XTW.WriteStartElement("CodiceFiscale")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.CodiceFiscale).ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If
                Else
                    ' Example: a company codice fiscale of 11 characters is written, while one of
                    ' 10 or 17 characters is left out without any error code.
                    If Trim(ObjAzienda.CodiceFiscale) <> "" AndAlso Trim(ObjAzienda.CodiceFiscale).Length >= 11 AndAlso Trim(ObjAzienda.CodiceFiscale).Length <= 16 Then
                        XTW.WriteStartElement("CodiceFiscale")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.CodiceFiscale).ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If
                End If

                '
                'Anagrafica
                XTW.WriteStartElement("Anagrafica")
                '

                If Trim(ObjAnagrafica.Codice) <> "" Then
                    If Trim(ObjAnagrafica.RagioneSociale) <> "" Then
                        XTW.WriteStartElement("Denominazione")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.RagioneSociale), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    Else
                        Errore &= "er_denominazione_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If Trim(ObjIntestazioneAzienda.RagioneSociale) <> "" Then
                        XTW.WriteStartElement("Denominazione")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestazioneAzienda.RagioneSociale), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    Else
                        Errore &= "er_denominazione_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                XTW.WriteEndElement()
                '
                'RegimeFiscale
                XTW.WriteStartElement("RegimeFiscale")
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    ' RF03 is rejected in the same way as a blank regime.
                    If Trim(ObjAnagrafica.AttributiFinanziari.RegimeFiscale) <> "" AndAlso Trim(ObjAnagrafica.AttributiFinanziari.RegimeFiscale) <> "RF03" Then
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.AttributiFinanziari.RegimeFiscale), CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_regimefiscale_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If Trim(ObjAzienda.RegimeFiscale) <> "" AndAlso Trim(ObjAzienda.RegimeFiscale) <> "RF03" Then
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.RegimeFiscale), CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_regimefiscale_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                ' These two calls close RegimeFiscale and DatiAnagrafici; Sede follows.
                XTW.WriteEndElement()
                XTW.WriteEndElement()
                'Sede
                XTW.WriteStartElement("Sede")
                XTW.WriteStartElement("Indirizzo")
                ' The seat street is cut to 60 characters; Comune below uses the same limit.
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    If ObjIndirizzoSede.Codice > 0 AndAlso Trim(ObjIndirizzoSede.Via) <> "" Then
                        If Trim(ObjIndirizzoSede.Via).ToString().Length > 60 Then
                            ' Example: a 75-character street keeps its first 60 characters. The
                            ' cut happens before ValidateString.
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoSede.Via).ToString().Substring(0, 60), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoSede.Via), CType(20, TelnoVan.TelnoVan.MatchType)))
                        End If
                    Else
                        Errore &= "er_indirizzosede_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If Trim(ObjAzienda.Indirizzo) <> "" Then
                        If Trim(ObjAzienda.Indirizzo).ToString.Length > 60 Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Indirizzo).ToString().Substring(0, 60), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Indirizzo), CType(20, TelnoVan.TelnoVan.MatchType)))
                        End If
                    Else
                        Errore &= "er_indirizzosede_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                XTW.WriteEndElement()
                'CAP
                XTW.WriteStartElement("CAP")
                ' For a seat outside nation 82, CAP is the fixed "99999". Inside nation 82 the
                ' real CAP is required.
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    ' A supplier seat without a positive Codice is reported with
                    ' er_capsede_fornitore. The nation test inside decides between the fixed CAP
                    ' and the real one.
                    If ObjIndirizzoSede.Codice > 0 Then

                        If ObjIndirizzoSede.Nazione <> 82 Then
                            XTW.WriteRaw(Utility.ValidateString("99999", CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            If Trim(ObjIndirizzoSede.CAP) <> "" Then
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoSede.CAP), CType(20, TelnoVan.TelnoVan.MatchType)))
                            Else
                                Errore &= "er_capsede_fornitore_it"
                                ParametroErrore = ObjAnagrafica.Codice
                                CodiceSpecificoErrore = ObjIndirizzoSede.Codice
                                Throw New Exception(Errore)
                            End If
                        End If

                    Else
                        Errore &= "er_capsede_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    ' CDbl of the trimmed company nation throws on a non-numeric value, which ends
                    ' in the Catch. Example: "82" needs the real CAP, while "3" writes "99999".
                    If CDbl(Trim(ObjAzienda.Nazione)) <> 82 Then
                        XTW.WriteRaw(Utility.ValidateString("99999", CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        If Trim(ObjAzienda.Cap) <> "" Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Cap), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_capsede_azienda"
                            Throw New Exception(Errore)
                        End If
                    End If
                End If

                XTW.WriteEndElement()
                'Comune
                XTW.WriteStartElement("Comune")
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    If ObjIndirizzoSede.Codice > 0 Then
                        If Trim(ObjIndirizzoSede.Localita) <> "" Then
                            If Trim(ObjIndirizzoSede.Localita).ToString.Length > 60 Then
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoSede.Localita).ToString().Substring(0, 60), CType(20, TelnoVan.TelnoVan.MatchType)))
                            Else
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoSede.Localita), CType(20, TelnoVan.TelnoVan.MatchType)))
                            End If
                        Else
                            Errore &= "er_comunesede_fornitore_loc"
                            ParametroErrore = ObjAnagrafica.Codice
                            CodiceSpecificoErrore = ObjIndirizzoSede.Codice
                            Throw New Exception(Errore)
                        End If
                    Else
                        Errore &= "er_comunesede_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If Trim(ObjAzienda.Citta) <> "" Then
                        If Trim(ObjAzienda.Citta).ToString.Length > 60 Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Citta).ToString().Substring(0, 60), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Citta), CType(20, TelnoVan.TelnoVan.MatchType)))
                        End If
                    Else
                        Errore &= "er_comunesede_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                XTW.WriteEndElement()
                'Provincia
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    ' Provincia is written only for nation 82, where it is required; for other
                    ' nations the element is omitted.
                    If ObjIndirizzoSede.Nazione = 82 Then

                        If ObjIndirizzoSede.Codice > 0 Then
                            If Trim(ObjIndirizzoSede.Provincia) <> "" Then
                                XTW.WriteStartElement("Provincia")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoSede.Provincia), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Else
                                Errore &= "er_provinciasede_fornitore_prov"
                                ParametroErrore = ObjAnagrafica.Codice
                                CodiceSpecificoErrore = ObjIndirizzoSede.Codice
                                Throw New Exception(Errore)
                            End If
                        Else
                            Errore &= "er_provinciasede_fornitore"
                            ParametroErrore = ObjAnagrafica.Codice
                            Throw New Exception(Errore)
                        End If
                    End If
                Else
                    ' Example: a company in nation 82 with a blank province stops with
                    ' er_provinciasede_azienda, while a company elsewhere writes no Provincia at
                    ' all.
                    If CDbl(Trim(ObjAzienda.Nazione)) = 82 Then
                        If Trim(ObjAzienda.Provincia) <> "" Then
                            XTW.WriteStartElement("Provincia")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Provincia), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_provinciasede_azienda"
                            Throw New Exception(Errore)
                        End If
                    End If
                End If
                ' Nazione ends the Sede for both kinds of seller. The lookups in this block
                ' overwrite ObjNazione again.
                XTW.WriteStartElement("Nazione")
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    If ObjIndirizzoSede.Codice > 0 Then
                        If ObjIndirizzoSede.Nazione > 0 Then
                            If HashNazioni.ContainsKey(Trim(CStr(ObjIndirizzoSede.Nazione))) Then
                                ObjNazione = HashNazioni.Item(Trim(CStr(ObjIndirizzoSede.Nazione)))
                            Else
                                ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjIndirizzoSede.Nazione))))
                                If Not ObjNazione.Codice > 0 Then
                                    Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjIndirizzoSede.Nazione)))
                                End If
                                HashNazioni.Add(Trim(CStr(ObjIndirizzoSede.Nazione)), ObjNazione)
                            End If
                            XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_nazionesede_fornitore_naz"
                            ParametroErrore = ObjAnagrafica.Codice
                            CodiceSpecificoErrore = ObjIndirizzoSede.Codice
                            Throw New Exception(Errore)
                        End If
                    Else
                        Errore &= "er_nazionesede_fornitore"
                        ParametroErrore = ObjAnagrafica.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If Trim(ObjAzienda.Nazione) <> "" Then
                        If HashNazioni.ContainsKey(Trim(ObjAzienda.Nazione)) Then
                            ObjNazione = HashNazioni.Item(Trim(ObjAzienda.Nazione))
                        Else
                            ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(ObjAzienda.Nazione)))
                            If Not ObjNazione.Codice > 0 Then
                                Throw New Exception("Er_RecuperaNazione_" & Trim(ObjAzienda.Nazione))
                            End If
                            HashNazioni.Add(Trim(ObjAzienda.Nazione), ObjNazione)
                        End If
                        XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_nazionesede_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                ' This closes Nazione, and the next call closes Sede.
                XTW.WriteEndElement()
                XTW.WriteEndElement()
                '
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    ' IscrizioneREA is written only when a REA number exists. In that case the
                    ' office is required, and SocioUnico and StatoLiquidazione always get a value
                    ' from their flags.
                    If Trim(ObjAnagrafica.AttributiFinanziari.NumeroREA) <> "" Then
                        '
                        XTW.WriteStartElement("IscrizioneREA")
                        ' Inside IscrizioneREA the order is Ufficio, NumeroREA, optional
                        ' CapitaleSociale, SocioUnico, StatoLiquidazione.
                        XTW.WriteStartElement("Ufficio")
                        If Trim(ObjAnagrafica.AttributiFinanziari.UfficioREA) <> "" Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.AttributiFinanziari.UfficioREA), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_ufficiorea_fornitore"
                            ParametroErrore = ObjAnagrafica.Codice
                            Throw New Exception(Errore)
                        End If

                        XTW.WriteEndElement()
                        XTW.WriteStartElement("NumeroREA")
                        If Trim(ObjAnagrafica.AttributiFinanziari.NumeroREA) <> "" Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.AttributiFinanziari.NumeroREA), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_numrea_fornitore"
                            ParametroErrore = ObjAnagrafica.Codice
                            Throw New Exception(Errore)
                        End If

                        XTW.WriteEndElement()
                        ' The condition is true for Sapa, Spa and Srl, so CapitaleSociale appears
                        ' only for those company types. The amount is rounded to 2 decimals away
                        ' from zero, and a decimal comma from the culture-dependent CStr becomes a
                        ' dot. Example: 1234.567 is written as "1234.57".
                        If Not (ObjAnagrafica.AttributiFinanziari.TipoSocieta <> FunzioniPegasoWeb.TipoSocietà.Sapa AndAlso ObjAnagrafica.AttributiFinanziari.TipoSocieta <> FunzioniPegasoWeb.TipoSocietà.Spa) OrElse ObjAnagrafica.AttributiFinanziari.TipoSocieta = FunzioniPegasoWeb.TipoSocietà.Srl Then
                            XTW.WriteStartElement("CapitaleSociale")
                            XTW.WriteRaw((CStr(Math.Round(ObjAnagrafica.AttributiFinanziari.CapitaleSociale, 2, MidpointRounding.AwayFromZero))).Replace(",", "."))
                            XTW.WriteEndElement()
                        End If

                        XTW.WriteStartElement("SocioUnico")
                        ' SocioUnico is "SU" when the single-shareholder flag is set and "SM"
                        ' otherwise. StatoLiquidazione below is "LS" when the liquidation flag is
                        ' set and "LN" otherwise.
                        If ObjAnagrafica.AttributiFinanziari.SocioUnico Then
                            XTW.WriteRaw("SU")
                        Else
                            XTW.WriteRaw("SM")
                        End If

                        XTW.WriteEndElement()
                        XTW.WriteStartElement("StatoLiquidazione")
                        If ObjAnagrafica.AttributiFinanziari.Liquidazione Then
                            XTW.WriteRaw("LS")
                        Else
                            XTW.WriteRaw("LN")
                        End If

                        XTW.WriteEndElement()
                        XTW.WriteEndElement()
                    End If
                Else
                    ' The company branch keeps the supplier branch's order. Ufficio comes from
                    ' ProvUffRegImp, and Ufficio and NumeroREA are written without trimming.
                    If Trim(ObjAzienda.NumREA) <> "" Then
                        '
                        XTW.WriteStartElement("IscrizioneREA")
                        XTW.WriteStartElement("Ufficio")
                        If Trim(ObjAzienda.ProvUffRegImp) <> "" Then
                            XTW.WriteRaw(Utility.ValidateString(ObjAzienda.ProvUffRegImp, CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_ufficiorea_azienda"
                            Throw New Exception(Errore)
                        End If

                        XTW.WriteEndElement()
                        XTW.WriteStartElement("NumeroREA")
                        If Trim(ObjAzienda.NumREA) <> "" Then
                            XTW.WriteRaw(Utility.ValidateString(ObjAzienda.NumREA, CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_numrea_azienda"
                            Throw New Exception(Errore)
                        End If

                        XTW.WriteEndElement()
                        If Not (ObjAzienda.TipoSoc <> FunzioniPegasoWeb.TipoSocietà.Sapa AndAlso ObjAzienda.TipoSoc <> FunzioniPegasoWeb.TipoSocietà.Spa) OrElse ObjAzienda.TipoSoc = FunzioniPegasoWeb.TipoSocietà.Srl Then
                            XTW.WriteStartElement("CapitaleSociale")
                            XTW.WriteRaw((CStr(Math.Round(ObjAzienda.CapitaleSociale, 2, MidpointRounding.AwayFromZero))).Replace(",", "."))
                            XTW.WriteEndElement()
                        End If

                        XTW.WriteStartElement("SocioUnico")
                        If ObjAzienda.SocioUnico Then
                            XTW.WriteRaw("SU")
                        Else
                            XTW.WriteRaw("SM")
                        End If

                        XTW.WriteEndElement()
                        XTW.WriteStartElement("StatoLiquidazione")
                        If ObjAzienda.StatoLiquidazione Then
                            XTW.WriteRaw("LS")
                        Else
                            XTW.WriteRaw("LN")
                        End If

                        XTW.WriteEndElement()
                        XTW.WriteEndElement()
                    End If
                End If
                '
                Dim contactssArt39 As New FunzioniElementi.AnagraficaContatti
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    contactssArt39 = New FunzioniElementi.AnagraficaContatti
                    ' A supplier without contacts writes no Contatti block at all, and this is not
                    ' an error.
                    If ObjAnagrafica.Contatti IsNot Nothing AndAlso ObjAnagrafica.Contatti.Count > 0 Then
                        contactssArt39 = ObjAnagrafica.Contatti.Item(0)

                        ' The block opens when any of telephone, fax or email is present on the
                        ' supplier's first contact. Each value present is written with spaces
                        ' removed.
                        If Not (Trim(contactssArt39.Telefono) = "" AndAlso Trim(contactssArt39.Fax) = "") OrElse Trim(contactssArt39.Email) <> "" Then
                            XTW.WriteStartElement("Contatti")
                            If Trim(contactssArt39.Telefono) <> "" Then
                                XTW.WriteStartElement("Telefono")
                                XTW.WriteRaw(Utility.ValidateString(Trim(contactssArt39.Telefono).Replace(" ", ""), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If

                            If Trim(contactssArt39.Fax) <> "" Then
                                XTW.WriteStartElement("Fax")
                                XTW.WriteRaw(Utility.ValidateString(Trim(contactssArt39.Fax).Replace(" ", ""), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If

                            If Trim(contactssArt39.Email) <> "" Then
                                XTW.WriteStartElement("Email")
                                XTW.WriteRaw(Utility.ValidateString(Trim(contactssArt39.Email).Replace(" ", ""), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If

                            XTW.WriteEndElement()
                        End If
                    End If
                Else
                    ' For the company, only telephone and fax are considered.
                    If Trim(ObjAzienda.Telefono) <> "" OrElse Trim(ObjAzienda.Fax) <> "" Then
                        XTW.WriteStartElement("Contatti")
                        If Trim(ObjAzienda.Telefono) <> "" Then
                            XTW.WriteStartElement("Telefono")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Telefono).Replace(" ", ""), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        If Trim(ObjAzienda.Fax) <> "" Then
                            XTW.WriteStartElement("Fax")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAzienda.Fax).Replace(" ", ""), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        XTW.WriteEndElement()
                    End If
                End If
                '
                If Trim(ObjAnagrafica.Codice) = "" Then
                    'RiferimentoAmministrazione
                    Dim RifAmm As String = ""
                    ' RiferimentoAmministrazione applies only when the company is the seller. The
                    ' first destination with a CodiceAmm wins, then the customer's own code.
                    If listDest.Count > 0 Then
                        ' Example: destination "D1" without a code followed by "D2" with "AMM1"
                        ' gives "AMM1", and the customer's own code is not used.
                        For Each anedest As FunzioniElementi.AnagraficaElementi In listDest
                            If Trim(RifAmm) = "" AndAlso Trim(anedest.AttributiFinanziari.CodiceAmm) <> "" Then
                                RifAmm = Trim(anedest.AttributiFinanziari.CodiceAmm)
                                Exit For
                            End If
                        Next
                    End If

                    If Trim(RifAmm) = "" AndAlso Trim(ObjIntestatario.AttributiFinanziari.CodiceAmm) <> "" Then
                        RifAmm = Trim(ObjIntestatario.AttributiFinanziari.CodiceAmm)
                    End If

                    If Trim(RifAmm) <> "" Then
                        XTW.WriteStartElement("RiferimentoAmministrazione")
                        XTW.WriteRaw(Utility.ValidateString(Trim(RifAmm), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If
                End If

                ' This closes CedentePrestatore. The seller's RappresentanteFiscale, when present,
                ' follows as a sibling inside FatturaElettronicaHeader.
                XTW.WriteEndElement()
                '
                'rappresentante fiscale fornitore in caso di autofattura
                If Trim(ObjAnagrafica.Codice) <> "" Then
                    ' The supplier's fiscal representative uses the full DatiAnagrafici/Anagrafica
                    ' structure. IdFiscaleIVA is written only with a VAT number, and CodiceFiscale
                    ' only without one. A natural person ("P") needs both Nome and Cognome; anyone
                    ' else needs a Denominazione.
                    If ObjAnagrafica.RappresentanteFiscale.Chiave > 0 Then
                        XTW.WriteStartElement("RappresentanteFiscale")
                        '
                        XTW.WriteStartElement("DatiAnagrafici")

                        If Trim(ObjAnagrafica.RappresentanteFiscale.PartitaIva) <> "" Then
                            XTW.WriteStartElement("IdFiscaleIVA")

                            XTW.WriteStartElement("IdPaese")
                            ' The representative's nation must be positive. Its lookup fills
                            ' ObjNazione, whose prefix IdCodice removes below for nations other
                            ' than 82.
                            If ObjAnagrafica.RappresentanteFiscale.Nazione > 0 Then

                                If HashNazioni.ContainsKey(Trim(CStr(ObjAnagrafica.RappresentanteFiscale.Nazione))) Then
                                    ObjNazione = HashNazioni.Item(Trim(CStr(ObjAnagrafica.RappresentanteFiscale.Nazione)))
                                Else
                                    ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjAnagrafica.RappresentanteFiscale.Nazione))))
                                    If Not ObjNazione.Codice > 0 Then
                                        Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjAnagrafica.RappresentanteFiscale.Nazione)))
                                    End If
                                    HashNazioni.Add(Trim(CStr(ObjAnagrafica.RappresentanteFiscale.Nazione)), ObjNazione)
                                End If


                                XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                            Else
                                Errore &= "er_nazione_rappresentefiscale_fornitore"
                                ParametroErrore = ObjAnagrafica.Codice
                                CodiceSpecificoErrore = ObjAnagrafica.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If
                            XTW.WriteEndElement()
                            XTW.WriteStartElement("IdCodice")
                            If Trim(ObjAnagrafica.RappresentanteFiscale.PartitaIva) <> "" Then
                                ' Nation 82 strips "IT" from the VAT number. Other nations strip
                                ' the prefix of the nation just looked up for IdPaese.
                                If ObjAnagrafica.RappresentanteFiscale.Nazione = 82 Then
                                    ' Replace removes every "IT" in the VAT number. Example:
                                    ' "IT01234567890" gives "01234567890".
                                    XTW.WriteRaw(Utility.ValidateString(ObjAnagrafica.RappresentanteFiscale.PartitaIva.Replace("IT", "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                                Else
                                    XTW.WriteRaw(Utility.ValidateString(ObjAnagrafica.RappresentanteFiscale.PartitaIva.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                                End If
                            Else
                                Errore &= "er_idcodice_rappresentefiscale_fornitore"
                                ParametroErrore = ObjAnagrafica.Codice
                                CodiceSpecificoErrore = ObjAnagrafica.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If

                            XTW.WriteEndElement()
                            XTW.WriteEndElement()
                        End If

                        ' A representative with a VAT number is identified only by IdFiscaleIVA;
                        ' the codice fiscale is used only when there is no VAT number.
                        If Trim(ObjAnagrafica.RappresentanteFiscale.PartitaIva) = "" AndAlso Trim(ObjAnagrafica.RappresentanteFiscale.CodiceFiscale) <> "" Then
                            XTW.WriteStartElement("CodiceFiscale")
                            XTW.WriteRaw(Utility.ValidateString(ObjAnagrafica.RappresentanteFiscale.CodiceFiscale.ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        XTW.WriteStartElement("Anagrafica")
                        ' Any Persona other than "P", including a blank one, is treated as a
                        ' non-person and needs Denominazione.
                        If Trim(ObjAnagrafica.RappresentanteFiscale.Persona) <> "P" Then
                            If Trim(ObjAnagrafica.RappresentanteFiscale.Denominazione) <> "" Then
                                XTW.WriteStartElement("Denominazione")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.RappresentanteFiscale.Denominazione), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Else
                                Errore &= "er_denominazione_rappresentefiscale_fornitore"
                                ParametroErrore = ObjAnagrafica.Codice
                                CodiceSpecificoErrore = ObjAnagrafica.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If
                        Else
                            If Trim(ObjAnagrafica.RappresentanteFiscale.Nome) <> "" Then
                                XTW.WriteStartElement("Nome")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.RappresentanteFiscale.Nome), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Else
                                Errore &= "er_nome_rappresentefiscale_fornitore"
                                ParametroErrore = ObjAnagrafica.Codice
                                CodiceSpecificoErrore = ObjAnagrafica.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If

                            If Trim(ObjAnagrafica.RappresentanteFiscale.Cognome) <> "" Then
                                XTW.WriteStartElement("Cognome")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.RappresentanteFiscale.Cognome), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Else
                                Errore &= "er_cognome_rappresentefiscale_fornitore"
                                ParametroErrore = ObjAnagrafica.Codice
                                CodiceSpecificoErrore = ObjAnagrafica.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If

                        End If

                        ' Titolo and CodEORI are optional. They are written only when non-blank,
                        ' after the name elements.
                        If Trim(ObjAnagrafica.RappresentanteFiscale.Titolo) <> "" Then
                            XTW.WriteStartElement("Titolo")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.RappresentanteFiscale.Titolo), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        If Trim(ObjAnagrafica.RappresentanteFiscale.CodEori) <> "" Then
                            XTW.WriteStartElement("CodEORI")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjAnagrafica.RappresentanteFiscale.CodEori), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        ' These three calls close Anagrafica, DatiAnagrafici and
                        ' RappresentanteFiscale.
                        XTW.WriteEndElement()

                        XTW.WriteEndElement()
                        XTW.WriteEndElement()
                    End If
                Else
                    '
                    ObjRappFiscale = objFunzioniAnagrafiche.recuperaRappresentanteFiscale(DBdataFatt, Login.Azienda)
                    ' Without a self-invoice supplier, the company's own fiscal representative,
                    ' when one is configured, is written with the same rules.
                    If Trim(ObjRappFiscale.Codice) <> "" Then
                        XTW.WriteStartElement("RappresentanteFiscale")
                        '
                        XTW.WriteStartElement("DatiAnagrafici")
                        '

                        If Trim(ObjRappFiscale.PartitaIVA) <> "" Then
                            XTW.WriteStartElement("IdFiscaleIVA")

                            XTW.WriteStartElement("IdPaese")
                            If ObjRappFiscale.Nazione > 0 Then


                                If HashNazioni.ContainsKey(Trim(CStr(ObjRappFiscale.Nazione))) Then
                                    ObjNazione = HashNazioni.Item(Trim(CStr(ObjRappFiscale.Nazione)))
                                Else
                                    ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjRappFiscale.Nazione))))
                                    If Not ObjNazione.Codice > 0 Then
                                        Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjRappFiscale.Nazione)))
                                    End If
                                    HashNazioni.Add(Trim(CStr(ObjRappFiscale.Nazione)), ObjNazione)
                                End If


                                XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                            Else
                                Errore &= "er_nazione_rappresentefiscale"
                                CodiceSpecificoErrore = ObjRappFiscale.Codice
                                Throw New Exception(Errore)
                            End If
                            XTW.WriteEndElement()
                            XTW.WriteStartElement("IdCodice")
                            If Trim(ObjRappFiscale.PartitaIVA) <> "" Then
                                ' As for the supplier's representative, nation 82 removes "IT" and
                                ' other nations remove the prefix of the nation looked up for
                                ' IdPaese.
                                If ObjRappFiscale.Nazione = 82 Then
                                    XTW.WriteRaw(Utility.ValidateString(ObjRappFiscale.PartitaIVA.Replace("IT", "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                                Else
                                    XTW.WriteRaw(Utility.ValidateString(ObjRappFiscale.PartitaIVA.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                                End If
                            Else
                                Errore &= "er_idcodice_rappresentefiscale"
                                CodiceSpecificoErrore = ObjRappFiscale.Codice
                                Throw New Exception(Errore)
                            End If

                            XTW.WriteEndElement()
                            XTW.WriteEndElement()
                        End If

                        If Trim(ObjRappFiscale.PartitaIVA) = "" AndAlso Trim(ObjRappFiscale.CodiceFiscale) <> "" Then
                            XTW.WriteStartElement("CodiceFiscale")
                            XTW.WriteRaw(Utility.ValidateString(ObjRappFiscale.CodiceFiscale.ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        XTW.WriteStartElement("Anagrafica")
                        ' This branch follows the same layout but reads RagioneSociale and
                        ' TitoloOno, the representative record's names for Denominazione and
                        ' Titolo.
                        If Trim(ObjRappFiscale.Persona) <> "P" Then
                            If Trim(ObjRappFiscale.RagioneSociale) <> "" Then
                                XTW.WriteStartElement("Denominazione")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjRappFiscale.RagioneSociale), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Else
                                Errore &= "er_denominazione_rappresentefiscale"
                                CodiceSpecificoErrore = ObjRappFiscale.Codice
                                Throw New Exception(Errore)
                            End If
                        Else
                            If Trim(ObjRappFiscale.Nome) <> "" Then
                                XTW.WriteStartElement("Nome")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjRappFiscale.Nome), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Else
                                Errore &= "er_nome_rappresentefiscale"
                                CodiceSpecificoErrore = ObjRappFiscale.Codice
                                Throw New Exception(Errore)
                            End If

                            If Trim(ObjRappFiscale.Cognome) <> "" Then
                                XTW.WriteStartElement("Cognome")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjRappFiscale.Cognome), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Else
                                Errore &= "er_cognome_rappresentefiscale"
                                CodiceSpecificoErrore = ObjRappFiscale.Codice
                                Throw New Exception(Errore)
                            End If

                        End If

                        If Trim(ObjRappFiscale.TitoloOno) <> "" Then
                            XTW.WriteStartElement("Titolo")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjRappFiscale.TitoloOno), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        If Trim(ObjRappFiscale.CodEori) <> "" Then
                            XTW.WriteStartElement("CodEORI")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjRappFiscale.CodEori), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        ' These three calls close Anagrafica, DatiAnagrafici and the company's
                        ' RappresentanteFiscale.
                        XTW.WriteEndElement()

                        XTW.WriteEndElement()
                        XTW.WriteEndElement()
                    End If
                End If

                'CessionarioCommittente

                XTW.WriteStartElement("CessionarioCommittente")

                'DatiAnagrafici
                XTW.WriteStartElement("DatiAnagrafici")
                '
                'IdFiscaleIVA

                'IdPaese
                ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, ObjIntestatario.Nazione)
                ' This lookup bypasses HashNazioni and must succeed. Its UE flag drives the checks
                ' that follow.
                If ObjNazione.Codice <= 0 Then
                    ' Errore is assigned here, not appended, so a warning such as
                    ' at_fattura_gia_inviata set earlier is replaced by this code. The customer
                    ' code and the nation are logged as parameter and detail code.
                    Errore = "er_RecuperaNazione_intestatario"
                    ParametroErrore = ObjIntestatario.Codice
                    CodiceSpecificoErrore = ObjIntestatario.Nazione

                    Throw New Exception(Errore)
                End If

                ' In an EU nation a legal person ("G") needs at least a VAT number or a codice
                ' fiscale.
                If ObjNazione.UE AndAlso ObjIntestatario.Persona.Trim() = "G" AndAlso Trim(ObjIntestatario.PartitaIVA) = "" AndAlso Trim(ObjIntestatario.CodiceFiscale) = "" Then
                    Errore &= "er_codicefiscale_intestatario_piva"
                    ParametroErrore = ObjIntestatario.Codice

                    Throw New Exception(Errore)
                End If

                ' There are three ways to identify the customer. A VAT number accepted by
                ' Utility.IsPartitaIva gives IdFiscaleIVA. A customer outside nation 82 and
                ' outside the EU without an accepted VAT number gets its country code with
                ' "99999999999". Everyone else must have a codice fiscale, including an EU
                ' customer abroad whose VAT number is rejected.
                Dim HasPIva As Boolean = False
                ' IsPartitaIva checks the trimmed VAT number against the customer nation through
                ' DBdataRead. A VAT number it rejects falls through to the other two branches as
                ' if it were blank.
                If Trim(ObjIntestatario.PartitaIVA) <> "" AndAlso Utility.IsPartitaIva(DBdataRead, Trim(ObjIntestatario.PartitaIVA), ObjIntestatario.Nazione) Then
                    XTW.WriteStartElement("IdFiscaleIVA")
                    XTW.WriteStartElement("IdPaese")
                    ' The cached lookup here overwrites ObjNazione, normally with the same
                    ' customer nation read just above.
                    If Trim(CStr(ObjIntestatario.Nazione)) <> "" Then
                        If HashNazioni.ContainsKey(Trim(CStr(ObjIntestatario.Nazione))) Then
                            ObjNazione = HashNazioni.Item(Trim(CStr(ObjIntestatario.Nazione)))
                        Else
                            ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjIntestatario.Nazione))))
                            If Not ObjNazione.Codice > 0 Then
                                Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjIntestatario.Nazione)))
                            End If
                            HashNazioni.Add(Trim(CStr(ObjIntestatario.Nazione)), ObjNazione)
                        End If

                        XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                    End If

                    XTW.WriteEndElement()
                    XTW.WriteStartElement("IdCodice")
                    If Trim(ObjIntestatario.PartitaIVA) <> "" Then
                        ' The prefix of the customer nation is removed before upper-casing.
                        ' Example: with prefix "IT", "IT01234567890" becomes "01234567890".
                        XTW.WriteRaw(Utility.ValidateString(ObjIntestatario.PartitaIVA.Trim().Replace(ObjNazione.PrefissoNazione2, "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))

                    Else
                        Errore &= "er_idcodice_intestatario_piva"
                        ParametroErrore = ObjIntestatario.Codice

                        Throw New Exception(Errore)
                    End If

                    XTW.WriteEndElement()
                    XTW.WriteEndElement()

                    ' HasPIva records that IdFiscaleIVA came from a VAT number that was accepted;
                    ' the second CodiceFiscale below depends on it.
                    HasPIva = True

                ElseIf ObjIntestatario.Nazione > 0 AndAlso ObjIntestatario.Nazione <> 82 AndAlso Not ObjNazione.UE Then
                    XTW.WriteStartElement("IdFiscaleIVA")
                    XTW.WriteStartElement("IdPaese")
                    ' Example: a customer outside the EU with no accepted VAT number gets its
                    ' ISO3166 code and IdCodice "99999999999".
                    XTW.WriteRaw(Utility.ValidateString(Trim(ObjNazione.ISO3166), CType(20, TelnoVan.TelnoVan.MatchType)))
                    XTW.WriteEndElement()
                    XTW.WriteStartElement("IdCodice")
                    XTW.WriteRaw(Utility.ValidateString("99999999999", CType(20, TelnoVan.TelnoVan.MatchType)))
                    XTW.WriteEndElement()
                    XTW.WriteEndElement()
                Else
                    ' A customer without an accepted VAT number ends here when it is in nation 82,
                    ' in an EU nation, or has a nation of 0 or less, and it then needs a codice
                    ' fiscale.
                    XTW.WriteStartElement("CodiceFiscale")
                    If Trim(ObjIntestatario.CodiceFiscale) <> "" Then
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.CodiceFiscale).ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_codicefiscale_intestatario_cfisc"
                        ParametroErrore = ObjIntestatario.Codice

                        Throw New Exception(Errore)
                    End If

                    XTW.WriteEndElement()

                End If

                ' A second CodiceFiscale is added only for a nation 82 customer identified by VAT
                ' number, and only when the stripped, upper-cased VAT number differs from the
                ' codice fiscale. At this point ObjNazione is still the customer nation from the
                ' IdPaese lookup.
                If Trim(ObjIntestatario.CodiceFiscale) <> "" Then
                    If HasPIva AndAlso ObjNazione.Codice = 82 AndAlso ObjIntestatario.PartitaIVA.Trim().Replace(ObjNazione.PrefissoNazione2, "").ToUpper <> Trim(ObjIntestatario.CodiceFiscale) Then
                        XTW.WriteStartElement("CodiceFiscale")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.CodiceFiscale).ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If
                End If

                'Anagrafica
                XTW.WriteStartElement("Anagrafica")
                If Trim(ObjIntestatario.RagioneSociale) <> "" Then
                    ' Non-person customers use Denominazione.
                    If Trim(ObjIntestatario.Persona) <> "P" Then
                        XTW.WriteStartElement("Denominazione")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.RagioneSociale), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    Else
                        ' For a person ("P"), the first space-separated word goes to Nome and the
                        ' second to Cognome. A name without a space, or with an empty second part
                        ' as after a double space, is written as Denominazione. Example: "Mario
                        ' Rossi" gives Nome "Mario" and Cognome "Rossi".
                        If (Trim(ObjIntestatario.RagioneSociale).IndexOf(" ") <> -1) AndAlso Trim(ObjIntestatario.RagioneSociale).Split(" "c)(1).Trim() <> "" Then
                            XTW.WriteStartElement("Nome")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.RagioneSociale).Split(" "c)(0), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                            XTW.WriteStartElement("Cognome")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.RagioneSociale).Split(" "c)(1), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            XTW.WriteStartElement("Denominazione")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.RagioneSociale), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If
                    End If
                Else
                    Errore &= "er_denominazione_intestatario"
                    ParametroErrore = ObjIntestatario.Codice

                    Throw New Exception(Errore)
                End If

                ' These calls close Anagrafica and DatiAnagrafici; the customer Sede follows.
                XTW.WriteEndElement()
                XTW.WriteEndElement()
                'Sede
                XTW.WriteStartElement("Sede")


                ' The customer's first address is the Sede and must have a street. A whole-number
                ' Civico goes into NumeroCivico; any other Civico is appended to the street after
                ' ", ", and the result is cut to 60 characters. Example: "Via Roma" with "12/A"
                ' gives "Via Roma, 12/A". With "12" it gives Indirizzo "Via Roma" and NumeroCivico
                ' "12". A customer without addresses stops generation, which the Regione Causale
                ' below relies on.
                If ObjIntestatario.Indirizzi.Count > 0 Then
                    Dim indirizzoSede As String = ""
                    Dim nCivico As Integer
                    ' DirectCast requires the first entry to be an AnagraficaIndirizzo.
                    ' ObjIndirizzoDest keeps that address for CAP, Provincia and Nazione.
                    ObjIndirizzoDest = DirectCast(ObjIntestatario.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                    XTW.WriteStartElement("Indirizzo")

                    If Trim(ObjIndirizzoDest.Via).ToString() = "" Then
                        Errore &= "er_indirizzi_intestatario"
                        CodiceSpecificoErrore = ObjIndirizzoDest.Codice
                        ParametroErrore = ObjIntestatario.Codice

                        Throw New Exception(Errore)
                    Else
                        ' Via is trimmed once here; a Civico that is not a whole number is
                        ' appended with its own trim.
                        indirizzoSede = Trim(ObjIndirizzoDest.Via).ToString()
                        nCivico = 0

                        If Trim(ObjIndirizzoDest.Civico) <> "" AndAlso Not Integer.TryParse(Trim(ObjIndirizzoDest.Civico), nCivico) Then
                            indirizzoSede &= ", " & Trim(ObjIndirizzoDest.Civico)
                        End If

                        If Trim(indirizzoSede).Length > 60 Then
                            ' The Trim after the cut drops a trailing space when the 60th
                            ' character was one.
                            indirizzoSede = Trim(indirizzoSede).Substring(0, 60).Trim()
                        End If
                        XTW.WriteRaw(Utility.ValidateString(Trim(indirizzoSede), CType(20, TelnoVan.TelnoVan.MatchType)))
                    End If
                    XTW.WriteEndElement()

                    ' A Civico of 0 parses as a number but is not written.
                    If nCivico > 0 Then
                        XTW.WriteStartElement("NumeroCivico")
                        ' An Integer can have up to ten digits, so a Civico such as "123456789" is
                        ' cut to "12345678".
                        If Trim(CStr(nCivico)).ToString().Length > 8 Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(CStr(nCivico)).ToString().Substring(0, 8), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            XTW.WriteRaw(Utility.ValidateString(Trim(CStr(nCivico)), CType(20, TelnoVan.TelnoVan.MatchType)))
                        End If

                        XTW.WriteEndElement()
                    End If

                    'CAP
                    XTW.WriteStartElement("CAP")

                    ' CAP and Provincia are required when either the address or the customer is in
                    ' nation 82. Otherwise CAP is the fixed "99999" and Provincia is omitted.
                    If (ObjIndirizzoDest.Nazione > 0 AndAlso ObjIndirizzoDest.Nazione = 82) OrElse ObjIntestatario.Nazione = 82 Then
                        ' Example: an address in nation 82 with CAP "12345" writes it. A blank CAP
                        ' stops generation with the address key as detail code.
                        If Trim(ObjIndirizzoDest.CAP) <> "" Then
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoDest.CAP), CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_CAP_sede_intestatario"
                            ParametroErrore = ObjIntestatario.Codice
                            CodiceSpecificoErrore = ObjIndirizzoDest.Codice

                            Throw New Exception(Errore)
                        End If
                    Else
                        ' The fixed value is written raw because it needs no validation.
                        XTW.WriteRaw("99999")
                    End If

                    XTW.WriteEndElement()
                    XTW.WriteStartElement("Comune")

                    'Localita
                    XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoDest.Localita), CType(20, TelnoVan.TelnoVan.MatchType)))

                    XTW.WriteEndElement()
                    ' The condition is the same as for CAP, so CAP and Provincia are always
                    ' required together.
                    If (ObjIndirizzoDest.Nazione > 0 AndAlso ObjIndirizzoDest.Nazione = 82) OrElse ObjIntestatario.Nazione = 82 Then

                        If Trim(ObjIndirizzoDest.Provincia) <> "" Then
                            XTW.WriteStartElement("Provincia")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIndirizzoDest.Provincia), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_provincia_sede_intestatario"
                            ParametroErrore = ObjIntestatario.Codice
                            CodiceSpecificoErrore = ObjIndirizzoDest.Codice

                            Throw New Exception(Errore)
                        End If
                    End If

                    XTW.WriteStartElement("Nazione")

                    ' Nazione comes from the address when it has one, otherwise from the customer.
                    If ObjIndirizzoDest.Nazione > 0 Then
                        If HashNazioni.ContainsKey(Trim(CStr(ObjIndirizzoDest.Nazione))) Then
                            ObjNazione = HashNazioni.Item(Trim(CStr(ObjIndirizzoDest.Nazione)))
                        Else
                            ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjIndirizzoDest.Nazione))))
                            If Not ObjNazione.Codice > 0 Then
                                Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjIndirizzoDest.Nazione)))
                            End If
                            HashNazioni.Add(Trim(CStr(ObjIndirizzoDest.Nazione)), ObjNazione)
                        End If
                    Else
                        If HashNazioni.ContainsKey(Trim(CStr(ObjIntestatario.Nazione))) Then
                            ObjNazione = HashNazioni.Item(Trim(CStr(ObjIntestatario.Nazione)))
                        Else
                            ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjIntestatario.Nazione))))
                            If Not ObjNazione.Codice > 0 Then
                                Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjIntestatario.Nazione)))
                            End If
                            HashNazioni.Add(Trim(CStr(ObjIntestatario.Nazione)), ObjNazione)
                        End If

                    End If

                    XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))

                    ' This closes Nazione; the Sede itself is closed after the Else branch.
                    XTW.WriteEndElement()
                Else
                    Errore &= "er_indirizzi_intestatario_vuoto"
                    ParametroErrore = ObjIntestatario.Codice

                    Throw New Exception(Errore)
                End If

                ' This closes the customer Sede, so the optional RappresentanteFiscale follows
                ' inside CessionarioCommittente.
                XTW.WriteEndElement()

                '
                If ObjIntestatario.RappresentanteFiscale.Chiave > 0 Then
                    ' The customer's fiscal representative has no DatiAnagrafici or Anagrafica
                    ' wrapper: IdFiscaleIVA comes first, then Denominazione, or Nome and Cognome,
                    ' directly. Here both the nation and the VAT number are required.
                    XTW.WriteStartElement("RappresentanteFiscale")
                    '

                    XTW.WriteStartElement("IdFiscaleIVA")

                    XTW.WriteStartElement("IdPaese")
                    If ObjIntestatario.RappresentanteFiscale.Nazione > 0 Then
                        If HashNazioni.ContainsKey(Trim(CStr(ObjIntestatario.RappresentanteFiscale.Nazione))) Then
                            ObjNazione = HashNazioni.Item(Trim(CStr(ObjIntestatario.RappresentanteFiscale.Nazione)))
                        Else
                            ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjIntestatario.RappresentanteFiscale.Nazione))))
                            If Not ObjNazione.Codice > 0 Then
                                Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjIntestatario.RappresentanteFiscale.Nazione)))
                            End If
                            HashNazioni.Add(Trim(CStr(ObjIntestatario.RappresentanteFiscale.Nazione)), ObjNazione)
                        End If
                        XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_nazionerappf_intestatario_rappfiscale"
                        ParametroErrore = ObjIntestatario.Codice
                        CodiceSpecificoErrore = ObjIntestatario.RappresentanteFiscale.Chiave
                        Throw New Exception(Errore)
                    End If
                    XTW.WriteEndElement()
                    XTW.WriteStartElement("IdCodice")
                    If Trim(ObjIntestatario.RappresentanteFiscale.PartitaIva) <> "" Then
                        ' Here no nation gets "IT" handling of its own: the prefix of the
                        ' representative's nation, looked up just above, is removed for every
                        ' nation.
                        XTW.WriteRaw(Utility.ValidateString(ObjIntestatario.RappresentanteFiscale.PartitaIva.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                    Else
                        Errore &= "er_idcodice_rappfiscale"
                        ParametroErrore = ObjIntestatario.Codice
                        CodiceSpecificoErrore = ObjIntestatario.RappresentanteFiscale.Chiave
                        Throw New Exception(Errore)
                    End If

                    XTW.WriteEndElement()
                    XTW.WriteEndElement()

                    ' Any Persona other than "P", including a blank one, needs Denominazione; "P"
                    ' needs both Nome and Cognome.
                    If Trim(ObjIntestatario.RappresentanteFiscale.Persona) <> "P" Then
                        If Trim(ObjIntestatario.RappresentanteFiscale.Denominazione) <> "" Then
                            XTW.WriteStartElement("Denominazione")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.RappresentanteFiscale.Denominazione), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_denominazione_rappresentantefiscale"
                            ParametroErrore = ObjIntestatario.Codice
                            CodiceSpecificoErrore = ObjIntestatario.RappresentanteFiscale.Chiave
                            Throw New Exception(Errore)
                        End If
                    Else
                        If Trim(ObjIntestatario.RappresentanteFiscale.Nome) <> "" Then
                            XTW.WriteStartElement("Nome")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.RappresentanteFiscale.Nome), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_nome_rappresentantefiscale"
                            ParametroErrore = ObjIntestatario.Codice
                            CodiceSpecificoErrore = ObjIntestatario.RappresentanteFiscale.Chiave
                            Throw New Exception(Errore)
                        End If

                        If Trim(ObjIntestatario.RappresentanteFiscale.Cognome) <> "" Then
                            XTW.WriteStartElement("Cognome")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.RappresentanteFiscale.Cognome), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_cognome_rappresentantefiscale"
                            ParametroErrore = ObjIntestatario.Codice
                            CodiceSpecificoErrore = ObjIntestatario.RappresentanteFiscale.Chiave
                            Throw New Exception(Errore)
                        End If
                    End If

                    ' This closes the customer's RappresentanteFiscale.
                    XTW.WriteEndElement()
                End If

                ' This closes CessionarioCommittente; the intermediary block or SoggettoEmittente
                ' alone follows inside the header.
                XTW.WriteEndElement()

                'intermediario
                ObjIntermediario = objFunzioniAnagrafiche.recuperaIntermediario(DBdataFatt, Login.Azienda)
                ' A configured intermediary (Codice not Nothing) is written as
                ' TerzoIntermediarioOSoggettoEmittente, followed by SoggettoEmittente "TZ".
                ' Without one, only SoggettoEmittente "CC" is written. In both cases
                ' SoggettoEmittente closes the header.
                If ObjIntermediario.Codice IsNot Nothing Then
                    XTW.WriteStartElement("TerzoIntermediarioOSoggettoEmittente")

                    XTW.WriteStartElement("DatiAnagrafici")
                    If Trim(ObjIntermediario.PartitaIVA) <> "" Then
                        XTW.WriteStartElement("IdFiscaleIVA")

                        XTW.WriteStartElement("IdPaese")
                        If ObjIntermediario.Nazione > 0 Then
                            If HashNazioni.ContainsKey(Trim(CStr(ObjIntermediario.Nazione))) Then
                                ObjNazione = HashNazioni.Item(Trim(CStr(ObjIntermediario.Nazione)))
                            Else
                                ObjNazione = objFunzioniAnagrafiche.RecuperaNazione(DBdataRead, CInt(Trim(CStr(ObjIntermediario.Nazione))))
                                If Not ObjNazione.Codice > 0 Then
                                    Throw New Exception("Er_RecuperaNazione_" & Trim(CStr(ObjIntermediario.Nazione)))
                                End If
                                HashNazioni.Add(Trim(CStr(ObjIntermediario.Nazione)), ObjNazione)
                            End If
                            XTW.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, CType(20, TelnoVan.TelnoVan.MatchType)))
                        Else
                            Errore &= "er_nazione_intermediario"
                            CodiceSpecificoErrore = ObjIntermediario.Codice
                            Throw New Exception(Errore)
                        End If
                        XTW.WriteEndElement()
                        XTW.WriteStartElement("IdCodice")
                        If Trim(ObjIntermediario.PartitaIVA) <> "" Then
                            ' Nation 82 removes every "IT"; other nations remove the prefix of the
                            ' intermediary nation looked up for IdPaese.
                            If ObjIntermediario.Nazione = 82 Then
                                XTW.WriteRaw(Utility.ValidateString(ObjIntermediario.PartitaIVA.Replace("IT", "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                            Else
                                XTW.WriteRaw(Utility.ValidateString(ObjIntermediario.PartitaIVA.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                            End If
                        Else
                            Errore &= "er_idcodice_intermediario_piva"
                            CodiceSpecificoErrore = ObjIntermediario.Codice
                            Throw New Exception(Errore)
                        End If

                        XTW.WriteEndElement()
                        XTW.WriteEndElement()
                    End If

                    ' As with the representatives, a codice fiscale is written only when there is
                    ' no VAT number.
                    If Trim(ObjIntermediario.PartitaIVA) = "" AndAlso Trim(ObjIntermediario.CodiceFiscale) <> "" Then
                        XTW.WriteStartElement("CodiceFiscale")
                        XTW.WriteRaw(Utility.ValidateString(ObjIntermediario.CodiceFiscale.ToUpper, CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If

                    XTW.WriteStartElement("Anagrafica")

                    If Trim(ObjIntermediario.Persona) <> "P" Then
                        If Trim(ObjIntermediario.RagioneSociale) <> "" Then
                            XTW.WriteStartElement("Denominazione")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntermediario.RagioneSociale), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_denominazione_intermediario"
                            CodiceSpecificoErrore = ObjIntermediario.Codice
                            Throw New Exception(Errore)
                        End If
                    Else
                        If Trim(ObjIntermediario.Nome) <> "" Then
                            XTW.WriteStartElement("Nome")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntermediario.Nome), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_nome_intermediario"
                            CodiceSpecificoErrore = ObjIntermediario.Codice
                            Throw New Exception(Errore)
                        End If

                        If Trim(ObjIntermediario.Cognome) <> "" Then
                            XTW.WriteStartElement("Cognome")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntermediario.Cognome), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Else
                            Errore &= "er_cognome_intermediario"
                            CodiceSpecificoErrore = ObjIntermediario.Codice
                            Throw New Exception(Errore)
                        End If

                    End If

                    If Trim(ObjIntermediario.TitoloOno) <> "" Then
                        XTW.WriteStartElement("Titolo")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntermediario.TitoloOno), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If

                    If Trim(ObjIntermediario.CodEori) <> "" Then
                        XTW.WriteStartElement("CodEORI")
                        XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntermediario.CodEori), CType(20, TelnoVan.TelnoVan.MatchType)))
                        XTW.WriteEndElement()
                    End If

                    ' These three calls close Anagrafica, DatiAnagrafici and
                    ' TerzoIntermediarioOSoggettoEmittente.
                    XTW.WriteEndElement()

                    XTW.WriteEndElement()
                    XTW.WriteEndElement()

                    '
                    XTW.WriteStartElement("SoggettoEmittente")
                    ' "TZ" is written raw together with the intermediary block; the Else writes
                    ' "CC" instead.
                    XTW.WriteRaw("TZ")
                    XTW.WriteEndElement()
                Else
                    XTW.WriteStartElement("SoggettoEmittente")
                    XTW.WriteRaw("CC")
                    XTW.WriteEndElement()
                End If


                ' This closes FatturaElettronicaHeader. A single FatturaElettronicaBody follows,
                ' so one file holds one invoice.
                XTW.WriteEndElement()

                'FatturaElettronicaBody
                XTW.WriteStartElement("FatturaElettronicaBody")
                '
                'DatiGenerali
                '
                'DatiGeneraliDocumento
                If Trim(ObjCausaleVen.TipoDocTrasm) = "" Then
                    Errore &= "er_doctipotrasm_causale"
                    ParametroErrore = ObjCausaleVen.Codice

                    Throw New Exception(Errore)
                End If

                ' TD28 is accepted only for the iaservizi customer nation; any other configured
                ' TipoDocTrasm is written as it is.
                If Trim(ObjCausaleVen.TipoDocTrasm) = "TD28" AndAlso Not iaservizi Then
                    Errore &= "er_doctipotrasm_TD28_sanmarino"
                    ParametroErrore = ObjIntestatario.Codice

                    Throw New Exception(Errore)
                End If

                ' DatiGeneraliDocumento elements are written in schema sequence: TipoDocumento,
                ' Divisa, Data, Numero, DatiRitenuta, DatiBollo, ScontoMaggiorazione,
                ' ImportoTotaleDocumento, Causale. Moving a block changes that order. Both checks
                ' above run before DatiGenerali is opened.
                XTW.WriteStartElement("DatiGenerali")
                XTW.WriteStartElement("DatiGeneraliDocumento")

                XTW.WriteStartElement("TipoDocumento")
                XTW.WriteRaw(Utility.ValidateString(Trim(ObjCausaleVen.TipoDocTrasm), CType(20, TelnoVan.TelnoVan.MatchType)))
                XTW.WriteEndElement()

                XTW.WriteStartElement("Divisa")
                ' Divisa is the company currency; the total below converts taxes and discount with
                ' Cambio.
                XTW.WriteRaw(Utility.ValidateString(Trim(Login.ValutaAzienda), CType(20, TelnoVan.TelnoVan.MatchType)))
                XTW.WriteEndElement()

                XTW.WriteStartElement("Data")
                ' DataFattura is stored as yyyyMMdd. ParseExact throws on anything else, which
                ' ends in the Catch and, with Errore still empty, as OnError.
                XTW.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(TestataFatt.DataFattura), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CType(20, TelnoVan.TelnoVan.MatchType)))
                XTW.WriteEndElement()

                XTW.WriteStartElement("Numero")

                ' NumeroFattura is written trimmed and validated; it is the same value that
                ' several error paths put in ParametroErrore.
                XTW.WriteRaw(Utility.ValidateString(Trim(TestataFatt.NumeroFattura), CType(20, TelnoVan.TelnoVan.MatchType)))

                XTW.WriteEndElement()

                ' DatiRitenuta appears only when a withholding code was found in the rows and its
                ' record was read. The amount is the header total, not a sum over rows.
                If Trim(ObjRitenuta.Codice) <> "" Then
                    XTW.WriteStartElement("DatiRitenuta")

                    XTW.WriteStartElement("TipoRitenuta")
                    ' Legal-person customers ("G") get RT02; everyone else gets RT01.
                    If ObjIntestatario.Persona.Trim = "G" Then
                        XTW.WriteRaw("RT02")
                    Else
                        XTW.WriteRaw("RT01")
                    End If
                    XTW.WriteEndElement()

                    XTW.WriteStartElement("ImportoRitenuta")
                    ' Amounts are rounded to 2 decimals away from zero and written with a dot,
                    ' replacing the comma that CStr may produce under the current culture.
                    XTW.WriteRaw((CStr(Math.Round(TestataFatt.TotRitenuta, 2, MidpointRounding.AwayFromZero))).Replace(",", "."))
                    XTW.WriteEndElement()

                    XTW.WriteStartElement("AliquotaRitenuta")
                    ' The rate comes from the withholding record, not from the rows, and is
                    ' rounded like the amounts.
                    XTW.WriteRaw((CStr(Math.Round(ObjRitenuta.Percentuale, 2, MidpointRounding.AwayFromZero))).Replace(",", "."))
                    XTW.WriteEndElement()

                    ' The payment reason is required. "M2" becomes "M" and "ZO" becomes "Z"
                    ' wherever they occur in it.
                    If Trim(ObjRitenuta.CausalePag) = "" Then
                        Errore &= "er_CausalePag_RitAcconto"
                        ParametroErrore = ObjRitenuta.Codice
                        Throw New Exception(Errore)
                    End If

                    XTW.WriteStartElement("CausalePagamento")
                    XTW.WriteRaw(Utility.ValidateString(Trim(ObjRitenuta.CausalePag).Replace("M2", "M").Replace("ZO", "Z"), CType(20, TelnoVan.TelnoVan.MatchType)))
                    XTW.WriteEndElement()

                    XTW.WriteEndElement()
                End If

                ' A virtual stamp writes "SI" with the header's stamp amount; without it,
                ' DatiBollo is left out.
                If TestataFatt.BolloVirtuale Then
                    XTW.WriteStartElement("DatiBollo")

                    XTW.WriteStartElement("BolloVirtuale")
                    XTW.WriteRaw("SI")
                    XTW.WriteEndElement()

                    XTW.WriteStartElement("ImportoBollo")
                    XTW.WriteRaw((CStr(Math.Round(TestataFatt.ImportoBollo, 2, MidpointRounding.AwayFromZero))).Replace(",", "."))
                    XTW.WriteEndElement()

                    XTW.WriteEndElement()
                End If

                ' A payment discount on the total is written as ScontoMaggiorazione with its
                ' percentage: SC when vaScontoPag is positive, MG otherwise. Its amount is
                ' subtracted in ImportoTotaleDocumento only when the discount is not on the total,
                ' so a discount is never both listed here and deducted there.
                If TestataFatt.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.totale AndAlso TestataFatt.ScontoPagamento > 0 Then

                    XTW.WriteStartElement("ScontoMaggiorazione")
                    XTW.WriteStartElement("Tipo")
                    ' Example: vaScontoPag 4.5 gives Tipo "SC", while vaScontoPag 0 gives "MG" for
                    ' the same percentage.
                    If TestataFatt.vaScontoPag > 0 Then
                        XTW.WriteRaw("SC")
                    Else
                        XTW.WriteRaw("MG")
                    End If

                    XTW.WriteEndElement()
                    XTW.WriteStartElement("Percentuale")
                    XTW.WriteRaw((CStr(Math.Round(TestataFatt.ScontoPagamento, 2, MidpointRounding.AwayFromZero))).Replace(",", "."))
                    XTW.WriteEndElement()
                    XTW.WriteEndElement()
                End If

                XTW.WriteStartElement("ImportoTotaleDocumento")
                ' Total = TotaleValAzienda + TotaleImposte / Cambio (rounded to 6 places), minus
                ' vaScontoPag / Cambio (rounded to 6 places) when the payment discount is not on
                ' the total, then rounded to 2. Example: 100 + 22 / 1.25 = 117.6, minus 5 / 1.25 =
                ' 4, gives 113.6. Cambio is positive here because of the check on the header
                ' above.
                Dim totdoc As Decimal = TestataFatt.TotaleValAzienda
                totdoc += Math.Round(TestataFatt.TotaleImposte / TestataFatt.Cambio, 6, MidpointRounding.AwayFromZero)
                If TestataFatt.tipoScontoPag <> FunzioniModalitaPagamento.tipoScontoPag.totale Then
                    totdoc -= Math.Round(TestataFatt.vaScontoPag / TestataFatt.Cambio, 6, MidpointRounding.AwayFromZero)
                End If
                ' Only this final step rounds to 2 places; the two conversions above keep 6.
                XTW.WriteRaw((CStr(Math.Round(totdoc, 2, MidpointRounding.AwayFromZero))).Replace(",", "."))

                XTW.WriteEndElement()

                ' The document reason is looked up first in its customer-specific e-invoice form,
                ' then in the general table. If neither exists, generation stops.
                If Trim(TestataFatt.MotivazioneDoc) <> "" Then
                    Dim Motivazione As New FunzioniAnagrafiche.Motivazione
                    ' The customer-specific form is read through DBdataRead with the customer
                    ' code. When its Codice is blank the general record is read instead, and a
                    ' missing general record throws without setting Errore.
                    Motivazione = objFunzioniAnagrafiche.RecuperaMotivazionePerFattEle(DBdataRead, Trim(TestataFatt.MotivazioneDoc), ObjIntestatario.Codice)

                    If Trim(Motivazione.Codice) = "" Then
                        Motivazione = objFunzioniAnagrafiche.RecuperaMotivazione(DBdataRead, Trim(TestataFatt.MotivazioneDoc))
                        If Trim(Motivazione.Codice) = "" Then
                            Throw New Exception("er_RecuperaMotivazione_" & Trim(TestataFatt.MotivazioneDoc))
                        End If
                    End If

                    ' The description is validated before the length check, so the 200 limit
                    ' applies to the validated text.
                    Motivazione.Descrizione = Utility.ValidateString(Trim(Motivazione.Descrizione), CType(20, TelnoVan.TelnoVan.MatchType))

                    ' Causale holds at most 200 characters, so longer text is spread over several
                    ' Causale elements. Words first pass through AddSpaces with a limit of 199, or
                    ' 200 when the text has no space. They are then packed greedily: a word joins
                    ' the current piece while the joined length stays at or under 200; otherwise
                    ' the piece is written and the word starts the next one. Example: words of 150
                    ' and 100 characters give two Causale elements. The same packing is repeated
                    ' below for the sales reason, the configured code and the header reference.
                    If Trim(Motivazione.Descrizione).Length <= 200 Then
                        XTW.WriteStartElement("Causale")
                        XTW.WriteRaw(Trim(Motivazione.Descrizione))
                        XTW.WriteEndElement()

                    ElseIf Trim(Motivazione.Descrizione).Length > 200 Then
                        Dim descnewsplit As String = ""
                        Dim cSplit As Integer = 0
                        If Trim(Motivazione.Descrizione).IndexOf(" ") = -1 Then
                            Motivazione.Descrizione = AddSpaces(Trim(Motivazione.Descrizione), 0, 200)
                        Else
                            Dim descnew As String = ""
                            For Each desc As String In Trim(Motivazione.Descrizione).Split(" "c)
                                descnew &= AddSpaces(desc, 0, 199) & " "
                            Next
                            Motivazione.Descrizione = descnew
                        End If

                        For Each desc As String In Trim(Motivazione.Descrizione).Split(" "c)
                            If Trim(descnewsplit) = "" AndAlso desc.Length <= 200 Then
                                descnewsplit = desc
                            Else
                                cSplit = Trim(Motivazione.Descrizione).IndexOf(descnewsplit) + 1 + (descnewsplit & " " & desc).Length
                                If (descnewsplit & " " & desc).Length <= 200 Then
                                    descnewsplit &= " " & desc
                                ElseIf ((descnewsplit & " " & desc).Length > 200) OrElse ((cSplit < Trim(Motivazione.Descrizione).Length) = False) Then

                                    XTW.WriteStartElement("Causale")
                                    XTW.WriteRaw(descnewsplit.Trim())
                                    XTW.WriteEndElement()
                                    descnewsplit = desc
                                End If
                            End If
                        Next

                        ' The piece still being built after the last word becomes a final Causale,
                        ' so the end of the text is not lost.
                        If Trim(descnewsplit) <> "" Then
                            XTW.WriteStartElement("Causale")
                            XTW.WriteRaw(Trim(descnewsplit))
                            XTW.WriteEndElement()
                        End If
                    End If
                End If

                ' The second Causale source is the sales reason's e-invoice description, split the
                ' same way.
                If Trim(ObjCausaleVen.DescrizioneFattEle) <> "" Then
                    ' As for the motivation, the text is validated first, and the 200-character
                    ' test applies to the validated text.
                    ObjCausaleVen.DescrizioneFattEle = Utility.ValidateString(Trim(ObjCausaleVen.DescrizioneFattEle), CType(20, TelnoVan.TelnoVan.MatchType))
                    If Trim(ObjCausaleVen.DescrizioneFattEle).Length <= 200 Then
                        XTW.WriteStartElement("Causale")
                        XTW.WriteRaw(Trim(ObjCausaleVen.DescrizioneFattEle))
                        XTW.WriteEndElement()

                    ElseIf Trim(ObjCausaleVen.DescrizioneFattEle).Length > 200 Then
                        Dim descnewsplit As String = ""
                        Dim cSplit As Integer = 0
                        If Trim(ObjCausaleVen.DescrizioneFattEle).IndexOf(" ") = -1 Then
                            ObjCausaleVen.DescrizioneFattEle = AddSpaces(Trim(ObjCausaleVen.DescrizioneFattEle), 0, 200)
                        Else
                            Dim descnew As String = ""
                            For Each desc As String In Trim(ObjCausaleVen.DescrizioneFattEle).Split(" "c)
                                descnew &= AddSpaces(desc, 0, 199) & " "
                            Next
                            ObjCausaleVen.DescrizioneFattEle = descnew
                        End If

                        For Each desc As String In Trim(ObjCausaleVen.DescrizioneFattEle).Split(" "c)
                            If Trim(descnewsplit) = "" AndAlso desc.Length <= 200 Then
                                descnewsplit = desc
                            Else
                                cSplit = Trim(ObjCausaleVen.DescrizioneFattEle).IndexOf(descnewsplit) + 1 + (descnewsplit & " " & desc).Length
                                If (descnewsplit & " " & desc).Length <= 200 Then
                                    descnewsplit &= " " & desc
                                ElseIf ((descnewsplit & " " & desc).Length > 200) OrElse ((cSplit < Trim(ObjCausaleVen.DescrizioneFattEle).Length) = False) Then

                                    XTW.WriteStartElement("Causale")
                                    XTW.WriteRaw(descnewsplit.Trim())
                                    XTW.WriteEndElement()
                                    descnewsplit = desc
                                End If
                            End If
                        Next

                        If Trim(descnewsplit) <> "" Then
                            XTW.WriteStartElement("Causale")
                            XTW.WriteRaw(Trim(descnewsplit))
                            XTW.WriteEndElement()
                        End If

                    End If
                End If

                ' The third source is a code chosen by ValoreInCausale, optionally prefixed by
                ' PrefissoInCausale and a space. Nothing is written when no code is found, even if
                ' a prefix is configured.
                If ObjConfigFattEle.ValoreInCausale <> 0 Then

                    ' incausale starts with the prefix and a space when one is configured, and the
                    ' chosen code is appended to it.
                    Dim incausale As String = ""
                    If Trim(ObjConfigFattEle.PrefissoInCausale) <> "" Then
                        incausale = Trim(ObjConfigFattEle.PrefissoInCausale) & " "
                    End If

                    Dim InseritaInCausale As Boolean = False
                    Select Case ObjConfigFattEle.ValoreInCausale

                        Case FunzioniPegasoWeb.TipoInCausale.Regione
                            ' Indirizzi.Item(0) exists here because the Sede block stops
                            ' generation for a customer without addresses. For an address in
                            ' nation 82, the province is mapped to a region code and then to the
                            ' region description. Any blank step leaves the Causale out.
                            Dim NewIndirizzoAzienda As FunzioniElementi.AnagraficaIndirizzo = DirectCast(ObjIntestatario.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                            If NewIndirizzoAzienda.Codice > 0 AndAlso NewIndirizzoAzienda.Nazione = 82 Then
                                ' The province code is looked up in an_province for its
                                ' CODICEREGIONE, which is then looked up as CODICE in an_regioni
                                ' for DESCRIZIONE. The & "" turns a Nothing result into empty
                                ' text.
                                Dim codProvincia As String = CStr(Utility.GetCodeValue(DBdataRead, "an_province", Trim(NewIndirizzoAzienda.Provincia), "CODICE", "CODICEREGIONE", False, Nothing, "", -1) & "")
                                If Trim(codProvincia) <> "" Then
                                    Dim Regione As String = CStr(Utility.GetCodeValue(DBdataRead, "an_regioni", Trim(codProvincia), "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                                    If Trim(Regione) <> "" Then
                                        incausale &= Trim(Regione)
                                        InseritaInCausale = True
                                    End If
                                End If
                            End If
                        Case FunzioniPegasoWeb.TipoInCausale.Nad, FunzioniPegasoWeb.TipoInCausale.Edi
                            ' For NAD and EDI, the first destination with a code wins. The
                            ' customer's own code is tried only when there is at least one
                            ' destination and none of them had a code.
                            If listDest.Count > 0 Then
                                For Each anagrD As FunzioniElementi.AnagraficaElementi In listDest
                                    ' Only destinations with flow parameters, that is a positive
                                    ' ParametriFlussi.Codice, take part.
                                    If anagrD.ParametriFlussi.Codice > 0 Then
                                        Select Case ObjConfigFattEle.ValoreInCausale
                                            Case FunzioniPegasoWeb.TipoInCausale.Nad
                                                If Trim(anagrD.ParametriFlussi.CodNad) <> "" Then
                                                    incausale &= Trim(anagrD.ParametriFlussi.CodNad)
                                                    InseritaInCausale = True
                                                    Exit For
                                                End If
                                            Case FunzioniPegasoWeb.TipoInCausale.Edi
                                                If Trim(anagrD.ParametriFlussi.CodEdi) <> "" Then
                                                    incausale &= Trim(anagrD.ParametriFlussi.CodEdi)
                                                    InseritaInCausale = True
                                                    Exit For
                                                End If
                                        End Select
                                    End If
                                Next

                                If InseritaInCausale = False AndAlso ObjIntestatario.ParametriFlussi.Codice > 0 Then
                                    Select Case ObjConfigFattEle.ValoreInCausale
                                        Case FunzioniPegasoWeb.TipoInCausale.Nad
                                            If Trim(ObjIntestatario.ParametriFlussi.CodNad) <> "" Then
                                                incausale &= Trim(ObjIntestatario.ParametriFlussi.CodNad)
                                                InseritaInCausale = True
                                            End If
                                        Case FunzioniPegasoWeb.TipoInCausale.Edi
                                            If Trim(ObjIntestatario.ParametriFlussi.CodEdi) <> "" Then
                                                incausale &= Trim(ObjIntestatario.ParametriFlussi.CodEdi)
                                                InseritaInCausale = True
                                            End If
                                    End Select
                                End If
                            End If

                        Case FunzioniPegasoWeb.TipoInCausale.ContattoSpedizione
                            ' This uses the shipping contact found above; without one, nothing is
                            ' added.
                            If ObjContattoSped.Codice > 0 AndAlso Trim(ObjContattoSped.Descrizione) <> "" Then
                                incausale &= Trim(ObjContattoSped.Descrizione)
                                InseritaInCausale = True
                            End If
                        Case FunzioniPegasoWeb.TipoInCausale.CodiceGLN
                            ' GLN and shop code prefer the shipping address and fall back to the
                            ' billing address.
                            If ObjIndirizzoClieDest.Codice > 0 AndAlso Trim(ObjIndirizzoClieDest.CodiceGLN) <> "" Then
                                incausale &= Trim(ObjIndirizzoClieDest.CodiceGLN)
                                InseritaInCausale = True
                            ElseIf ObjIndirizzoClieFatt.Codice > 0 AndAlso Trim(ObjIndirizzoClieFatt.CodiceGLN) <> "" Then
                                incausale &= Trim(ObjIndirizzoClieFatt.CodiceGLN)
                                InseritaInCausale = True
                            End If
                        Case FunzioniPegasoWeb.TipoInCausale.CodiceNegozio
                            If ObjIndirizzoClieDest.Codice > 0 AndAlso Trim(ObjIndirizzoClieDest.CodiceNegozio) <> "" Then
                                incausale &= Trim(ObjIndirizzoClieDest.CodiceNegozio)
                                InseritaInCausale = True
                            ElseIf ObjIndirizzoClieFatt.Codice > 0 AndAlso Trim(ObjIndirizzoClieFatt.CodiceNegozio) <> "" Then
                                incausale &= Trim(ObjIndirizzoClieFatt.CodiceNegozio)
                                InseritaInCausale = True
                            End If
                    End Select

                    If InseritaInCausale Then
                        ' The code is validated after the prefix is added, and the 200-character
                        ' split below works on the validated text.
                        incausale = Utility.ValidateString(Trim(incausale), CType(20, TelnoVan.TelnoVan.MatchType))
                        If Trim(incausale).Length <= 200 Then
                            XTW.WriteStartElement("Causale")
                            XTW.WriteRaw(Trim(incausale))
                            XTW.WriteEndElement()

                        ElseIf Trim(incausale).Length > 200 Then
                            Dim descnewsplit As String = ""
                            Dim cSplit As Integer = 0
                            If Trim(incausale).IndexOf(" ") = -1 Then
                                incausale = AddSpaces(Trim(incausale), 0, 200)
                            Else
                                Dim descnew As String = ""
                                For Each desc As String In Trim(incausale).Split(" "c)
                                    descnew &= AddSpaces(desc, 0, 199) & " "
                                Next
                                incausale = descnew
                            End If

                            For Each desc As String In Trim(incausale).Split(" "c)
                                If Trim(descnewsplit) = "" AndAlso desc.Length <= 200 Then
                                    descnewsplit = desc
                                Else
                                    cSplit = Trim(incausale).IndexOf(descnewsplit) + 1 + (descnewsplit & " " & desc).Length
                                    If (descnewsplit & " " & desc).Length <= 200 Then
                                        descnewsplit &= " " & desc
                                    ElseIf ((descnewsplit & " " & desc).Length > 200) OrElse ((cSplit < Trim(incausale).Length) = False) Then

                                        XTW.WriteStartElement("Causale")
                                        XTW.WriteRaw(descnewsplit.Trim())
                                        XTW.WriteEndElement()
                                        descnewsplit = desc
                                    End If
                                End If
                            Next

                            If Trim(descnewsplit) <> "" Then
                                XTW.WriteStartElement("Causale")
                                XTW.WriteRaw(Trim(descnewsplit))
                                XTW.WriteEndElement()
                            End If
                        End If

                    End If

                End If

                ' The fourth source is the header reference, used only when the configuration
                ' places it in Causale.
                If ObjConfigFattEle.TipoRifFattEle = FunzioniPegasoWeb.TipoRifFattEle.Causale AndAlso Trim(TestataFatt.RifFattEle) <> "" Then
                    ' Example: prefix "Rif." and reference "ABC 12" give "Rif. ABC 12".
                    Dim RifFattEle As String = ""
                    If Trim(ObjConfigFattEle.PrefissoRifFattEle) <> "" Then
                        RifFattEle = Trim(ObjConfigFattEle.PrefissoRifFattEle) & " "
                    End If
                    RifFattEle &= Trim(TestataFatt.RifFattEle)
                    RifFattEle = Utility.ValidateString(Trim(RifFattEle), CType(20, TelnoVan.TelnoVan.MatchType))

                    If Trim(RifFattEle).Length <= 200 Then
                        XTW.WriteStartElement("Causale")
                        XTW.WriteRaw(Trim(RifFattEle))
                        XTW.WriteEndElement()

                    ElseIf Trim(RifFattEle).Length > 200 Then
                        Dim descnewsplit As String = ""
                        Dim cSplit As Integer = 0
                        If Trim(RifFattEle).IndexOf(" ") = -1 Then
                            RifFattEle = AddSpaces(Trim(RifFattEle), 0, 200)
                        Else
                            Dim descnew As String = ""
                            For Each desc As String In Trim(RifFattEle).Split(" "c)
                                descnew &= AddSpaces(desc, 0, 199) & " "
                            Next
                            RifFattEle = descnew
                        End If

                        For Each desc As String In Trim(RifFattEle).Split(" "c)
                            If Trim(descnewsplit) = "" AndAlso desc.Length <= 200 Then
                                descnewsplit = desc
                            Else
                                cSplit = Trim(RifFattEle).IndexOf(descnewsplit) + 1 + (descnewsplit & " " & desc).Length
                                If (descnewsplit & " " & desc).Length <= 200 Then
                                    descnewsplit &= " " & desc
                                ElseIf ((descnewsplit & " " & desc).Length > 200) OrElse ((cSplit < Trim(RifFattEle).Length) = False) Then

                                    XTW.WriteStartElement("Causale")
                                    XTW.WriteRaw(descnewsplit.Trim())
                                    XTW.WriteEndElement()
                                    descnewsplit = desc
                                End If
                            End If
                        Next

                        If Trim(descnewsplit) <> "" Then
                            XTW.WriteStartElement("Causale")
                            XTW.WriteRaw(Trim(descnewsplit))
                            XTW.WriteEndElement()
                        End If
                    End If

                End If


                ' This closes DatiGeneraliDocumento. The order, contract, linked-invoice and DDT
                ' blocks that follow are its siblings inside DatiGenerali.
                XTW.WriteEndElement()

                ' Three collections gather line references. hashRigheIvaWithDescrizione holds
                ' sales orders (number~date), hashRigheIvaWithDescrizioneRif2204 holds row
                ' reference texts (text~date) and HashDDT holds delivery notes (number~date). Each
                ' value is a list of line numbers joined with "-", for example "1-3-4", and each
                ' number is later written as its own RiferimentoNumeroLinea. The two
                ' OrderedDictionary collections keep the order of first use, so their blocks come
                ' out in that order.
                HashDDT = New Dictionary(Of String, String)
                hashRigheIvaWithDescrizioneRif2204 = New Specialized.OrderedDictionary
                hashRigheIvaWithDescrizione = New Specialized.OrderedDictionary
                Dim contfatt As Integer
                Dim NumDDTcurr As Integer = 0

                ' With grouping, every original row is compared with every grouped row. contfatt
                ' counts positions in the grouped list and restarts at 1 for each original row.
                ' Each grouped row that ProdottoUgualeAlPrecedente pairs with the original row
                ' adds its position to that row's order, DDT and reference keys. As a result,
                ' several original rows merged into one grouped row all point to that grouped
                ' row's number.
                If TestataFatt.RaggruppaRighe = RaggrupaRighe.Raggruppa Then
                    For Each riga As RigaFattura In RigheFatt

                        contfatt = 1

                        For Each riga2 As RigaFattura In AllRigheFatt

                            ' The grouped row is passed first and the original row second. Only
                            ' pairs that it accepts record a line number.
                            If ProdottoUgualeAlPrecedente(riga2, riga) Then
                                ' *IAS* references carry tokens at fixed positions. The order
                                ' number is six characters starting 7 after "Order:", and the DDT
                                ' number is six characters starting 5 after "DDT:". Their dates
                                ' are ten characters taken 11 after "Data Order:" or 10 after
                                ' "Data DDT:". "000000" means no number. A reference too short for
                                ' these positions makes Substring throw, and generation stops.
                                If riga.Riferimenti.Trim().StartsWith("*IAS*") Then
                                    Dim startiss As Integer = 0
                                    'DA NON SOMMARE AL RIFERIMENTO RIGA
                                    If riga.Riferimenti.IndexOf("Order:") <> -1 AndAlso riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("Order:") + 7, 6) <> "000000" Then

                                        Dim NumOrdiniciAz As String = riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("Order:") + 7, 6)
                                        Dim newnumordcurr As Integer = 0
                                        Dim NewData As String = ""
                                        If riga.Riferimenti.IndexOf("Data Order:") <> -1 Then
                                            ' The date is taken as ten characters exactly as
                                            ' stored in the reference, without parsing, and is
                                            ' later written as Data in that form.
                                            NewData = riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("Data Order:") + 11, 10)
                                        End If
                                        ' Example: the six characters "001234" parse to 1234, so
                                        ' the key becomes "1234~" followed by the date text.
                                        ' Leading zeros are not kept, and "000000" was already
                                        ' excluded above.
                                        If Integer.TryParse(NumOrdiniciAz, newnumordcurr) AndAlso newnumordcurr <> 0 Then
                                            If hashRigheIvaWithDescrizione.Contains(newnumordcurr & CarattereSeparatore & NewData) Then
                                                hashRigheIvaWithDescrizione(newnumordcurr & CarattereSeparatore & NewData) &= "-" & contfatt
                                            Else
                                                hashRigheIvaWithDescrizione.Add(newnumordcurr & CarattereSeparatore & NewData, contfatt)
                                            End If
                                            If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga2.Omaggio Then
                                                hashRigheIvaWithDescrizione(newnumordcurr & CarattereSeparatore & NewData) &= "-" & contfatt + 1
                                            End If
                                        End If
                                        startiss = 1
                                    End If

                                    If riga.Riferimenti.IndexOf("DDT:") <> -1 AndAlso riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("DDT:") + 5, 6) <> "000000" Then
                                        Dim NumOrdiniciAz As String = riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("DDT:") + 5, 6)
                                        Dim newnumordcurr As Integer = 0
                                        Dim NewData As String = ""
                                        If riga.Riferimenti.IndexOf("Data DDT:") <> -1 Then
                                            NewData = riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("Data DDT:") + 10, 10)
                                        End If
                                        If Integer.TryParse(NumOrdiniciAz, newnumordcurr) AndAlso newnumordcurr <> 0 Then
                                            If HashDDT.ContainsKey(newnumordcurr & CarattereSeparatore & NewData) Then
                                                HashDDT(newnumordcurr & CarattereSeparatore & NewData) &= "-" & contfatt
                                            Else
                                                HashDDT.Add(newnumordcurr & CarattereSeparatore & NewData, CStr(contfatt))
                                            End If
                                            If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga2.Omaggio Then
                                                HashDDT(newnumordcurr & CarattereSeparatore & NewData) &= "-" & contfatt + 1
                                            End If
                                        End If

                                        If startiss = 1 Then
                                            startiss = 2
                                        Else
                                            startiss = 3
                                        End If
                                    End If


                                    ' startiss records which tokens were found: 0 none, 1 order
                                    ' only, 2 order and DDT, 3 DDT only. It selects how many
                                    ' leading characters are removed before the rest is keyed as
                                    ' reference text together with the row's reference date.
                                    If riga.Riferimenti <> "" Then
                                        riga.Riferimenti = riga.Riferimenti.Replace("*IAS*", "")
                                        Dim Rif As String = ""
                                        Select Case startiss
                                            Case 0
                                                Rif = riga.Riferimenti
                                            Case 1
                                                Rif = riga.Riferimenti.Remove(0, 36)
                                            Case 2
                                                Rif = riga.Riferimenti.Remove(0, 69)
                                            Case 3
                                                Rif = riga.Riferimenti.Remove(0, 33)
                                        End Select

                                        Dim DataRif As String = ""
                                        ' The reference date is converted only when Utility.IsDate
                                        ' accepts it. Otherwise the key has an empty date part and
                                        ' no Data is written for it.
                                        If Utility.IsDate(CStr(riga.DataRiferimenti)) Then
                                            DataRif = Date.ParseExact(CStr(riga.DataRiferimenti), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")
                                        End If

                                        If hashRigheIvaWithDescrizioneRif2204.Contains(Rif & CarattereSeparatore & DataRif) Then
                                            hashRigheIvaWithDescrizioneRif2204(Rif & CarattereSeparatore & DataRif) &= "-" & contfatt
                                        Else
                                            hashRigheIvaWithDescrizioneRif2204.Add(Rif & CarattereSeparatore & DataRif, contfatt)
                                        End If
                                        If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga2.Omaggio Then
                                            hashRigheIvaWithDescrizioneRif2204(Rif & CarattereSeparatore & DataRif) &= "-" & contfatt + 1
                                        End If
                                    End If

                                Else  ' NUOVO STANDARD
                                    ' For standard rows, the DDT and order headers are read once
                                    ' per key through HashDDTVendita and HashOrdiniVendita. A
                                    ' header that cannot be read stops generation with its key in
                                    ' ParametroErrore. Their yyyyMMdd dates are rewritten as
                                    ' yyyy-MM-dd inside the key, and ParseExact throws on any
                                    ' other format.
                                    If riga.ChiaveDDT > 0 Then
                                        If HashDDTVendita.ContainsKey(riga.ChiaveDDT) Then
                                            ObjTestataDDT = HashDDTVendita.Item(riga.ChiaveDDT)
                                        Else
                                            ObjTestataDDT = objFunzioniDDTVendita.RecuperaTestataDDTVendita(DBdata, DBdataTran, riga.ChiaveDDT)
                                            If ObjTestataDDT.Chiave <= 0 Then
                                                Errore &= "er_RecuperaTestataDDTVendita"
                                                ParametroErrore = riga.ChiaveDDT
                                                Throw New Exception(Errore)
                                            End If
                                            HashDDTVendita.Add(riga.ChiaveDDT, ObjTestataDDT)
                                        End If

                                        ' Example: NumeroDDT 45 gives the key "45~" followed by
                                        ' the DDT date in yyyy-MM-dd form, so two DDTs with the
                                        ' same number but different dates get separate DatiDDT
                                        ' blocks.
                                        If HashDDT.ContainsKey(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) Then
                                            HashDDT(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt
                                        Else
                                            HashDDT.Add(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CStr(contfatt))
                                        End If

                                        If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga2.Omaggio Then
                                            HashDDT(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt + 1
                                        End If

                                        NumDDTcurr = riga.ChiaveDDT
                                    End If
                                    '
                                    If riga.ChiaveOrdine > 0 Then
                                        If HashOrdiniVendita.ContainsKey(riga.ChiaveOrdine) Then
                                            ObjTestataOrdine = HashOrdiniVendita.Item(riga.ChiaveOrdine)
                                        Else
                                            ObjTestataOrdine = objFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBdata, DBdataTran, riga.ChiaveOrdine)
                                            If ObjTestataOrdine.Chiave <= 0 Then
                                                Errore &= "er_RecuperaTestataOrdineVendita"
                                                ParametroErrore = riga.ChiaveOrdine
                                                Throw New Exception(Errore)
                                            End If
                                            HashOrdiniVendita.Add(riga.ChiaveOrdine, ObjTestataOrdine)
                                        End If

                                        ' Orders use the same key scheme, with NumeroOrdine and
                                        ' the order date.
                                        If hashRigheIvaWithDescrizione.Contains(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) Then
                                            hashRigheIvaWithDescrizione(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt
                                        Else
                                            hashRigheIvaWithDescrizione.Add(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), contfatt)
                                        End If

                                        If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga2.Omaggio Then
                                            hashRigheIvaWithDescrizione(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt + 1
                                        End If

                                    End If

                                    ' In the grouped loop, reference texts are keyed whole,
                                    ' trimmed, with no 20-character split; only the ungrouped loop
                                    ' below splits long texts.
                                    If riga.Riferimenti.Trim() <> "" Then
                                        Dim DataRef As String = ""

                                        If Utility.IsDate(CStr(riga.DataRiferimenti)) Then
                                            DataRef = Date.ParseExact(CStr(riga.DataRiferimenti), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")
                                        End If

                                        If hashRigheIvaWithDescrizioneRif2204.Contains(riga.Riferimenti.Trim() & CarattereSeparatore & DataRef) Then
                                            hashRigheIvaWithDescrizioneRif2204(riga.Riferimenti.Trim() & CarattereSeparatore & DataRef) &= "-" & contfatt
                                        Else
                                            hashRigheIvaWithDescrizioneRif2204.Add(riga.Riferimenti.Trim() & CarattereSeparatore & DataRef, contfatt)
                                        End If

                                        If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga2.Omaggio Then
                                            hashRigheIvaWithDescrizioneRif2204(riga.Riferimenti.Trim() & CarattereSeparatore & DataRef) &= "-" & contfatt + 1
                                        End If
                                    End If
                                End If
                            End If

                            ' contfatt moves on for every grouped row, whether it matched or not.
                            ' When NoStornoOmaggi is False, a gift row takes two numbers, which is
                            ' why contfatt + 1 is also recorded for such rows.
                            contfatt += 1
                            If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga2.Omaggio Then
                                contfatt += 1
                            End If

                        Next
                    Next

                Else  ' non raggruppa lato client
                    ' Without grouping, contfatt is the position of each row in AllRigheFatt,
                    ' advancing by two after a gift row when NoStornoOmaggi is False. Example:
                    ' rows normal, gift, normal get numbers 1, 2 (with 3 also recorded for the
                    ' gift) and 4.
                    contfatt = 1
                    ' Each row is visited once, and the references are read from the row itself.
                    For Each riga As RigaFattura In AllRigheFatt

                        If riga.Riferimenti.Trim().StartsWith("*IAS*") Then
                            Dim startiss As Integer = 0
                            'DA NON SOMMARE AL RIFERIMENTO RIGA
                            If riga.Riferimenti.IndexOf("Order:") <> -1 AndAlso riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("Order:") + 7, 6) <> "000000" Then

                                Dim NumOrdiniciAz As String = riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("Order:") + 7, 6)
                                Dim newnumordcurr As Integer = 0

                                ' In this branch the order key has no date part ("number~"), so no
                                ' Data element is written for it.
                                If Integer.TryParse(NumOrdiniciAz, newnumordcurr) AndAlso newnumordcurr <> 0 Then
                                    If hashRigheIvaWithDescrizione.Contains(CStr(newnumordcurr) & CarattereSeparatore) Then
                                        hashRigheIvaWithDescrizione(CStr(newnumordcurr) & CarattereSeparatore) &= "-" & contfatt
                                    Else
                                        hashRigheIvaWithDescrizione.Add(CStr(newnumordcurr) & CarattereSeparatore, contfatt)
                                    End If

                                    If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                        hashRigheIvaWithDescrizione(CStr(newnumordcurr) & CarattereSeparatore) &= "-" & contfatt + 1
                                    End If
                                End If
                                startiss = 1
                            End If

                            If riga.Riferimenti.IndexOf("DDT:") <> -1 AndAlso riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("DDT:") + 5, 6) <> "000000" Then
                                Dim NumOrdiniciAz As String = riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("DDT:") + 5, 6)
                                Dim newnumordcurr As Integer = 0
                                Dim NewData As String = ""
                                If riga.Riferimenti.IndexOf("Data DDT:") <> -1 Then
                                    ' As in the grouped loop, the DDT date is copied as ten
                                    ' characters from the reference.
                                    NewData = riga.Riferimenti.Substring(riga.Riferimenti.IndexOf("Data DDT:") + 10, 10)
                                End If
                                If Integer.TryParse(NumOrdiniciAz, newnumordcurr) AndAlso newnumordcurr <> 0 Then
                                    If HashDDT.ContainsKey(newnumordcurr & CarattereSeparatore & NewData) Then
                                        HashDDT(newnumordcurr & CarattereSeparatore & NewData) &= "-" & contfatt
                                    Else
                                        HashDDT.Add(newnumordcurr & CarattereSeparatore & NewData, CStr(contfatt))
                                    End If
                                    If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                        HashDDT(newnumordcurr & CarattereSeparatore & NewData) &= "-" & contfatt + 1
                                    End If
                                End If

                                If startiss = 1 Then
                                    startiss = 2
                                Else
                                    startiss = 3
                                End If
                            End If


                            If riga.Riferimenti <> "" Then
                                riga.Riferimenti = riga.Riferimenti.Replace("*IAS*", "")
                                Dim Rif As String = ""
                                Select Case startiss
                                    Case 0
                                        Rif = riga.Riferimenti
                                    Case 1
                                        Rif = riga.Riferimenti.Remove(0, 13)
                                    Case 2
                                        Rif = riga.Riferimenti.Remove(0, 46)
                                    Case 3
                                        Rif = riga.Riferimenti.Remove(0, 33)
                                End Select

                                Dim DataRif As String = ""
                                If Utility.IsDate(CStr(riga.DataRiferimenti)) Then
                                    DataRif = Date.ParseExact(CStr(riga.DataRiferimenti), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")
                                End If

                                If Trim(Rif) <> "" Then
                                    ' Reference texts longer than 20 characters are split at
                                    ' spaces into pieces of at most 20 characters, each keyed
                                    ' separately with the same line number. Example: "ORDINE
                                    ' CLIENTE 12345 DEL MESE" gives "ORDINE CLIENTE 12345" and
                                    ' "DEL MESE".
                                    If Trim(Rif).Length <= 20 Then  'LUNGH 20
                                        If hashRigheIvaWithDescrizioneRif2204.Contains(Rif & CarattereSeparatore & DataRif) Then
                                            hashRigheIvaWithDescrizioneRif2204(Rif & CarattereSeparatore & DataRif) &= "-" & contfatt
                                        Else
                                            hashRigheIvaWithDescrizioneRif2204.Add(Rif & CarattereSeparatore & DataRif, contfatt)

                                        End If

                                        '
                                        If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                            hashRigheIvaWithDescrizioneRif2204(Rif & CarattereSeparatore & DataRif) &= "-" & contfatt + 1
                                        End If
                                    ElseIf Trim(Rif).Length > 20 Then
                                        Dim descnewsplit As String = ""
                                        Dim cSplit As Integer = 0

                                        If Trim(Rif).IndexOf(" ") = -1 Then
                                            Rif = AddSpaces(Trim(Rif), 0, 20)
                                        Else
                                            Dim descnewpar As String = ""
                                            For Each desc As String In Trim(Rif).Split(" "c)
                                                descnewpar &= AddSpaces(desc, 0, 20) & " "
                                            Next
                                            Rif = descnewpar
                                        End If

                                        For Each desc As String In Trim(Rif).Split(" "c)
                                            cSplit = Trim(Rif).IndexOf(descnewsplit) + 1 + (descnewsplit & " " & desc).Length
                                            If Trim(descnewsplit) = "" AndAlso desc.Length <= 20 Then
                                                descnewsplit = desc
                                            Else
                                                If (descnewsplit & " " & desc).Length <= 20 Then
                                                    descnewsplit &= " " & desc
                                                ElseIf ((descnewsplit & " " & desc).Length > 20) OrElse ((cSplit < Trim(Rif).Length) = False) Then
                                                    ' Each finished piece is keyed with the row's
                                                    ' reference date, so one row can add the same line
                                                    ' number to several DatiOrdineAcquisto blocks.
                                                    If hashRigheIvaWithDescrizioneRif2204.Contains(descnewsplit & CarattereSeparatore & DataRif) Then
                                                        hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRif) &= "-" & contfatt
                                                    Else
                                                        hashRigheIvaWithDescrizioneRif2204.Add(descnewsplit & CarattereSeparatore & DataRif, contfatt)

                                                    End If

                                                    '
                                                    If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                                        hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRif) &= "-" & contfatt + 1
                                                    End If

                                                    descnewsplit = desc
                                                End If
                                            End If
                                        Next

                                        ' The piece still open after the loop is keyed as well, so
                                        ' the end of the reference is not lost.
                                        If Trim(descnewsplit) <> "" Then
                                            If hashRigheIvaWithDescrizioneRif2204.Contains(descnewsplit & CarattereSeparatore & DataRif) Then
                                                hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRif) &= "-" & contfatt
                                            Else
                                                hashRigheIvaWithDescrizioneRif2204.Add(descnewsplit & CarattereSeparatore & DataRif, contfatt)

                                            End If

                                            '
                                            If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                                hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRif) &= "-" & contfatt + 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        Else ' NUOVO STANDARD
                            'gestione rif2111 2204
                            If riga.ChiaveDDT > 0 Then
                                If HashDDTVendita.ContainsKey(riga.ChiaveDDT) Then
                                    ObjTestataDDT = HashDDTVendita.Item(riga.ChiaveDDT)
                                Else
                                    ObjTestataDDT = objFunzioniDDTVendita.RecuperaTestataDDTVendita(DBdata, DBdataTran, riga.ChiaveDDT)
                                    If ObjTestataDDT.Chiave <= 0 Then
                                        Errore &= "er_RecuperaTestataDDTVendita"
                                        ParametroErrore = riga.ChiaveDDT
                                        Throw New Exception(Errore)
                                    End If
                                    HashDDTVendita.Add(riga.ChiaveDDT, ObjTestataDDT)
                                End If

                                If HashDDT.ContainsKey(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) Then
                                    HashDDT(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt
                                Else
                                    HashDDT.Add(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CStr(contfatt))
                                End If

                                If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                    HashDDT(ObjTestataDDT.NumeroDDT & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataDDT.DataDDT), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt + 1
                                End If

                                NumDDTcurr = riga.ChiaveDDT
                            End If

                            If riga.ChiaveOrdine > 0 Then
                                If HashOrdiniVendita.ContainsKey(riga.ChiaveOrdine) Then
                                    ObjTestataOrdine = HashOrdiniVendita.Item(riga.ChiaveOrdine)
                                Else
                                    ObjTestataOrdine = objFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBdata, DBdataTran, riga.ChiaveOrdine)
                                    If ObjTestataOrdine.Chiave <= 0 Then
                                        Errore &= "er_RecuperaTestataOrdineVendita"
                                        ParametroErrore = riga.ChiaveOrdine
                                        Throw New Exception(Errore)
                                    End If
                                    HashOrdiniVendita.Add(riga.ChiaveOrdine, ObjTestataOrdine)
                                End If

                                If hashRigheIvaWithDescrizione.Contains(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) Then
                                    hashRigheIvaWithDescrizione(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt

                                Else
                                    hashRigheIvaWithDescrizione.Add(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), contfatt)
                                End If

                                If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                    hashRigheIvaWithDescrizione(ObjTestataOrdine.NumeroOrdine & CarattereSeparatore & Date.ParseExact(CStr(ObjTestataOrdine.DataOrdine), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")) &= "-" & contfatt + 1
                                End If

                            End If

                            If riga.Riferimenti.Trim() <> "" Then
                                Dim DataRef As String = ""

                                If Utility.IsDate(CStr(riga.DataRiferimenti)) Then
                                    DataRef = Date.ParseExact(CStr(riga.DataRiferimenti), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd")
                                End If

                                ' Short texts are keyed as stored, with the row's reference date.
                                If Trim(riga.Riferimenti).Length <= 20 Then
                                    If hashRigheIvaWithDescrizioneRif2204.Contains(riga.Riferimenti & CarattereSeparatore & DataRef) Then
                                        hashRigheIvaWithDescrizioneRif2204(riga.Riferimenti & CarattereSeparatore & DataRef) &= "-" & contfatt
                                    Else
                                        hashRigheIvaWithDescrizioneRif2204.Add(riga.Riferimenti & CarattereSeparatore & DataRef, contfatt)
                                    End If

                                    If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                        hashRigheIvaWithDescrizioneRif2204(riga.Riferimenti & CarattereSeparatore & DataRef) &= "-" & contfatt + 1
                                    End If
                                ElseIf Trim(riga.Riferimenti).Length > 20 Then
                                    Dim descnewsplit As String = ""
                                    Dim cSplit As Integer = 0

                                    If Trim(riga.Riferimenti).IndexOf(" ") = -1 Then
                                        ' A long text without spaces goes through AddSpaces with a
                                        ' limit of 20 before packing; with spaces, each word
                                        ' passes through AddSpaces on its own.
                                        riga.Riferimenti = AddSpaces(Trim(riga.Riferimenti.Trim()), 0, 20)
                                    Else
                                        Dim descnewpar As String = ""
                                        For Each desc As String In Trim(riga.Riferimenti).Split(" "c)
                                            descnewpar &= AddSpaces(desc, 0, 20) & " "
                                        Next
                                        riga.Riferimenti = descnewpar
                                    End If

                                    For Each desc As String In Trim(riga.Riferimenti).Split(" "c)
                                        cSplit = Trim(riga.Riferimenti).IndexOf(descnewsplit) + 1 + (descnewsplit & " " & desc).Length
                                        If Trim(descnewsplit) = "" AndAlso desc.Length <= 20 Then
                                            descnewsplit = desc
                                        ElseIf (descnewsplit & " " & desc).Length <= 20 Then
                                            descnewsplit &= " " & desc
                                        ElseIf ((descnewsplit & " " & desc).Length > 20) OrElse ((cSplit < Trim(riga.Riferimenti).Length) = False) Then
                                            If hashRigheIvaWithDescrizioneRif2204.Contains(descnewsplit & CarattereSeparatore & DataRef) Then
                                                hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRef) &= "-" & contfatt
                                            Else
                                                hashRigheIvaWithDescrizioneRif2204.Add(descnewsplit & CarattereSeparatore & DataRef, contfatt)

                                            End If

                                            '
                                            If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                                hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRef) &= "-" & contfatt + 1
                                            End If

                                            descnewsplit = desc
                                        End If
                                    Next

                                    ' The piece still open after the loop is keyed with the same
                                    ' line number.
                                    If Trim(descnewsplit) <> "" Then
                                        If hashRigheIvaWithDescrizioneRif2204.Contains(descnewsplit & CarattereSeparatore & DataRef) Then
                                            hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRef) &= "-" & contfatt
                                        Else
                                            hashRigheIvaWithDescrizioneRif2204.Add(descnewsplit & CarattereSeparatore & DataRef, contfatt)
                                        End If
                                        '
                                        If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                                            hashRigheIvaWithDescrizioneRif2204(descnewsplit & CarattereSeparatore & DataRef) &= "-" & contfatt + 1
                                        End If
                                    End If
                                End If
                            End If

                        End If
                        ' Same numbering step as in the grouped loop: one number per row, and one
                        ' more for a gift row when NoStornoOmaggi is False.
                        contfatt += 1

                        If Not ObjConfigFattEle.NoStornoOmaggi AndAlso riga.Omaggio Then
                            contfatt += 1
                        End If
                    Next

                End If

                ' Order references become DatiOrdineAcquisto blocks. ConfermaPegaso uses the sales
                ' order numbers, OrdineCliente uses the row reference texts, and Ordine_Conferma
                ' writes both sets. Inside each block the line numbers come first, then
                ' IdDocumento, then Data only when the key has a date part.
                If ObjConfigFattEle.RifOrdini = FunzioniPegasoWeb.RifOrdini.ConfermaPegaso OrElse ObjConfigFattEle.RifOrdini = FunzioniPegasoWeb.RifOrdini.Ordine_Conferma Then
                    ' Blocks are written only when at least one order key was collected.
                    If hashRigheIvaWithDescrizione.Keys.Count > 0 Then
                        Dim iterator As IDictionaryEnumerator = hashRigheIvaWithDescrizione.GetEnumerator()

                        While iterator.MoveNext()
                            XTW.WriteStartElement("DatiOrdineAcquisto")

                            ' Example: the value "1-3-4" gives three RiferimentoNumeroLinea
                            ' elements, 1, 3 and 4, before IdDocumento.
                            For Each elem As String In iterator.Value.ToString().Split("-"c)
                                XTW.WriteStartElement("RiferimentoNumeroLinea")
                                XTW.WriteRaw(Utility.ValidateString(elem, CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Next

                            XTW.WriteStartElement("IdDocumento")
                            ' Key part (0) is the order number, and it is validated before the
                            ' removal pattern runs.
                            Dim NameOrderRef As String = Utility.ValidateString((iterator.Key & "").Trim.ToString().Split(CChar(CarattereSeparatore))(0).Trim, CType(20, TelnoVan.TelnoVan.MatchType))
                            ' RegexOrdinePW is a removal pattern: every match is deleted from the
                            ' order number after ValidateString has run.
                            If Trim(ObjConfigFattEle.RegexOrdinePW) <> "" Then
                                ' Example: a pattern "^0+" turns "00123" into "123".
                                NameOrderRef = System.Text.RegularExpressions.Regex.Replace(NameOrderRef, Trim(ObjConfigFattEle.RegexOrdinePW), "")
                            End If
                            XTW.WriteRaw(NameOrderRef)
                            XTW.WriteEndElement()

                            ' Part (1) is empty for keys built without a date, and then Data is
                            ' omitted.
                            If (iterator.Key & "").Trim.ToString().Split(CChar(CarattereSeparatore))(1) <> "" Then
                                XTW.WriteStartElement("Data")
                                XTW.WriteRaw(Utility.ValidateString((iterator.Key & "").Trim.ToString().Split(CChar(CarattereSeparatore))(1).Trim, CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If

                            XTW.WriteEndElement()
                        End While

                    End If
                End If
                '
                If ObjConfigFattEle.RifOrdini = FunzioniPegasoWeb.RifOrdini.OrdineCliente OrElse ObjConfigFattEle.RifOrdini = FunzioniPegasoWeb.RifOrdini.Ordine_Conferma Then
                    If hashRigheIvaWithDescrizioneRif2204.Keys.Count > 0 Then

                        Dim iterator As IDictionaryEnumerator = hashRigheIvaWithDescrizioneRif2204.GetEnumerator()
                        While iterator.MoveNext()
                            XTW.WriteStartElement("DatiOrdineAcquisto")

                            For Each elem As String In iterator.Value.ToString().Split("-"c)
                                XTW.WriteStartElement("RiferimentoNumeroLinea")
                                XTW.WriteRaw(Utility.ValidateString(elem, CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            Next

                            XTW.WriteStartElement("IdDocumento")
                            ' For row reference texts no removal pattern is applied; the text is
                            ' only validated.
                            Dim NameOrderTut As String = Utility.ValidateString((iterator.Key & "").Trim.ToString().Split(CChar(CarattereSeparatore))(0).Trim, CType(20, TelnoVan.TelnoVan.MatchType))
                            XTW.WriteRaw(NameOrderTut)
                            XTW.WriteEndElement()

                            If (iterator.Key & "").Trim.ToString().Split(CChar(CarattereSeparatore))(1) <> "" Then
                                XTW.WriteStartElement("Data")
                                XTW.WriteRaw(Utility.ValidateString((iterator.Key & "").Trim.ToString().Split(CChar(CarattereSeparatore))(1).Trim, CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If


                            XTW.WriteEndElement()
                        End While
                    End If
                End If
                '
                If ObjConfigFattEle.Contratto Then
                    ' One DatiContratto is written for each destination that has a supply
                    ' contract. The customer's contract is used only when the invoice has no
                    ' destinations at all.
                    If listDest.Count > 0 Then
                        ' Example: two destinations, only one with a contract, give one
                        ' DatiContratto, and the customer's contract is then not used.
                        For Each anagDestContratto As FunzioniElementi.AnagraficaElementi In listDest
                            If Trim(anagDestContratto.AttributiFinanziari.ContrattoFornitura) <> "" Then
                                XTW.WriteStartElement("DatiContratto")
                                XTW.WriteStartElement("IdDocumento")
                                XTW.WriteRaw(Utility.ValidateString(Trim(anagDestContratto.AttributiFinanziari.ContrattoFornitura), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()

                                ' The contract date is written only when Utility.IsDate accepts
                                ' it.
                                If Utility.IsDate(Trim(CStr(anagDestContratto.AttributiFinanziari.DataContratto))) Then
                                    XTW.WriteStartElement("Data")
                                    ' The date is parsed as yyyyMMdd only after IsDate has
                                    ' accepted it.
                                    XTW.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(anagDestContratto.AttributiFinanziari.DataContratto), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CType(20, TelnoVan.TelnoVan.MatchType)))
                                    XTW.WriteEndElement()
                                End If

                                If Trim(anagDestContratto.AttributiFinanziari.Cup) <> "" Then
                                    XTW.WriteStartElement("CodiceCUP")
                                    XTW.WriteRaw(Utility.ValidateString(Trim(anagDestContratto.AttributiFinanziari.Cup), CType(20, TelnoVan.TelnoVan.MatchType)))
                                    XTW.WriteEndElement()
                                End If

                                If Trim(anagDestContratto.AttributiFinanziari.Cig) <> "" Then
                                    XTW.WriteStartElement("CodiceCIG")
                                    XTW.WriteRaw(Utility.ValidateString(Trim(anagDestContratto.AttributiFinanziari.Cig), CType(20, TelnoVan.TelnoVan.MatchType)))
                                    XTW.WriteEndElement()
                                End If

                                XTW.WriteEndElement()
                            End If
                        Next
                    Else
                        If Trim(ObjIntestatario.AttributiFinanziari.ContrattoFornitura) <> "" Then
                            XTW.WriteStartElement("DatiContratto")
                            XTW.WriteStartElement("IdDocumento")
                            XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.AttributiFinanziari.ContrattoFornitura), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()

                            If Utility.IsDate(Trim(CStr(ObjIntestatario.AttributiFinanziari.DataContratto))) Then
                                XTW.WriteStartElement("Data")
                                XTW.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(ObjIntestatario.AttributiFinanziari.DataContratto), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If

                            If Trim(ObjIntestatario.AttributiFinanziari.Cup) <> "" Then
                                XTW.WriteStartElement("CodiceCUP")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.AttributiFinanziari.Cup), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If

                            If Trim(ObjIntestatario.AttributiFinanziari.Cig) <> "" Then
                                XTW.WriteStartElement("CodiceCIG")
                                XTW.WriteRaw(Utility.ValidateString(Trim(ObjIntestatario.AttributiFinanziari.Cig), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If

                            XTW.WriteEndElement()
                        End If

                    End If
                End If

                ' Credit and debit notes list the linked invoices from RiferimentiFatture, a
                ' comma-separated list of invoice keys. Each must exist, and a non-numeric entry
                ' makes CInt throw.
                Select Case ObjCausaleVen.TipoCausale
                    Case FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito, FunzioniAnagrafiche.TipoCausaleVendita.NotaDebito
                        If Trim(TestataFatt.RiferimentiFatture) <> "" Then
                            For Each RifFatt As String In Trim(TestataFatt.RiferimentiFatture).Split(","c)
                                ' Linked invoices are read through DBdataRead with the
                                ' two-argument overload instead of the transaction connection.
                                ' Example: "101,102" gives two DatiFattureCollegate blocks, each
                                ' with the linked invoice's number and date.
                                Dim fattCollegata As FunzioniFattureVendita.TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdataRead, CInt(Trim(RifFatt)))

                                If fattCollegata.Chiave <= 0 Then
                                    Errore &= "er_RecuperaFatturaCollegata"
                                    ParametroErrore = RifFatt
                                    Throw New Exception(Errore)
                                End If

                                XTW.WriteStartElement("DatiFattureCollegate")
                                XTW.WriteStartElement("IdDocumento")
                                XTW.WriteRaw(Utility.ValidateString(Trim(fattCollegata.NumeroFattura), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()

                                XTW.WriteStartElement("Data")
                                XTW.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(fattCollegata.DataFattura), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                                XTW.WriteEndElement()
                            Next
                        End If
                    ' A supplementary invoice reads RiferimentiFatture as a single invoice key.
                    Case FunzioniAnagrafiche.TipoCausaleVendita.FattIntegrativa
                        If Trim(TestataFatt.RiferimentiFatture) <> "" Then
                            ' CInt is applied to the whole trimmed text, so a list such as
                            ' "101,102" makes CInt throw.
                            Dim fattCollegata As FunzioniFattureVendita.TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdataRead, CInt(Trim(TestataFatt.RiferimentiFatture)))

                            If fattCollegata.Chiave <= 0 Then
                                Errore &= "er_RecuperaFatturaCollegata"
                                ParametroErrore = TestataFatt.RiferimentiFatture
                                Throw New Exception(Errore)
                            End If

                            XTW.WriteStartElement("DatiFattureCollegate")
                            XTW.WriteStartElement("IdDocumento")
                            XTW.WriteRaw(Utility.ValidateString(Trim(fattCollegata.NumeroFattura), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()

                            XTW.WriteStartElement("Data")
                            XTW.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(fattCollegata.DataFattura), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                            XTW.WriteEndElement()
                        End If
                    ' A self-invoice links the document recorded in NumeroDDTRiferimento; its date
                    ' is added only when valid.
                    Case FunzioniAnagrafiche.TipoCausaleVendita.AutoFattura
                        If Trim(TestataFatt.NumeroDDTRiferimento) <> "" Then
                            XTW.WriteStartElement("DatiFattureCollegate")
                            XTW.WriteStartElement("IdDocumento")
                            XTW.WriteRaw(Utility.ValidateString(Trim(TestataFatt.NumeroDDTRiferimento), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                            '
                            If Utility.IsDate(CStr(TestataFatt.DataDDTRiferimento)) Then
                                XTW.WriteStartElement("Data")
                                XTW.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(TestataFatt.DataDDTRiferimento), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CType(20, TelnoVan.TelnoVan.MatchType)))
                                XTW.WriteEndElement()
                            End If
                            XTW.WriteEndElement()
                        End If
                    ' A receipt reason is named but writes nothing, like any reason not listed
                    ' here.
                    Case FunzioniAnagrafiche.TipoCausaleVendita.RicevutaFiscale
                End Select
                '
                Dim listaccontifattura As ArrayList = RecuperaListaAccontiFattura(DBdataRead, TestataFatt.Chiave)
                ' Every advance-payment invoice tied to this invoice is also added as a linked
                ' invoice, after the reason-based links.
                If listaccontifattura IsNot Nothing AndAlso listaccontifattura.Count > 0 Then
                    For Each accFatt As FunzioniFattureVendita.AccontoFattura In listaccontifattura
                        ' Entries without a positive advance-invoice key are skipped without an
                        ' error.
                        If accFatt.ChiaveFatturaAcconto > 0 Then
                            Dim testatafatturacorr As FunzioniFattureVendita.TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdataRead, accFatt.ChiaveFatturaAcconto)
                            If testatafatturacorr.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & accFatt.ChiaveFatturaAcconto)
                            End If
                            XTW.WriteStartElement("DatiFattureCollegate")
                            XTW.WriteStartElement("IdDocumento")
                            XTW.WriteRaw(Utility.ValidateString(Trim(testatafatturacorr.NumeroFattura), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()

                            XTW.WriteStartElement("Data")
                            XTW.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(testatafatturacorr.DataFattura), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"), CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()

                            XTW.WriteEndElement()
                        End If
                    Next
                End If
                '
                'DatiSAL
                If ObjConfigFattEle.RifAttivita Then
                    XTW.WriteStartElement("DatiSAL")
                    XTW.WriteStartElement("RiferimentoFase")
                    XTW.WriteRaw("")
                    XTW.WriteEndElement()
                    XTW.WriteEndElement()
                End If


                ' DatiDDT is built from HashDDT when NsDDT is set, and RegexDDTPW removes its
                ' matches from the number. Inside each block the order is NumeroDDT, DataDDT, then
                ' the line numbers.
                If ObjConfigFattEle.NsDDT AndAlso HashDDT.Keys.Count > 0 Then
                    ' RegexDDT keeps the trimmed removal pattern, or stays empty when none is
                    ' configured.
                    Dim RegexDDT As String = ""
                    If Trim(ObjConfigFattEle.RegexDDTPW) <> "" Then
                        RegexDDT = Trim(ObjConfigFattEle.RegexDDTPW)
                    End If

                    ' HashDDT is a plain Dictionary, unlike the two OrderedDictionary collections,
                    ' so its blocks follow the dictionary's enumeration order.
                    For Each Elem As KeyValuePair(Of String, String) In HashDDT
                        XTW.WriteStartElement("DatiDDT")
                        XTW.WriteStartElement("NumeroDDT")
                        Dim NameOrderRef As String = Utility.ValidateString(Elem.Key.ToString().Split(CChar(CarattereSeparatore))(0).Trim, CType(20, TelnoVan.TelnoVan.MatchType))
                        If Trim(RegexDDT) <> "" Then
                            NameOrderRef = System.Text.RegularExpressions.Regex.Replace(NameOrderRef, Trim(RegexDDT), "")
                        End If
                        XTW.WriteRaw(NameOrderRef)
                        XTW.WriteEndElement()

                        ' Unlike the order blocks, this checks the split length before part (1) is
                        ' read.
                        If Elem.Key.ToString().Split(CChar(CarattereSeparatore)).Length > 1 AndAlso Elem.Key.ToString().Split(CChar(CarattereSeparatore))(1).Trim <> "" Then
                            XTW.WriteStartElement("DataDDT")
                            XTW.WriteRaw(Utility.ValidateString(Elem.Key.ToString().Split(CChar(CarattereSeparatore))(1).Trim, CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        End If

                        For Each elem1 As String In Elem.Value.ToString().Split("-"c)
                            XTW.WriteStartElement("RiferimentoNumeroLinea")
                            XTW.WriteRaw(Utility.ValidateString(elem1, CType(20, TelnoVan.TelnoVan.MatchType)))
                            XTW.WriteEndElement()
                        Next

                        XTW.WriteEndElement()
                    Next

                End If

                ' Transport data is the last content of DatiGenerali, so it stays after DatiDDT.
                GeneraDocumentoFatturazioneElettronica_Ordinario_DatiGenerali_DatiTrasporto(DBdataRead, XTW, ObjConfigFattEle, TestataFatt, HashDDTVendita, listDest, ObjIndirizzoClieDest, HashNazioni, Errore, ParametroErrore, CodiceSpecificoErrore)


                ' This closes DatiGenerali; DatiBeniServizi follows as its sibling inside the
                ' body.
                XTW.WriteEndElement()

                'DatiBeniServizi
                Dim AliquoteIVAWithImponibileTot As New Dictionary(Of String, Decimal)
                Dim AliquoteIVAWithImpostaTot As New Dictionary(Of String, Decimal)
                Dim AliquoteIVAWithSpeseAccTot As New Dictionary(Of String, Decimal)

                XTW.WriteStartElement("DatiBeniServizi")

                ' Line numbering in DatiBeniServizi starts at 1. ContRiga and the per-rate totals
                ' dictionaries are handed to the row, discount, weight-row and VAT-summary writers
                ' in this order.
                Dim ContRiga As Integer = 1
                ' The same objDatiRigaPesi is handed to the row writer and then to the weight-row
                ' writer.
                Dim objDatiRigaPesi As New FunzioniAnagrafiche.AssoggettamentoFiscale

                ' The row writer gets all three connections, the configuration, iaservizi, the
                ' rows to write, the line counter and the decimal count parsed above.
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe(DBdataRead, DBdata, DBdataTran, XTW, ObjConfigFattEle, iaservizi, TestataFatt, AllRigheFatt, ContRiga, ObjIntestatario, listDest, ObjIndirizzoClieFatt, ObjIndirizzoClieDest, AliquoteIVAWithImponibileTot, AliquoteIVAWithImpostaTot, AliquoteIVAWithSpeseAccTot, HashAssoggetamentoFiscale, HashNaturaIva, objDatiRigaPesi, Errore, ParametroErrore, CodiceSpecificoErrore, NumDecimali)

                ' Discount rows come after the item rows and use the taxable totals.
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Sconti(XTW, TestataFatt, AliquoteIVAWithImponibileTot, HashAssoggetamentoFiscale, ContRiga, NumDecimali)

                ' The weight row is added only when configured and when at least one weight is
                ' positive.
                If ObjConfigFattEle.RigaPesi AndAlso (TestataFatt.PesoLordo > 0 OrElse TestataFatt.PesoNetto > 0) Then
                    GeneraDocumentoFatturazioneElettronica_Ordinaria_BeneServizi_RigaPesi(XTW, TestataFatt, objDatiRigaPesi, ContRiga)
                End If

                ' The VAT summary comes last inside DatiBeniServizi, after the item, discount and
                ' weight rows.
                GeneraDocumentoFatturazioneElettronica_Ordinaria_BeneServizi_Imposte(DBdataRead, DBdata, DBdataTran, XTW, TestataFatt, ObjConfigFattEle, AllRigheFatt, AliquoteIVAWithImpostaTot, AliquoteIVAWithSpeseAccTot, HashAssoggetamentoFiscale, HashNaturaIva, Errore, ParametroErrore, CodiceSpecificoErrore)

                ' This closes DatiBeniServizi; payment data follows inside the body.
                XTW.WriteEndElement()

                'dati pagamento

                GeneraDocumentoFatturazioneElettronica_Ordinaria_Scadenze(DBdataFatt, DBdataRead, DBdata, DBdataTran, XTW, TestataFatt, ObjIntestatario, ObjConfigFattEle, HashModPag, HashBancheAzienda, Errore, ParametroErrore, CodiceSpecificoErrore)

                ' The PDF attachment comes last inside the body, after the payment data.
                If ObjConfigFattEle.Pdf Then
                    GeneraDocumentoFatturazioneElettronica_Ordinaria_Allegato(DBdataRead, DBdata, DBdataTran, XTW, TestataFatt, HashKFattKDoc)
                End If

                ' This closes FatturaElettronicaBody, and the next call closes the root.
                XTW.WriteEndElement()

                XTW.WriteEndElement()

                ' Flush and close come before the counter is saved, so a number is recorded only
                ' for a file that was written to the end.
                XTW.Flush()
                XTW.Close()


                ' A number that cannot be saved turns the whole call into a failure, and the Catch
                ' then unlocks the counter.
                If Not Utility.SetNextNumber(DBdata, DBdataTran, "PROGINVIO_FATTELE", CLng(nextprogrnum), Login.Azienda, -1, "") Then
                    Throw New Exception("er_Utility.SetNextNumber_PROGINVIO_FATTELE")
                End If

                ' Hashtable.Add throws when the invoice key is already present, so each KFatt can
                ' be reported only once per Indirizzo table. This runs after the counter has been
                ' saved.
                Indirizzo.Add(TestataFatt.Chiave, nomefileXML & ";" & NomefileCompleto)

            Catch ex As Exception
                ' The exception is logged with the user name before anything else, so every
                ' failure is recorded even when the result is Failed.
                Utility.LogRecord(ex, Login.Utente)

                ' On failure, an invoice queued for sending is taken out of the queue, except for
                ' the IMPORT user.
                If UCase(Login.Utente) <> "IMPORT" Then
                    If TestataFatt.StatoFattElettronica = StatoFatturazioneElettronica.InCoda Then
                        ' The queue change goes through DBdataRead rather than the transaction. If
                        ' it fails, its exception leaves this Catch before the counter unlock
                        ' runs, and the call ends as OnError.
                        If Not ModificaFatturaInCodaInvio(DBdataRead, TestataFatt.Chiave, False, Errore, ParametroErrore) Then
                            Throw New Exception("er_ModificaFatturaInCodaInvio_NoTransaction_" & TestataFatt.Chiave)
                        End If
                    End If
                End If

                ' The unlock runs for every failure in the inner Try, including failures that
                ' happen before the number was taken. If the unlock itself fails, its exception
                ' replaces the original one and the call ends as OnError.
                If Not Utility.UnlockCounter(DBdata, DBdataTran, "PROGINVIO_FATTELE", -1, "", True) Then
                    Throw New Exception("er_Utility.UnlockCounter PROGINVIO_FATTELE")
                End If

                ecc = ex

                ' A non-empty Errore marks a data problem. ParametroErrore, plus
                ' CodiceSpecificoErrore when set, is logged as a warning and Failed is returned.
                ' With Errore empty the exception goes on to the outer Catch, which returns
                ' OnError. A warning code set earlier, such as at_fattura_gia_inviata, also turns
                ' any later unexpected exception into Failed.
                If Errore <> "" Then
                    Dim msgerrore As String = ParametroErrore
                    If CodiceSpecificoErrore <> "" Then
                        msgerrore &= " (codice specifico: " & CodiceSpecificoErrore & ")"
                    End If
                    If msgerrore <> "" Then
                        Utility.LogRecord("GeneraDocumentoFatturazioneElettronica_Ordinaria", Errore & " - " & msgerrore, TelnoVan.TelnoVan.LogLevel.WARNING, "PWNET")
                    End If

                    Return TelnoVan.TelnoVan.stResult.Failed
                End If
                ' Throw ex sends the exception to the outer Catch, which logs it a second time and
                ' returns OnError.
                Throw ex
            End Try
            '
            DBdataFatt.Close()
            ' Succeeded is reached only after the counter was stored and the Indirizzo entry
            ' added.
            Return TelnoVan.TelnoVan.stResult.Succeeded
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' OnError is returned for every exception that reaches this Catch, whatever Errore
            ' holds.
            Return TelnoVan.TelnoVan.stResult.OnError
        Finally

            ' This runs on every path; after a success the connection is already closed and the
            ' call is skipped.
            If DBdataFatt.State <> ConnectionState.Closed Then DBdataFatt.Close()

            If XTW IsNot Nothing Then
                ' Closing here ends the file at the point where writing stopped; the file is kept.
                If XTW.WriteState <> WriteState.Closed Then XTW.Close()
            End If

        End Try
    End Function

End Class
