' Turns one supplier delivery-note line into every record it implies, in a fixed order: order
' lookup, source and destination warehouses, currency and price, lot and stock records, the row
' itself, then stock movements, quality checks, request and commessa progress, subcontract
' component and packaging unloads, order progress, triangulation, header refresh and ticket
' activities. Each stage feeds the next. The warehouses choose the lot records, the lot keys are
' stored on the row, and the row key and any pre-note unload key are then stamped on every later
' movement and link. Every write passes DBdata with DBdataTran, while most master-data, price and
' rate reads use DBdataRead, so the caller must open both connections and begin the transaction
' before calling. The two caches and the ticket list are ByRef so that one import can share them
' across all of its rows.
Imports TelnoVan.Extensions

Partial Public Class FunzioniDDTFornitore
    ''' <summary>
    ''' Records one delivery-note row and everything it triggers. All of the following is written
    ''' through DBdata inside DBdataTran: lot and stock records, the row itself, goods movements,
    ''' quality checks, subcontractor component and packaging unloads, request and commessa
    ''' progress, order progress and ticket activities. Several master-data, price and rate reads go
    ''' through DBdataRead instead. The call returns the new row key, or -1 after logging when any
    ''' step throws. Rows already written in the transaction are not undone here, so a caller that
    ''' gets -1 has to roll DBdataTran back itself. The ByRef arguments carry output or shared state
    ''' between calls. rifNumeroOrdine receives the order number, or an empty string without an
    ''' order. HashProdotti and HashParametriCQ are filled as caches, and Nothing disables caching.
    ''' ListaKTicketLegatePerNotifica collects the tickets that already received an activity.
    ''' </summary>
    Public Function InserisciRigaDDTFor(ByRef DBdataRead As Data.Odbc.OdbcConnection, ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
                                         ByVal objDDT As TestataDDTFornitore, _
                                         ByVal objCausaleAcq As FunzioniAnagrafiche.CausaleAcquisto, _
                                         ByVal MagaDestinazione As String, _
                                         ByVal CodiceProdotto As String, _
                                         ByVal UnitaMisura As String, _
                                         ByVal Quantita As Double, _
                                         ByVal ChiaveOrdine As Integer, _
                                         ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                         ByVal ChiaveRigaOrdine As Integer, _
                                         ByVal SaldaRigaOrdine As Boolean, _
                                         ByVal LottoEsterno As String, _
                                         ByVal DataLotto As Integer, _
                                         ByVal LottoFittizio As Boolean, _
                                         ByVal DataScadenzaLotto As Integer, _
                                         ByVal ChiaveLottoOrigine As Integer, _
                                         ByVal TipoLottoForzato As FunzioniControlloQualita.TipoLotto, _
                                         ByVal Nota As String, _
                                         ByVal ListaPrelieviScaricoComponentiTerzista As ArrayList, _
                                         ByVal ListaPrelieviDaTerzista As ArrayList, _
                                         ByVal AggiornaTestataDDT As Boolean, _
                                         ByVal AggiornaAvanzamentoTestataOrdine As Boolean, _
                                         ByVal DescProdotto As String, _
                                         ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                         ByVal Triangolazione As FunzioniDDTFornitore.Triangolazione, _
                                         ByVal FornitoreTriangolazione As String, _
                                         ByVal CodiceCommessa As String, _
                                         ByVal Valuta As String, _
                                         ByVal PrezzoInValutaDDT As Decimal, _
                                         ByVal PrezzoInValutaAzienda As Decimal, _
                                         ByVal cambio As Decimal, _
                                         ByVal ChiaveRigaReso As Integer, _
                                         ByVal VoceDiCosto As String, _
                                         ByVal CentroDiCosto As String, _
                                         ByVal kkit As Integer, _
                                         ByVal AzzeraPrezziMovMaga As Boolean, _
                                         ByVal InserisciAttivitaPrj As Boolean, _
                                         ByRef ListaKTicketLegatePerNotifica As ArrayList, _
                                         ByVal LanguageProject As IDictionary(Of String, String), _
                                         ByVal UsaDittaPerCespiti As Boolean, _
                                         ByVal UsaDittaPerTicket As Boolean, _
                                         ByRef HashProdotti As Hashtable, _
                                         ByRef HashParametriCQ As Hashtable, _
                                         ByRef rifNumeroOrdine As String, _
                                         ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale, _
                                         ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa, _
                                         ByVal ChiaveStazione As Integer, _
                                         ByVal ChiavePrebolla As Integer, _
                                         ByVal ChiaveRigaPrebolla As Integer, _
                                         Optional ByVal NotaMovMaga As String = "") As Integer
        ' One Try wraps the whole body, so the stages below run strictly in sequence and the first
        ' one that throws ends the call. Nothing done by an earlier stage is repeated, compensated
        ' or undone inside this method, whatever the failing stage was.
        Try
            ' Fresh helper objects are built on every call from the same Login, so they all act
            ' for the same user, company and settings. Nothing held inside them carries over from
            ' one row to the next.
            Dim objFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim objFunzioniControlloQualita As New FunzioniControlloQualita(Login)
            Dim objFunzioniCespiti As New FunzioniCespiti(Login)
            ' Only the ticket helper is built with a company flag. UsaDittaPerCespiti is passed on
            ' each asset call in the ticket-activity step at the end instead.
            Dim objFunzioniTicket As New FunzioniTicket(Login, UsaDittaPerTicket)
            Dim objFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objFunzioniCommessa As New FunzioniCommessa(Login)
            Dim objFunzioniRichieste As New FunzioniRichieste(Login)

            ' Riferimento labels the counterpart on the goods movements, and it is also a key of
            ' the price-list band lookup. It becomes CLIENTE only for the two customer causals.
            ' The component and packaging unloads further down always pass FORNITORE, whatever
            ' this value is.
            Dim Riferimento As String = "FORNITORE"
            If objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente OrElse _
                objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente Then
                Riferimento = "CLIENTE"
            End If

            ' MagazzinoProv is the source warehouse. It stays empty for purchase orders and for
            ' rows without an order, unless a return causal or a pre-note confirmation fills it
            ' below. While it is empty, no source warehouse is looked up.
            Dim MagazzinoProv As String = ""
            ' The six order and pre-note objects start as new, empty instances, so later code can
            ' read their Chiave and fields without testing for Nothing. A Chiave of 0 is how each
            ' later block tells that no such order, order row or pre-note applies to this row.
            Dim TestataOrdine As New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim RigaOrdine As New FunzioniOrdiniAcquisto.RigaOrdineAcquisto
            Dim TestataOrdineContoLavoro As New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
            Dim RigaOrdineContoLavoro As New FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
            Dim RigaPrebolla As New RigaDDT
            Dim TestataPrebolla As New TestataDDTFornitore
            ' Purchase order. Header and row are read through DBdata inside the transaction, so
            ' rows written earlier in the same transaction are visible. The header comes from
            ' ChiaveOrdine and the row from ChiaveRigaOrdine, each read on its own key, with notes
            ' returned in Html form.
            If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto Then
                TestataOrdine = objFunzioniOrdiniAcquisto.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
                RigaOrdine = objFunzioniOrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' rifNumeroOrdine is ByRef, so every call overwrites the caller's value: with this
                ' order number, with the subcontract number below, or with an empty string.
                rifNumeroOrdine = TestataOrdine.NumeroOrdine
            ElseIf ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                ' Subcontract order. Besides header and row, the subcontractor's external
                ' warehouse becomes the source. All three are obtained through DBdata and
                ' DBdataTran, like the purchase reads above.
                TestataOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
                RigaOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, True, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' CreaNuovoMagazzinoEsterno receives the supplier of the subcontract order header,
                ' not the DDT supplier. The source therefore follows the order even when the DDT
                ' header names someone else.
                MagazzinoProv = objFunzioniMagazzino.CreaNuovoMagazzinoEsterno(DBdata, DBdataTran, TestataOrdineContoLavoro.Fornitore)
                ' OrElse short-circuits, so Trim is never reached on a Nothing result. A Nothing
                ' or blank code stops the row before anything is written.
                If (MagazzinoProv Is Nothing OrElse MagazzinoProv.Trim = "") Then
                    Throw New Exception("er_RecuperaMazzinoDaElementoAssociato")
                End If
                rifNumeroOrdine = TestataOrdineContoLavoro.NumeroOrdine
            Else
                ' The number is also cleared when ChiaveRigaOrdine is positive but TipoOrdine is
                ' neither purchase nor subcontract, because only those two order types are read
                ' above.
                rifNumeroOrdine = ""
            End If
            'determinazione del magazzino 
            If objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore OrElse _
                objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt OrElse _
                objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                ' Return causals take the source warehouse from the DDT supplier, replacing the
                ' one a subcontract order set just above. A pre-note being confirmed replaces both
                ' a few lines below. The resulting precedence is: pre-note arrival warehouse, then
                ' return supplier, then subcontractor of the order. An empty result stops the row.
                MagazzinoProv = objFunzioniMagazzino.CreaNuovoMagazzinoEsterno(DBdata, DBdataTran, objDDT.Fornitore)
                ' This raises the same error key as the subcontract lookup above, so the log entry
                ' alone does not show which of the two supplier warehouses could not be obtained.
                If (MagazzinoProv Is Nothing OrElse MagazzinoProv.Trim = "") Then
                    Throw New Exception("er_RecuperaMazzinoDaElementoAssociato")
                End If
            End If

            ' Confirming a pre-note: its row and its header must both exist, otherwise the call
            ' fails. The source becomes the pre-note header's arrival warehouse, the same
            ' warehouse the pre-note row was loaded into. The unload step further down takes the
            ' goods out of there before they are loaded again.
            If ChiaveRigaPrebolla > 0 Then
                ' The pre-note row is read inside the transaction, with its note in Html form. A
                ' Chiave of 0 or less means the key did not lead to a row.
                RigaPrebolla = RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRigaPrebolla, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If RigaPrebolla.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaDDTFornitore_Prebolla_" & ChiaveRigaPrebolla)
                End If

                ' The header is found through the pre-note row's own ChiaveDDT. ChiavePrebolla
                ' plays no part in this lookup; it is only stored on the new row further down.
                TestataPrebolla = RecuperaTestataDDTFornitore(DBdata, DBdataTran, RigaPrebolla.ChiaveDDT)
                If TestataPrebolla.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataDDTFornitore_Prebolla_" & RigaPrebolla.ChiaveDDT)
                End If

                ' No later statement assigns MagazzinoProv, so on a confirmation the source is the
                ' pre-note arrival warehouse whatever the causal or the order set before.
                MagazzinoProv = TestataPrebolla.magaArrivoMerce
            End If

            ' MagazzinoDestinazioneMerce is non-empty only on a pre-note whose header has an
            ' arrival warehouse. It is copied into MagaDestinazione only after the order-row
            ' warehouse has been captured below.
            Dim MagazzinoDestinazioneMerce As String = ""
            ' Only the pre-note causal takes the header's arrival warehouse here. It is applied to
            ' MagaDestinazione only after the order-row warehouse has been captured. A pre-note's
            ' lot header therefore records the order warehouse, while its stock goes to the
            ' arrival warehouse.
            If objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                If MagazzinoDestinazioneMerce.IsEmpty Then
                    ' A pre-note header without an arrival warehouse leaves
                    ' MagazzinoDestinazioneMerce empty, so such a pre-note posts into the
                    ' destination it was given.
                    If objDDT.magaArrivoMerce.IsNotEmpty Then
                        MagazzinoDestinazioneMerce = objDDT.magaArrivoMerce
                    End If
                End If
            End If

            ' Every causal but the pre-note can have its destination remapped. A configured
            ' GRUPPOXCACOLOMAGA function of GestioneDDTFornitore takes priority, and it needs a
            ' non-blank incoming warehouse and a non-blank result. Otherwise, when a pre-note is
            ' being confirmed, its header destination replaces the passed one.
            If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                ' The function table of GestioneDDTFornitore is read again on every row. Only the
                ' GRUPPOXCACOLOMAGA entry is consulted here.
                Dim HashFunzioniGD As Dictionary(Of String, String) = Utility.GetFunctions("GestioneDDTFornitore", "", True, False)
                ' The If operator turns a Nothing entry into an empty string, so a key that is
                ' present but unset behaves like no key, and the pre-note fallback is tried
                ' instead.
                If HashFunzioniGD.ContainsKey("GRUPPOXCACOLOMAGA") AndAlso If(HashFunzioniGD("GRUPPOXCACOLOMAGA"), "").Trim <> "" Then
                    ' With the remapping configured, a blank incoming warehouse is fatal even on a
                    ' pre-note confirmation, because the ElseIf that could have supplied the
                    ' pre-note destination is then not reached.
                    If If(MagaDestinazione, "").Trim = "" Then Throw New Exception("er_no magazzino")
                    ' A new, empty dictionary is passed each time, so warehouses read by
                    ' CalcoloMagazzinoDaGruppo are not cached from one row to the next.
                    MagaDestinazione = CalcoloMagazzinoDaGruppo(DBdata, DBdataTran, MagaDestinazione, HashFunzioniGD("GRUPPOXCACOLOMAGA"), New Dictionary(Of String, FunzioniMagazzino.Magazzino))
                    ' The error key carries the blank result together with the configured function
                    ' text, so the log shows which grouping produced nothing.
                    If If(MagaDestinazione, "").Trim = "" Then Throw New Exception("er_test_" & MagaDestinazione & "_" & HashFunzioniGD("GRUPPOXCACOLOMAGA"))
                ElseIf TestataPrebolla.Chiave > 0 AndAlso If(TestataPrebolla.MagazzinoDestinazione, "").Trim <> "" Then
                    ' The pre-note destination is trimmed before use, so surrounding spaces in the
                    ' header do not reach the warehouse lookups below.
                    MagaDestinazione = If(TestataPrebolla.MagazzinoDestinazione, "").Trim
                End If
            End If

            'riassegna il magazzino di destinazione (inserito sulla riga dell'ordine)
            Dim MagazzinoDestinazioneRiga As String = MagaDestinazione
            ' MagazzinoDestinazioneRiga is fixed at this point, before the pre-note and in-transit
            ' overrides below. It is used only as the warehouse of a newly created lot header. A
            ' non-blank warehouse on the purchase or subcontract order row beats the one passed
            ' in.
            If RigaOrdine.Chiave > 0 AndAlso If(RigaOrdine.Magazzino, "").Trim <> "" Then
                ' At most one of the two order rows can have a key, since the order lookup above
                ' loads one of them or neither. The order of these two tests therefore never
                ' decides between them.
                MagazzinoDestinazioneRiga = RigaOrdine.Magazzino
            ElseIf RigaOrdineContoLavoro.Chiave > 0 AndAlso If(RigaOrdineContoLavoro.Magazzino, "").Trim <> "" Then
                ' The subcontract order row's warehouse is used only when it is non-blank.
                ' Otherwise the passed or remapped destination stays as the lot header warehouse.
                MagazzinoDestinazioneRiga = RigaOrdineContoLavoro.Magazzino
            End If

            ' From here on, a pre-note posts into the header's arrival warehouse regardless of
            ' what was passed or found on the order.
            If MagazzinoDestinazioneMerce.IsNotEmpty Then
                ' A pre-note skipped both the remapping and the pre-note fallback above, so this
                ' is the only change made to its destination before the in-transit check further
                ' down.
                MagaDestinazione = MagazzinoDestinazioneMerce
            End If

            ' Currency, price and rate are derived only when no currency is passed. They come from
            ' the order, with the rate taken at the order date, or for a plain supplier receipt
            ' without order from the supplier master and price list, at the DDT date. Any other
            ' causal without an order leaves Valuta empty and keeps the price and rate as passed.
            If Valuta = "" Then
                ' The order branches take the currency from the order header and overwrite
                ' PrezzoInValutaDDT. Any price the caller passed is therefore ignored whenever
                ' Valuta arrives empty.
                If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto Then
                    'prelevamento prezzo e cambio
                    Valuta = TestataOrdine.Valuta
                    ' The discounted price is worked out from the order row object alone and
                    ' converted with CDec before it is stored.
                    PrezzoInValutaDDT = CDec(objFunzioniOrdiniAcquisto.CalcolaPrezzoScontatoRigaOrdine(RigaOrdine))
                    ' For a foreign order currency the company-currency price is converted at the
                    ' order date. A rate still at 0 after the conversion stops the row.
                    If TestataOrdine.Valuta <> Login.ValutaAzienda Then
                        ' cambio is passed in and tested right after, so CambioValuta is expected
                        ' to set it. The company currency is the first currency argument and the
                        ' order currency the second. The amount converted is the order-currency
                        ' price, at the order date.
                        PrezzoInValutaAzienda = CDec(Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, TestataOrdine.Valuta, TestataOrdine.DataOrdine, PrezzoInValutaDDT, cambio))
                        If cambio = 0 Then
                            Throw New Exception("er_CambioUtilizzato")
                        End If
                    Else
                        PrezzoInValutaAzienda = PrezzoInValutaDDT
                        ' In the company currency both prices are equal. Only a missing rate
                        ' becomes 1; a non-zero rate passed in is kept as it is.
                        If cambio = 0 Then cambio = 1
                    End If
                ElseIf ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    'prelevamento prezzo e cambio
                    Valuta = TestataOrdineContoLavoro.Valuta
                    ' Subcontract orders use their own discounted-price calculation but follow the
                    ' same currency and rate rules as purchase orders.
                    PrezzoInValutaDDT = CDec(objFunzioniOrdiniContoLavoro.CalcolaPrezzoScontatoRigaOrdine(RigaOrdineContoLavoro))
                    ' Same structure as the purchase branch. When the subcontract currency differs
                    ' from the company one, the rate is taken at the subcontract order date.
                    If TestataOrdineContoLavoro.Valuta <> Login.ValutaAzienda Then
                        PrezzoInValutaAzienda = CDec(Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, TestataOrdineContoLavoro.Valuta, TestataOrdineContoLavoro.DataOrdine, PrezzoInValutaDDT, cambio))
                        If cambio = 0 Then
                            Throw New Exception("er_CambioUtilizzato")
                        End If
                    Else
                        ' In the company currency both prices are equal. A non-zero rate passed in
                        ' is kept unchanged, as in the purchase branch.
                        PrezzoInValutaAzienda = PrezzoInValutaDDT
                        If cambio = 0 Then cambio = 1
                    End If
                ElseIf objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaFornitore Then
                    ' A plain supplier receipt without an order is priced from the supplier master
                    ' data and the purchase price list.
                    Dim objFunzioniElementi As New FunzioniElementi(Login)
                    ' The supplier master is read through DBdataRead, with NonRecuperare for
                    ' addresses and every flag False. Only Codice and Valuta are used from the
                    ' result.
                    Dim AnagElem As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, objDDT.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    ' The supplier must exist in the master data. Its currency is used, or the
                    ' company currency when it has none.
                    If AnagElem.Codice = "" Then
                        Throw New Exception("Er_PrelevaAnagraficaElementi_" & objDDT.Fornitore)
                    End If
                    If AnagElem.Valuta <> "" Then
                        Valuta = AnagElem.Valuta
                    Else
                        Valuta = Login.ValutaAzienda
                    End If
                    'prelevamento prezzo
                    Dim objFunzioniListini As New FunzioniListini(Login)
                    ' The band is chosen by product, DDT date, quantity, currency, Riferimento,
                    ' supplier, and MagaDestinazione as it stands at this point. Without a band
                    ' the price passed in is kept and still converted below.
                    Dim objScaglione As FunzioniListini.Scaglione = objFunzioniListini.RecuperaScaglioneValiditaAl(DBdataRead, Nothing, CodiceProdotto, objDDT.DataDDT, Quantita, Valuta, _
                        Riferimento, TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto, objDDT.Fornitore, "", False, MagaDestinazione, "", 0)
                    ' A Chiave of 0 or less means no band matched. PrezzoInValutaDDT then keeps
                    ' the caller's value, which may well be 0.
                    If objScaglione.Chiave > 0 Then
                        ' The band's discounted list price is expressed in Valuta, so it replaces
                        ' the caller's price only when a band exists.
                        PrezzoInValutaDDT = objFunzioniListini.CalcolaPrezzoScontatoListino(objScaglione)
                    End If

                    ' The DDT date is used because there is no order date here. For example,
                    ' Valuta equal to the company currency with cambio passed as 0 gives two equal
                    ' prices and a rate of 1.
                    If Valuta <> Login.ValutaAzienda Then
                        PrezzoInValutaAzienda = CDec(Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, Valuta, objDDT.DataDDT, PrezzoInValutaDDT, cambio))
                        If cambio = 0 Then
                            Throw New Exception("er_CambioUtilizzato")
                        End If
                    Else
                        PrezzoInValutaAzienda = PrezzoInValutaDDT
                        If cambio = 0 Then cambio = 1
                    End If
                End If
            Else
                ' A currency was passed, so the caller's two prices are used as they are and only
                ' a missing rate is looked up. The converted amount is discarded, so
                ' PrezzoInValutaAzienda has to arrive already filled. The date follows the same
                ' rule as above (order date, or DDT date without order), and the lookup runs for
                ' any currency, the company one included.
                If cambio = 0 Then
                    ' Only the rate is wanted here. The converted amount returned by CambioValuta
                    ' is discarded, so both prices stay exactly as passed.
                    If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto Then
                        Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, Valuta, TestataOrdine.DataOrdine, PrezzoInValutaDDT, cambio)
                        If cambio = 0 Then
                            Throw New Exception("er_CambioUtilizzato")
                        End If
                    ElseIf ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                        ' Subcontract order: the rate is looked up at the subcontract order date,
                        ' and a rate still at 0 stops the row.
                        Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, Valuta, TestataOrdineContoLavoro.DataOrdine, PrezzoInValutaDDT, cambio)
                        If cambio = 0 Then
                            Throw New Exception("er_CambioUtilizzato")
                        End If
                    ElseIf objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaFornitore Then
                        ' This is the last case. Any other causal without an order skips the
                        ' lookup entirely, so cambio can stay 0 for it and no error is raised.
                        Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, Valuta, objDDT.DataDDT, PrezzoInValutaDDT, cambio)
                        If cambio = 0 Then
                            Throw New Exception("er_CambioUtilizzato")
                        End If
                    End If
                End If
            End If

            ' A header with material in transit and an arrival warehouse overrides the destination
            ' once more. This happens after the price lookup, so the price-list band was chosen
            ' with the earlier warehouse.
            If objDDT.MaterialeInEntrata <> 0 AndAlso If(objDDT.magaArrivoMerce, "").Trim <> "" Then
                ' A non-zero MaterialeInEntrata marks an in-transit header. When its arrival
                ' warehouse is blank, the destination resolved so far is kept.
                MagaDestinazione = objDDT.magaArrivoMerce
            End If
            Dim objMaga_Origine As FunzioniMagazzino.Magazzino = Nothing
            ' objMaga_Origine stays Nothing when there is no source warehouse. It is read only in
            ' the pre-note unload step, which runs when a pre-note row was found.
            If MagazzinoProv <> "" Then
                ' The source warehouse is read through DBdataRead without the transaction. An
                ' empty Codice in the result means the code did not resolve to a warehouse.
                objMaga_Origine = objFunzioniMagazzino.RecuperaInformazioniMazzino(DBdataRead, MagazzinoProv)
                If If(objMaga_Origine.Codice, "").Trim = "" Then
                    Throw New Exception("er_objMagaOrigine" & MagazzinoProv)
                End If
            End If
            ' The destination as finally resolved must exist in the warehouse master, otherwise
            ' the row fails before anything is written.
            Dim objMaga_Destinazione As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaInformazioniMazzino(DBdataRead, MagaDestinazione)
            If If(objMaga_Destinazione.Codice, "").Trim = "" Then
                Throw New Exception("er_objMagaDestinazione_" & MagaDestinazione)
            End If

            'prelevamento parametri aziendali e prodotto
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            ' Prodotto starts empty and is filled only for normal rows. Later steps read its
            ' Codice, VoceDiCosto and LivelloProd in every case, so for other rows those come back
            ' blank or at their defaults.
            Dim Prodotto As New FunzioniProdotti.Prodotto
            ' FlagServizio stays False for non-normal rows. Those rows are kept out of the stock
            ' steps by their own TipoRiga tests, not by this flag.
            Dim FlagServizio As Boolean = False

            ' Both lot stock records start empty. Their Chiave stays 0 when no lot is resolved,
            ' and that 0 is what the row insert and the movements then store as lot keys.
            Dim objLottoCollaudo As New FunzioniControlloQualita.GiacenzaLotto
            Dim objLottoProdotto As New FunzioniControlloQualita.GiacenzaLotto
            ' MagazzinoCollaudo holds the code of the test warehouse. objMagazzinoCO below holds
            ' its master record, used by every test-warehouse load.
            Dim MagazzinoCollaudo As String = ""
            ' The test warehouse is the destination's own or, failing that, the MAGAZZINOCOLLAUDO
            ' company parameter. One of them must be set and must resolve for every row, including
            ' services and non-normal rows that never post to it.
            If If(objMaga_Destinazione.magazzinoCollaudo, "").Trim <> "" Then
                MagazzinoCollaudo = objMaga_Destinazione.magazzinoCollaudo
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                MagazzinoCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
            Else
                Throw New Exception("er_MAGAZZINOCOLLAUDO")
            End If

            ' The master record is resolved here, once, before any branch needs it, so every
            ' test-warehouse load below gets the same code and default receiving location.
            Dim objMagazzinoCO As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaInformazioniMazzino(DBdataRead, MagazzinoCollaudo)
            If If(objMagazzinoCO.Codice, "").Trim = "" Then
                Throw New Exception("er_objMagaCO_" & MagazzinoCollaudo)
            End If
            ' ChiaveTestataLottoFor stays 0 unless the supplier-lot branch creates a new header in
            ' this call. The link-back step after the row insert tests it.
            Dim ChiaveTestataLottoFor As Integer = 0

            ' For non-normal rows this stays a new instance and is handed as such to
            ' CalcolaCOQUFreePassRiceMerce and to the lot and stock tests below.
            Dim objParametriProdotto As New FunzioniProdotti.ParametriControlloQualita

            ' Product and quality parameters are loaded only for normal rows. For other row types
            ' Prodotto stays empty, so its code and cost item are blank wherever it is used below,
            ' and no lot is resolved.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then

                ' HashProdotti is shared with the caller across rows. A product read once is
                ' reused without another query, and a product missing from the master data stops
                ' the row.
                If HashProdotti IsNot Nothing AndAlso HashProdotti.ContainsKey(CodiceProdotto) Then
                    ' A cached product skips both the database read and the existence check, so
                    ' whatever the cache holds for this code is used as it is.
                    Prodotto = CType(HashProdotti(CodiceProdotto), FunzioniProdotti.Prodotto)
                Else
                    ' The product is read through DBdataRead, without the transaction.
                    Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdataRead, CodiceProdotto, False, False)

                    If If(Prodotto.Codice, "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
                    End If
                    ' Add cannot hit a duplicate key here, because the key was just checked.
                    ' Hashtable.Add would otherwise throw.
                    If Not HashProdotti Is Nothing Then HashProdotti.Add(CodiceProdotto, Prodotto)
                End If

                ' Service products skip lots and every stock, request and commessa step below.
                ' They still get the DDT row and the order progress update.
                FlagServizio = (Prodotto.LivelloProd = FunzioniProdotti.LivelloProdotto.Servizi)

                ' With CHECKPESOARTICOLO set, a product with weight 0 raises one notification per
                ' non-blank comma-separated entry, and that entry is passed to InserisciNotifica.
                ' Titles and texts come from the application dictionary and fall back to the fixed
                ' keys. The notifications are written in the same transaction as the row.
                If Login.ParametriAziendali.ContainsKey("CHECKPESOARTICOLO") AndAlso (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").trim <> "" Then
                    ' Weight 0 is the only trigger. There is no deduplication, so an import with
                    ' many rows of the same weightless product raises the notifications again for
                    ' each of those rows.
                    If Prodotto.Peso = 0 Then
                        ' The dictionary path is built from Login.RootPath and the login language.
                        ' It is loaded again for every weightless product row.
                        Dim Dictionary As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneDDTFornitore\Dictionary", "application")
                        Dim titoloNotifica As String = ""
                        Dim descrizioneNotifica As String = ""
                        ' The parameter is trimmed before Split, but each entry is passed on
                        ' untrimmed. The value a, b therefore produces the entries a and " b", the
                        ' second with its leading space.
                        For Each valore As String In (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").trim.split(",")
                            If (valore & "").Trim <> "" Then
                                If Dictionary.ContainsKey("notificapesotitolo") Then
                                    ' The translated title is joined to the product code with no
                                    ' separator, while the fallback adds a space. With product
                                    ' code X1, the fallback title is PesoArticolo0 X1.
                                    titoloNotifica = Dictionary("notificapesotitolo") & Prodotto.Codice
                                Else
                                    titoloNotifica = "PesoArticolo0 " & Prodotto.Codice
                                End If

                                ' The description never carries the product code, in either form.
                                If Dictionary.ContainsKey("notificapesodescrizione") Then
                                    descrizioneNotifica = Dictionary("notificapesodescrizione")
                                Else
                                    descrizioneNotifica = "PesoArticolo0"
                                End If
                                ' Dated now, referenced by the product code and the current tab
                                ' title, and marked for mailing. The return value is not tested,
                                ' so a notification that fails to save does not stop the row.
                                objFunzioniPegasoWeb.InserisciNotifica(DBdata, DBdataTran, titoloNotifica, descrizioneNotifica, valore, Date.Now, Prodotto.Codice, Login.TitoloApplicazioneDelTab, "", FunzioniPegasoWeb.SendMail.DaInviare, FunzioniPegasoWeb.TipoNotifica.Generica, False, False)
                            End If
                        Next
                    End If
                End If

                ' Quality parameters are cached per product code like the products themselves.
                ' When nothing is found they are still cached, as whatever
                ' RecuperaParametriControlloQualitaDaCodiceProdotto returns.
                If HashParametriCQ IsNot Nothing AndAlso HashParametriCQ.ContainsKey(CodiceProdotto) Then
                    ' The cast relies on the cache holding ParametriControlloQualita under product
                    ' codes. The component step further down fills the cache in the same way.
                    objParametriProdotto = CType(HashParametriCQ(CodiceProdotto), FunzioniProdotti.ParametriControlloQualita)
                Else
                    ' Unlike the product, the parameters get no existence check, so a product
                    ' without quality settings goes on with whatever this call returns.
                    objParametriProdotto = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdataRead, CodiceProdotto)
                    If Not HashParametriCQ Is Nothing Then
                        HashParametriCQ.Add(CodiceProdotto, objParametriProdotto)
                    End If
                End If
            End If

            'nel caso del conto lavoro il controllo qualità non viene più governato
            'dal parametro ma dalla scheda controllo qualità all'interno del prodotto
            Dim objControllaFreePass As Boolean = CalcolaCOQUFreePassRiceMerce(DBdataRead, TipoRiga, TipoOrdine, Prodotto, objDDT, objParametriProdotto)

            ' Lot resolution applies to normal, non-service rows of products with traceability or
            ' entry control, except on maintenance subcontract orders. The result of
            ' CalcolaCOQUFreePassRiceMerce computed above is used only in the later free-pass
            ' blocks. Sources are tried in this order: the production lot of a linked phase, the
            ' lot behind ChiaveLottoOrigine, the product's fictitious lot, then a supplier lot.
            ' Whichever wins, a stock record is ensured in the destination and, except on a
            ' pre-note, in the test warehouse.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale AndAlso Not FlagServizio Then
                ' TestataOrdineContoLavoro.Chiave of 0 means there is no subcontract order, so the
                ' maintenance exclusion applies only to real subcontract orders.
                If TestataOrdineContoLavoro.Chiave <= 0 OrElse Not TestataOrdineContoLavoro.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then
                    ' Products with neither traceability nor entry control skip lot handling
                    ' entirely. Their DDT row and movements then carry lot keys of 0.
                    If objParametriProdotto.Tracciabilita OrElse objParametriProdotto.controllaIngresso Then
                        ' A subcontract row tied to a production order and phase reuses that
                        ' production lot. The lot is found with the production order number as its
                        ' external lot, and both the order and the lot must exist.
                        If RigaOrdineContoLavoro.Chiave > 0 AndAlso RigaOrdineContoLavoro.ChiaveOrdineProduzione > 0 AndAlso RigaOrdineContoLavoro.ChiaveFaseProduzione > 0 Then
                            ' The production order is read through DBdataRead, whereas the lot
                            ' lookup that follows goes through the transaction.
                            Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                            Dim objOrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione = objFunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdataRead, RigaOrdineContoLavoro.ChiaveOrdineProduzione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If objOrdineProduzione.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineProduzione")
                            End If

                            ' The production lot is found by product, type Produzione and the
                            ' production order number as external lot, with no supplier. Every
                            ' subcontract delivery for that production order therefore shares one
                            ' lot.
                            Dim objTestataLottoFase As FunzioniControlloQualita.TestataLotto = objFunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, CodiceProdotto, FunzioniControlloQualita.TipoLotto.Produzione, objOrdineProduzione.NumeroOrdine, "")
                            If objTestataLottoFase.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataLotto")
                            End If
                            ' A pre-note never gets a stock record in the test warehouse, so
                            ' objLottoCollaudo stays empty for it.
                            If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                                ' An existing stock record of this lot in the test warehouse is
                                ' reused. Otherwise one is created from the lot header's type,
                                ' internal and external numbers and product.
                                objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objTestataLottoFase.Chiave, MagazzinoCollaudo)
                                ' The lookup signals absence with a Chiave of exactly 0, which is
                                ' what triggers the insert.
                                If objLottoCollaudo.Chiave = 0 Then
                                    'inserimento giacenza di collaudo se non esiste (es. nel caso di PO che arriva in fornitura)
                                    Dim KeyGiacenzaRigaProdCollaudo As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objTestataLottoFase.Chiave, objTestataLottoFase.TipoLotto, _
                                                            objTestataLottoFase.LottoInterno, objTestataLottoFase.LottoEsterno, objTestataLottoFase.CodiceProdotto, MagazzinoCollaudo)
                                    ' A key of 0 or less from InserisciGiacenzaLotto means the
                                    ' test stock record was not created.
                                    If KeyGiacenzaRigaProdCollaudo <= 0 Then
                                        Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                                    End If
                                    ' The new record is read back so that objLottoCollaudo holds
                                    ' its key and header key. The test-warehouse movement and the
                                    ' quality check use both.
                                    objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProdCollaudo)
                                End If
                            End If
                            ' The destination stock record uses the code of the destination as
                            ' finally resolved, after the pre-note and in-transit overrides.
                            objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objTestataLottoFase.Chiave, objMaga_Destinazione.Codice)
                            If objLottoProdotto.Chiave = 0 Then
                                'inserimento giacenza di produzione se non esiste (es. nel caso di PO che arriva in fornitura)
                                Dim KeyGiacenzaRigaProd As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objTestataLottoFase.Chiave, objTestataLottoFase.TipoLotto, _
                                                        objTestataLottoFase.LottoInterno, objTestataLottoFase.LottoEsterno, objTestataLottoFase.CodiceProdotto, objMaga_Destinazione.Codice)
                                If KeyGiacenzaRigaProd <= 0 Then
                                    Throw New Exception("er_InserisciGiacenzaLotto")
                                End If
                                ' Read back for the same reason: its Chiave and ChiaveTestataLotto
                                ' are stored on the DDT row and on the destination movements.
                                objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProd)
                            End If
                        ElseIf ChiaveLottoOrigine > 0 Then
                            ' ChiaveLottoOrigine is a stock record key. The lot used is that
                            ' record's header, so the receipt lands in the same lot in the test
                            ' and destination warehouses.
                            Dim objLottoGiacenzaDDT As FunzioniControlloQualita.GiacenzaLotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, ChiaveLottoOrigine)
                            If objLottoGiacenzaDDT.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaGiacenzaLotto")
                            End If
                            If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                                ' The test stock record is found by the origin record's header key
                                ' and the test warehouse, not by ChiaveLottoOrigine itself.
                                objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objLottoGiacenzaDDT.ChiaveTestataLotto, MagazzinoCollaudo)
                                If objLottoCollaudo.Chiave = 0 Then
                                    'inserimento giacenza di collaudo se non esiste (es. nel caso di PO che arriva in fornitura)
                                    Dim KeyGiacenzaRigaProdCollaudo As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objLottoGiacenzaDDT.ChiaveTestataLotto, objLottoGiacenzaDDT.TipoLotto, _
                                                            objLottoGiacenzaDDT.LottoInterno, objLottoGiacenzaDDT.LottoEsterno, objLottoGiacenzaDDT.CodiceProdotto, MagazzinoCollaudo)
                                    If KeyGiacenzaRigaProdCollaudo <= 0 Then
                                        Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                                    End If
                                    objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProdCollaudo)
                                End If
                            End If
                            ' A missing destination record is created with the origin header's
                            ' type, lot numbers and product code, so it mirrors the origin record
                            ' in a new warehouse.
                            objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objLottoGiacenzaDDT.ChiaveTestataLotto, objMaga_Destinazione.Codice)
                            If objLottoProdotto.Chiave = 0 Then
                                'inserimento giacenza di produzione se non esiste (es. nel caso di PO che arriva in fornitura)
                                Dim KeyGiacenzaRigaProd As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objLottoGiacenzaDDT.ChiaveTestataLotto, objLottoGiacenzaDDT.TipoLotto, _
                                                        objLottoGiacenzaDDT.LottoInterno, objLottoGiacenzaDDT.LottoEsterno, objLottoGiacenzaDDT.CodiceProdotto, objMaga_Destinazione.Codice)
                                If KeyGiacenzaRigaProd <= 0 Then
                                    Throw New Exception("er_InserisciGiacenzaLotto")
                                End If
                                objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProd)
                            End If
                        ElseIf LottoFittizio Then
                            ' The fictitious lot is looked up with empty external lot and
                            ' supplier. There is therefore one fictitious lot header per product,
                            ' shared by every supplier and DDT.
                            Dim objTestataLottoFittizio As FunzioniControlloQualita.TestataLotto = objFunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, CodiceProdotto, FunzioniControlloQualita.TipoLotto.Fittizio, "", "")

                            If objTestataLottoFittizio.Chiave = 0 Then
                                ' A new fictitious header gets DataLotto as passed, expiry 0, this
                                ' row's quantity, and no origin reference.
                                Dim KeyTestataLottoFittizio As Integer = objFunzioniControlloQualita.InserisciTestataLotto(DBdata, DBdataTran, FunzioniControlloQualita.TipoLotto.Fittizio, "", "", CodiceProdotto, "", _
                                                    DataLotto, 0, Quantita, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                If KeyTestataLottoFittizio <= 0 Then
                                    Throw New Exception("er_InserisciTestataLottoFittizio")
                                End If
                                ' InserisciTestataLotto returns only the key, so the header is
                                ' read back to give the stock inserts below its type and lot
                                ' numbers.
                                objTestataLottoFittizio = objFunzioniControlloQualita.RecuperaTestataLotto(DBdata, DBdataTran, KeyTestataLottoFittizio)
                                If objTestataLottoFittizio.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataLotto")
                                End If
                            End If

                            If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                                ' The same ensure-exists pattern as for the other lot sources,
                                ' here keyed by the fictitious header and the test warehouse.
                                objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objTestataLottoFittizio.Chiave, MagazzinoCollaudo)
                                If objLottoCollaudo.Chiave = 0 Then
                                    'inserimento giacenza di collaudo se non esiste (es. nel caso di PO che arriva in fornitura)
                                    Dim KeyGiacenzaRigaProdCollaudo As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objTestataLottoFittizio.Chiave, objTestataLottoFittizio.TipoLotto, _
                                                            objTestataLottoFittizio.LottoInterno, objTestataLottoFittizio.LottoEsterno, objTestataLottoFittizio.CodiceProdotto, MagazzinoCollaudo)
                                    If KeyGiacenzaRigaProdCollaudo <= 0 Then
                                        Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                                    End If
                                    objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProdCollaudo)
                                End If
                            End If

                            ' The destination record is looked up by the fictitious header key and
                            ' the destination code.
                            objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objTestataLottoFittizio.Chiave, objMaga_Destinazione.Codice)
                            If objLottoProdotto.Chiave = 0 Then
                                'inserimento giacenza di produzione se non esiste (es. nel caso di PO che arriva in fornitura)
                                Dim KeyGiacenzaRigaProd As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objTestataLottoFittizio.Chiave, objTestataLottoFittizio.TipoLotto, _
                                                        objTestataLottoFittizio.LottoInterno, objTestataLottoFittizio.LottoEsterno, objTestataLottoFittizio.CodiceProdotto, objMaga_Destinazione.Codice)
                                If KeyGiacenzaRigaProd <= 0 Then
                                    Throw New Exception("er_InserisciGiacenzaLotto")
                                End If
                                objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProd)
                            End If
                        Else
                            ' Starts empty. A Chiave still at 0 after the lookups below means that
                            ' no supplier lot applies.
                            Dim objTestataLottoFor As New FunzioniControlloQualita.TestataLotto

                            ' On a subcontract order, the first lot header recorded with this
                            ' order row as origin is reused. Nothing from the lookup is an error;
                            ' an empty list falls through to creating a new lot.
                            If TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                                ' Lot headers are searched by origin type OrdineTerzista with the
                                ' order row and order keys. A Nothing list counts as a read
                                ' failure, while an empty list is normal.
                                Dim ListaLottiFor As ArrayList = objFunzioniControlloQualita.RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineTerzista, ChiaveRigaOrdine, ChiaveOrdine)
                                If ListaLottiFor Is Nothing Then
                                    Throw New Exception("er_RecuperaTestateLottiDaOrigine_" & ChiaveRigaOrdine)
                                End If
                                If ListaLottiFor.Count > 0 Then
                                    ' Only the first header is taken when several share the
                                    ' origin, in whatever order RecuperaTestateLottiDaOrigine
                                    ' returns them.
                                    objTestataLottoFor = CType(ListaLottiFor(0), FunzioniControlloQualita.TestataLotto)
                                End If
                            End If

                            ' A lot is looked up or created only when the subcontract order gave
                            ' none, and only if an external lot was passed or the product is not
                            ' traceable. AndAlso binds tighter than OrElse in this condition. A
                            ' traceable product with no external lot and no subcontract lot gets
                            ' no destination stock record, and the check after this block stops
                            ' the row.
                            If objTestataLottoFor.Chiave = 0 AndAlso (objParametriProdotto.Tracciabilita AndAlso If(LottoEsterno, "").Trim() <> "" OrElse (Not objParametriProdotto.Tracciabilita)) Then
                                ' The lot type follows the order type. Rows without an order use
                                ' TipoLottoForzato.
                                Dim objTipoLotto As FunzioniControlloQualita.TipoLotto = FunzioniControlloQualita.TipoLotto.NessunOrdine
                                ' For example, a row with TipoOrdine AltriDocumenti takes
                                ' TipoLottoForzato, while a purchase order row always gets type
                                ' Acquisto, whatever was forced.
                                Select Case TipoOrdine
                                    Case TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto
                                        objTipoLotto = FunzioniControlloQualita.TipoLotto.Acquisto
                                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                                        objTipoLotto = FunzioniControlloQualita.TipoLotto.ContoLavoro
                                    Case Else
                                        objTipoLotto = TipoLottoForzato
                                End Select
                                ' The lookup key includes the supplier, so the same external lot
                                ' number from two suppliers yields two separate lots.
                                If LottoEsterno <> "" Then
                                    ' An existing header with the same product, type, external lot
                                    ' and supplier is reused, so a second delivery of the same
                                    ' supplier lot adds stock to it instead of opening a new lot.
                                    objTestataLottoFor = objFunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, CodiceProdotto, objTipoLotto, LottoEsterno, objDDT.Fornitore)
                                End If
                                If objTestataLottoFor.Chiave = 0 Then
                                    ' A new lot without an external number takes the DDT number.
                                    ' When Utility.IsDate rejects DataLotto as text, the lot takes
                                    ' the DDT date. Both changes stay local to this call.
                                    If If(LottoEsterno, "").Trim() = "" Then
                                        ' LottoEsterno is ByVal, so the DDT number used here as
                                        ' external lot is never seen by the caller.
                                        LottoEsterno = objDDT.NumeroDDT
                                    End If
                                    If Not Utility.IsDate(CStr(DataLotto)) Then
                                        DataLotto = objDDT.DataDDT
                                    End If
                                    ' The new lot header stores MagazzinoDestinazioneRiga, the DDT
                                    ' header key as origin, and the row quantity. Its row
                                    ' reference is left at 0 here.
                                    Dim KeyTestataLottoFor As Integer = objFunzioniControlloQualita.InserisciTestataLotto(DBdata, DBdataTran, objTipoLotto, LottoEsterno, objDDT.Fornitore, CodiceProdotto, _
                                                                MagazzinoDestinazioneRiga, DataLotto, DataScadenzaLotto, Quantita, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.DDTFornitore, 0, objDDT.Chiave, "")
                                    ' This insert raises the same error key as the fictitious-lot
                                    ' insert, so the log text alone does not tell the two apart.
                                    If KeyTestataLottoFor <= 0 Then
                                        Throw New Exception("er_InserisciTestataLottoFittizio")
                                    End If

                                    ' Read back so the stock inserts below receive the header's
                                    ' type and lot numbers as stored.
                                    objTestataLottoFor = objFunzioniControlloQualita.RecuperaTestataLotto(DBdata, DBdataTran, KeyTestataLottoFor)
                                    If objTestataLottoFor.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataLotto")
                                    End If
                                    ' ChiaveTestataLottoFor is set only for a lot header created
                                    ' in this call. The header has to exist before the row,
                                    ' because the row stores the lot keys. Once the row key is
                                    ' known, further down, it is written back onto this header.
                                    ChiaveTestataLottoFor = objTestataLottoFor.Chiave
                                End If
                            End If

                            ' Stock records are ensured only when some header was found or
                            ' created. Otherwise both stay empty, and the mandatory check below
                            ' stops the row.
                            If objTestataLottoFor.Chiave > 0 Then
                                If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                                    ' The test record is keyed by this header and the test
                                    ' warehouse, and the step is skipped on a pre-note.
                                    objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objTestataLottoFor.Chiave, MagazzinoCollaudo)
                                    If objLottoCollaudo.Chiave = 0 Then
                                        'inserimento giacenza di collaudo se non esiste (es. nel caso di PO che arriva in fornitura)
                                        Dim KeyGiacenzaRigaProdCollaudo As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objTestataLottoFor.Chiave, objTestataLottoFor.TipoLotto, _
                                                                objTestataLottoFor.LottoInterno, objTestataLottoFor.LottoEsterno, objTestataLottoFor.CodiceProdotto, MagazzinoCollaudo)
                                        If KeyGiacenzaRigaProdCollaudo <= 0 Then
                                            Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                                        End If
                                        objLottoCollaudo = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProdCollaudo)
                                    End If
                                End If
                                ' The destination record is keyed by this header and the resolved
                                ' destination.
                                objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objTestataLottoFor.Chiave, objMaga_Destinazione.Codice)
                                If objLottoProdotto.Chiave = 0 Then
                                    'inserimento giacenza di produzione se non esiste (es. nel caso di PO che arriva in fornitura)
                                    Dim KeyGiacenzaRigaProd As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objTestataLottoFor.Chiave, objTestataLottoFor.TipoLotto, _
                                                            objTestataLottoFor.LottoInterno, objTestataLottoFor.LottoEsterno, objTestataLottoFor.CodiceProdotto, objMaga_Destinazione.Codice)
                                    If KeyGiacenzaRigaProd <= 0 Then
                                        Throw New Exception("er_InserisciGiacenzaLotto")
                                    End If
                                    objLottoProdotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProd)
                                End If
                            End If
                        End If

                        ' Whatever the source, a destination stock record is mandatory here. A
                        ' test stock record is mandatory too, except on a pre-note.
                        If objLottoProdotto.Chiave <= 0 Then
                            ' This check is reached for every lot source, so a traceable or
                            ' entry-controlled product whose lot could not be resolved never gets
                            ' a DDT row.
                            Throw New Exception("er_InserisciGiacenzaLotto")
                        End If

                        If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla AndAlso objLottoCollaudo.Chiave <= 0 Then
                            Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                        End If
                    End If
                End If
            End If

            'inserimento riga DDT
            Dim KeyRigaDDT As Integer = 0
            ' The three inserts differ in what they take from the order. An order row supplies
            ' commessa, cost item and cost centre, overriding the passed values. A purchase row
            ' stores no source warehouse, while subcontract and no-order rows do. Without a
            ' matching order the row key is stored as 0. The lot keys are those of the destination
            ' stock, 0 when no lot was resolved.
            If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto Then
                ' Purchase row: no source warehouse is stored, and commessa, cost item and cost
                ' centre come from the order row. The company-currency price is stored, with the
                ' DDT-currency price and the rate beside it.
                KeyRigaDDT = InserisciRigaDDTFor_Dati(DBdata, DBdataTran, objDDT.Fornitore, objCausaleAcq.Codice, "", _
                        objMaga_Destinazione.Codice, CodiceProdotto, UnitaMisura, Quantita, PrezzoInValutaAzienda, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, SaldaRigaOrdine, objDDT.Chiave, objDDT.NumeroDDT, objDDT.DataDDT, _
                        FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, 0, RigaOrdine.CodiceCommessa, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, Valuta, cambio, PrezzoInValutaDDT, DescProdotto, TipoRiga, RigaOrdine.VoceDiCosto, ChiaveRigaReso, RigaOrdine.CentroDiCosto, kkit, _
                        ComportamentoCausale, ChiavePrebolla, ChiaveRigaPrebolla)
            ElseIf ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                ' Subcontract row: the source warehouse is stored, which by now is the
                ' subcontractor's, a return supplier's or a pre-note arrival warehouse.
                KeyRigaDDT = InserisciRigaDDTFor_Dati(DBdata, DBdataTran, objDDT.Fornitore, objCausaleAcq.Codice, MagazzinoProv, _
                        objMaga_Destinazione.Codice, CodiceProdotto, UnitaMisura, Quantita, PrezzoInValutaAzienda, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, SaldaRigaOrdine, objDDT.Chiave, objDDT.NumeroDDT, objDDT.DataDDT, _
                        FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, 0, RigaOrdineContoLavoro.CodiceCommessa, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, Valuta, cambio, PrezzoInValutaDDT, DescProdotto, TipoRiga, RigaOrdineContoLavoro.VoceDiCosto, ChiaveRigaReso, RigaOrdineContoLavoro.CentroDiCosto, kkit, _
                        ComportamentoCausale, ChiavePrebolla, ChiaveRigaPrebolla)
            Else
                ' No matching order: the row key is stored as 0 while ChiaveOrdine and TipoOrdine
                ' are kept as passed, and the caller's commessa, cost item and cost centre are
                ' used.
                KeyRigaDDT = InserisciRigaDDTFor_Dati(DBdata, DBdataTran, objDDT.Fornitore, objCausaleAcq.Codice, MagazzinoProv, _
                        objMaga_Destinazione.Codice, CodiceProdotto, UnitaMisura, Quantita, PrezzoInValutaAzienda, ChiaveOrdine, TipoOrdine, 0, SaldaRigaOrdine, objDDT.Chiave, objDDT.NumeroDDT, objDDT.DataDDT, _
                        FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, 0, CodiceCommessa, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, Valuta, cambio, PrezzoInValutaDDT, DescProdotto, TipoRiga, VoceDiCosto, ChiaveRigaReso, CentroDiCosto, kkit, _
                        ComportamentoCausale, ChiavePrebolla, ChiaveRigaPrebolla)
            End If
            ' Every step below references KeyRigaDDT, so a failed insert stops the row here.
            If KeyRigaDDT <= 0 Then
                Throw New Exception("er_InserisciRigaDDTFornitore_Dati")
            End If
            'inserimento nota nella riga
            If Nota.Trim <> "" Then
                ' Reached only for a non-blank note. Nota itself must not be Nothing, because Trim
                ' is called on it.
                If Not InserisciNotaRigaDDT(DBdata, DBdataTran, KeyRigaDDT, Nota) Then
                    ' The note is written in its own call after the row exists, and a failure
                    ' there stops the row like any other step.
                    Throw New Exception("er_InserisciNotaRigaDDT")
                End If
            End If
            'collegamento della testata lotto creata alla riga del DDT
            If TestataOrdineContoLavoro.Chiave <= 0 OrElse Not TestataOrdineContoLavoro.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then
                ' Writes the new row key onto the lot header created in this call, which could not
                ' be set when the header was inserted. Maintenance subcontract rows and reused
                ' lots are left unchanged.
                If (objParametriProdotto.Tracciabilita OrElse objParametriProdotto.controllaIngresso) AndAlso ChiaveTestataLottoFor > 0 Then
                    ' The filter is built as text from the integer key, so only that one lot
                    ' header can match.
                    Dim sqlWhere As New Specialized.StringCollection
                    sqlWhere.Add("CHIAVE=" & ChiaveTestataLottoFor)
                    ' Anything other than exactly one updated lot header aborts the row.
                    If Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_head", KeyRigaDDT, "CHIAVERIGARIFERIMENTOORIGINE", sqlWhere) <> 1 Then
                        Throw New Exception("er_CHIAVERIGARIFERIMENTOORIGINE")
                    End If
                End If
            End If

            'inserimento movimenti magazzino prebolla
            Dim PrezzoMerce As Decimal = PrezzoInValutaAzienda
            ' AzzeraPrezziMovMaga sets the value of this row's goods movements to 0, while the DDT
            ' row keeps its prices. Component and packaging movements are always posted at 0.
            If AzzeraPrezziMovMaga Then
                PrezzoMerce = 0
            End If
            Dim ChiaveMovimentoScarico As Integer = 0
            ' On pre-note confirmation the goods are first unloaded from the pre-note's arrival
            ' warehouse. ChiaveMovimentoScarico keeps that unload's key, and every load movement
            ' below passes it as its linked movement, so this unload must be written before them.
            ' Without a pre-note it stays 0.
            If RigaPrebolla.Chiave > 0 Then
                ' Starts as an empty record, whose zero keys the unload passes when no lot
                ' applies.
                Dim objLottoPreb As New FunzioniControlloQualita.GiacenzaLotto
                ' A lot is carried into the transit warehouse only when ChiaveLottoOrigine was
                ' given, and its stock record there is created when missing. In every other case
                ' the unload carries lot keys of 0, because objLottoPreb stays a new, empty
                ' instance.
                If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale AndAlso Not FlagServizio Then
                    If TestataOrdineContoLavoro.Chiave <= 0 OrElse Not TestataOrdineContoLavoro.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then
                        If objParametriProdotto.Tracciabilita OrElse objParametriProdotto.controllaIngresso Then
                            If ChiaveLottoOrigine > 0 Then
                                ' The origin stock record is read again here, because the lot
                                ' resolution above did not keep it for this step.
                                Dim objLottoGiacenzaDDT As FunzioniControlloQualita.GiacenzaLotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, ChiaveLottoOrigine)
                                If objLottoGiacenzaDDT.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaGiacenzaLotto")
                                End If
                                ' The transit record is keyed by the origin lot's header and the
                                ' pre-note arrival warehouse, which is where the pre-note loaded
                                ' the goods.
                                objLottoPreb = objFunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, objLottoGiacenzaDDT.ChiaveTestataLotto, objMaga_Origine.Codice)
                                If objLottoPreb.Chiave = 0 Then
                                    ' Created when the arrival warehouse has no record of this lot
                                    ' yet, using the origin record's lot data.
                                    Dim KeyGiacenzaRigaProdCollaudo As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, objLottoGiacenzaDDT.ChiaveTestataLotto, objLottoGiacenzaDDT.TipoLotto, _
                                                            objLottoGiacenzaDDT.LottoInterno, objLottoGiacenzaDDT.LottoEsterno, objLottoGiacenzaDDT.CodiceProdotto, objMaga_Origine.Codice)
                                    If KeyGiacenzaRigaProdCollaudo <= 0 Then
                                        Throw New Exception("er_InserisciGiacenzaLotto")
                                    End If
                                    ' Read back so the unload can carry both the record key and
                                    ' its header key.
                                    objLottoPreb = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, KeyGiacenzaRigaProdCollaudo)
                                End If
                            End If
                        End If
                    End If
                End If

                ' The location is the default receiving location of the transit warehouse for this
                ' product.
                Dim MagaUbicazione As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Origine.Codice, _
                                   CodiceProdotto, objMaga_Origine.UbicazioneDefaultRicezione)

                ' The unload posts the row quantity at PrezzoMerce on DataMovimenti and references
                ' this DDT and row. It always uses order type ContoLavoro with the subcontract row
                ' fields, which stay those of the empty instance on a purchase order or without an
                ' order.
                ChiaveMovimentoScarico = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                  objMaga_Origine, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScaricoConfermaPrebolla, _
                                                  UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, _
                                                  objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, RigaOrdineContoLavoro.ChiaveOrdine, _
                                                  RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine, _
                                                  TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, _
                                                  TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, 0, "", 0, objLottoPreb.Chiave, objLottoPreb.ChiaveTestataLotto, 0, NotaMovMaga, _
                                                  RigaOrdineContoLavoro.Magazzino, MagaUbicazione, 0)
                ' Without the unload the loads would have no linked movement, so a failed insert
                ' stops the row.
                If ChiaveMovimentoScarico <= 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_ScaricoTransitoPrebolla")
                End If
            End If

            ' Stock posting for normal, non-service rows. The branches are: no order
            ' (AltriDocumenti), purchase order row, non-maintenance subcontract order row, and
            ' everything else in the final Else.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale AndAlso (Not FlagServizio) Then
                ' AltriDocumenti is the no-order type. Rows of other types whose order row key is
                ' 0 fall to the final Else branch instead.
                If TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti Then
                    ' Without order, the goods go to the test warehouse when receipt checking is
                    ' enabled for the product. This applies only if the causal is not a customer
                    ' or supplier return and not a pre-note, and the material has arrived or the
                    ' header is not an in-transit one.
                    If objParametriProdotto.ControlloQualita_RicezioneAcquisto <> FunzioniControlloQualita.TipoControlloAbilitato.NonAbilitato _
                        AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente _
                        AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore _
                        AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt _
                        AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla _
                        AndAlso (objDDT.MaterialeInEntrata = 0 OrElse objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.ArrivoConfermato) Then

                        ' The location is the test warehouse's default receiving location for this
                        ' product.
                        Dim MagaUbicazione As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMagazzinoCO.Codice, _
                                    CodiceProdotto, objMagazzinoCO.UbicazioneDefaultRicezione)

                        ' An explicit ComportamentoCausale from the caller wins; otherwise it is
                        ' derived from the causal.
                        Dim ComportamentoCausaleInt As FunzioniMagazzino.ComportamentoCausale = ComportamentoCausale
                        ' For example, NonImpostato with a RicezioneMerceGratuita causal gives
                        ' RicezioneMerceGratuita. ResoContoVisione is not among the exclusions
                        ' above, so with checking enabled its goods come here as
                        ' RicezioneMerceFornitore and no supplier-warehouse unload is posted for
                        ' it.
                        If ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.NonImpostato Then
                            Select Case objCausaleAcq.TipoCausale
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita
                                Case Else
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceFornitore
                            End Select
                        End If
                        ' The load goes to the test warehouse with the test lot and is linked to
                        ' the pre-note unload when there is one.
                        Dim KeyMovimentoCO As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                            objMagazzinoCO, CodiceProdotto, ComportamentoCausaleInt, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                            objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                            ChiaveMovimentoScarico, Prodotto.VoceDiCosto, 0, objLottoCollaudo.Chiave, objLottoCollaudo.ChiaveTestataLotto, 0, NotaMovMaga, "", MagaUbicazione, 0)

                        ' The movement key is needed below to attach the quality check, so a
                        ' failed insert stops the row before any check exists.
                        If KeyMovimentoCO <= 0 Then
                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                        End If
                        'associazione del controllo qualità al movimento magazzino
                        If objControllaFreePass Then
                            ' ChiaveControlloQLotto ends up holding either the reused check or the
                            ' new one, and both paths feed the same link and close steps.
                            Dim ChiaveControlloQLotto As Integer = 0
                            ' The open check is looked up by the test stock record and the
                            ' supplier-receipt control type.
                            Dim objControlloQualitaLotti As FunzioniControlloQualita.ControlloQualitaLotti = _
                                    objFunzioniControlloQualita.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBdata, DBdataTran, objLottoCollaudo.Chiave, FunzioniControlloQualita.TipoControllo.RiceFornitore)

                            ' An existing check is reused only while it has no result and its plan
                            ' is FreePass. A check already decided, or with another plan, leads to
                            ' a new one.
                            If objControlloQualitaLotti.Chiave > 0 AndAlso objControlloQualitaLotti.Esito = "" AndAlso objControlloQualitaLotti.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                ' Reusing the open check means several receipts into the same test
                                ' lot accumulate on one FreePass check rather than creating one
                                ' check per row.
                                ChiaveControlloQLotto = objControlloQualitaLotti.Chiave

                                Dim NumeroControllo As String = objControlloQualitaLotti.NumeroControllo
                                Dim DataControllo As Integer = objControlloQualitaLotti.DataControllo
                                Dim Descrizione As String = objControlloQualitaLotti.Descrizione
                                Dim FaseControllo As String = objControlloQualitaLotti.FaseControllo
                                Dim LivelloIspezione As String = objControlloQualitaLotti.LivelloIspezione
                                Dim AQL As Decimal = objControlloQualitaLotti.AQL
                                ' The lot quantity grows by this row. For example, an open check
                                ' on 40 plus a row of 10 is rewritten with 50. Every other field
                                ' is written back unchanged.
                                Dim QuantitaLotto As Decimal = objControlloQualitaLotti.QuantitaLotto + Quantita
                                Dim QuantitaDaControllare As Decimal = objControlloQualitaLotti.QuantitaDaControllare
                                Dim QuantitaControllata As Decimal = objControlloQualitaLotti.QuantitaControllata
                                Dim QuantitaDifettosa As Decimal = objControlloQualitaLotti.QuantitaDifettosa
                                Dim PercDifetti As Decimal = objControlloQualitaLotti.PercDifetti
                                Dim Respinti As Decimal = objControlloQualitaLotti.Respinti
                                Dim Esito As String = objControlloQualitaLotti.Esito
                                Dim Osservazione As String = objControlloQualitaLotti.Osservazione
                                Dim NotaOsservazione As String = objControlloQualitaLotti.NotaOsservazione
                                Dim Azione As FunzioniControlloQualita.TipoAzioneCorrettiva = objControlloQualitaLotti.Azione
                                Dim MagazzinoDestinazioneControlloQ As String = objControlloQualitaLotti.MagazzinoDestinazione
                                Dim StatoControllo As String = objControlloQualitaLotti.StatoControllo
                                Dim Dipendente As String = objControlloQualitaLotti.Dipendente
                                Dim TipoControllo As FunzioniControlloQualita.TipoControllo = objControlloQualitaLotti.TipoControllo
                                Dim NotaControllo As String = objControlloQualitaLotti.Nota
                                ' Every field read above is written back unchanged except
                                ' QuantitaLotto, so this call acts here as a quantity increment on
                                ' the open check.
                                If Not objFunzioniControlloQualita.ModificaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQLotto, NumeroControllo, DataControllo, _
                                Descrizione, FaseControllo, LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, QuantitaControllata, _
                                QuantitaDifettosa, PercDifetti, Respinti, Esito, Osservazione, NotaOsservazione, Azione, MagazzinoDestinazioneControlloQ, _
                                StatoControllo, Dipendente, TipoControllo, NotaControllo) Then
                                    Throw New Exception("er_ModificaControlloQualitaLotti_" & objControlloQualitaLotti.Chiave)
                                End If
                            Else
                                ' A new check covers only this row's quantity. It uses the
                                ' destination warehouse as its target, the movements date, and a
                                ' description built from the product and internal lot.
                                Dim NumeroControllo As String = "Controllo ricezione merce prodotto: " & objParametriProdotto.CodiceProdotto & " lotto n. " & objLottoCollaudo.LottoInterno
                                ' The new check is dated with DataMovimenti and uses the FreePass
                                ' plan. Its remaining numeric arguments are 0 and its text fields
                                ' empty.
                                ChiaveControlloQLotto = objFunzioniControlloQualita.InserisciControlloQualitaLotti(DBdata, DBdataTran, objLottoCollaudo.ChiaveTestataLotto, objLottoCollaudo.Chiave, objDDT.DataMovimenti, _
                                    NumeroControllo, "", "", 0, Quantita, 0, objMaga_Destinazione.Codice, FunzioniControlloQualita.TipoControllo.RiceFornitore, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                If ChiaveControlloQLotto <= 0 Then
                                    Throw New Exception("er_InserisciControlloQualitaLotti")
                                End If
                            End If
                            ' The movement gets CHIAVECONTROLLOQ only afterwards, because the
                            ' check key does not exist yet when the movement is inserted.
                            Dim sqlWhere As New Specialized.StringCollection
                            sqlWhere.Add("CHIAVE=" & KeyMovimentoCO)
                            ' The movement record must point at the check. Anything other than one
                            ' updated movement aborts.
                            If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", ChiaveControlloQLotto, "CHIAVECONTROLLOQ", sqlWhere) <> 1 Then
                                Throw New Exception("er_CHIAVECONTROLLOQ")
                            End If

                            ' The check is closed straight away with the fixed result code "A01",
                            ' Login.ElementoCollegato and the movements date, so no manual
                            ' inspection is left pending.
                            If Not objFunzioniControlloQualita.SettaEsitoControlloQualitaLotti(DBdataRead, DBdata, DBdataTran, ChiaveControlloQLotto, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDT.DataMovimenti) Then
                                Throw New Exception("er_SettaEsitoControlloQualitaLotti")
                            End If
                        End If
                    Else
                        ' Reached when checking is off for the product, the causal is a customer
                        ' or supplier return or a pre-note, or in-transit material is not yet
                        ' confirmed. The load goes to the destination's default receiving
                        ' location.
                        Dim MagaUbicazione As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                    CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)
                        ' With an explicit behaviour the goods are loaded directly into the
                        ' destination. No return handling and no supplier-warehouse unload happen
                        ' in this branch.
                        If ComportamentoCausale <> FunzioniMagazzino.ComportamentoCausale.NonImpostato Then
                            ' This load carries the destination stock lot, not the test one, and
                            ' is linked to the pre-note unload when there is one.
                            Dim ChiaveInsMovimentoMerce As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                objMaga_Destinazione, CodiceProdotto, ComportamentoCausale, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                ChiaveMovimentoScarico, Prodotto.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, "", MagaUbicazione, 0)

                            If ChiaveInsMovimentoMerce <= 0 Then
                                Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                            End If
                            'associazione impiego lotti fornitore
                            If objParametriProdotto.Tracciabilita Then
                                ' Traceable products record which supplier lots went into this
                                ' receipt, one pick per entry whose product matches this row.
                                ' Entries for other products are skipped. KeyRigaDDT is passed
                                ' both as pick destination and as row reference.
                                If ListaPrelieviDaTerzista IsNot Nothing AndAlso ListaPrelieviDaTerzista.Count > 0 Then
                                    ' Each matching pick must point at an existing stock record.
                                    ' The first broken pick stops the row.
                                    For Each prelievo As FunzioniControlloQualita.Prelievo In ListaPrelieviDaTerzista
                                        If prelievo.CodiceProdotto = CodiceProdotto Then
                                            Dim objLottoFor As FunzioniControlloQualita.GiacenzaLotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, prelievo.ChiaveLottoPrelievo)
                                            ' A pick pointing at a missing stock record stops the
                                            ' row.
                                            If objLottoFor.Chiave <= 0 Then
                                                Throw New Exception("er_RecuraTestataLotto")
                                            End If
                                            ' FlagLFittizio tells InserisciPrelievo whether the
                                            ' picked stock belongs to a fictitious lot.
                                            Dim FlagLFittizio As Boolean = (objLottoFor.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio)
                                            ' Pick type PrelievoDaTerzista, with quantity, date
                                            ' and warehouse taken from the pick itself rather than
                                            ' from this row.
                                            Dim ChiavePrelievo As Integer = objFunzioniControlloQualita.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, _
                                                                                                                          FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzista, _
                                                                                                                          KeyRigaDDT, FlagLFittizio, objLottoFor.Chiave, _
                                                                                                                          prelievo.CodiceProdotto, prelievo.Quantita, prelievo.DataPrelievo, prelievo.Magazzino, 0, 0, KeyRigaDDT)
                                            If ChiavePrelievo <= 0 Then
                                                Throw New Exception("er_InserisciPrelievo")
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            ' Without an explicit behaviour it is derived from the causal.
                            ' Supplier returns, invoiced supplier returns and conto-visione
                            ' returns also set FlagReso.
                            Dim FlagReso As Boolean = False
                            ' For example, RicezioneResoForFatt maps to RicezioneResoFornitore and
                            ' sets FlagReso, while ResoContoVisione maps to RicezioneResoCliente
                            ' and also sets FlagReso.
                            Dim ComportamentoCausaleInt As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.NonImpostato
                            Select Case objCausaleAcq.TipoCausale
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore, FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoFornitore
                                    FlagReso = True
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                                    FlagReso = True
                                Case Else
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceFornitore
                            End Select
                            ' The load into the destination is posted first in every case, whether
                            ' or not the row is a return.
                            Dim ChiaveInsMovimentoMerce As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                objMaga_Destinazione, CodiceProdotto, ComportamentoCausaleInt, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                                objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                                ChiaveMovimentoScarico, Prodotto.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, "", MagaUbicazione, 0)

                            If ChiaveInsMovimentoMerce <= 0 Then
                                Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                            End If
                            ' Returns. A traceable product with a non-empty pick list records the
                            ' supplier lots used and posts nothing else. Otherwise the same
                            ' quantity is unloaded without lot from MagazzinoProv, the supplier
                            ' warehouse set at the top for these causals.
                            If FlagReso Then
                                'associazione impiego lotti fornitore
                                If objParametriProdotto.Tracciabilita AndAlso ListaPrelieviDaTerzista IsNot Nothing AndAlso ListaPrelieviDaTerzista.Count > 0 Then
                                    For Each prelievo As FunzioniControlloQualita.Prelievo In ListaPrelieviDaTerzista
                                        ' Picks for other product codes are ignored for this row.
                                        If prelievo.CodiceProdotto = CodiceProdotto Then
                                            Dim objLottoFor As FunzioniControlloQualita.GiacenzaLotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, prelievo.ChiaveLottoPrelievo)
                                            If objLottoFor.Chiave <= 0 Then
                                                Throw New Exception("er_RecuraTestataLotto")
                                            End If
                                            Dim FlagLFittizio As Boolean = (objLottoFor.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio)
                                            Dim ChiavePrelievo As Integer = objFunzioniControlloQualita.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, _
                                                                                                                          FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzista, _
                                                                                                                          KeyRigaDDT, FlagLFittizio, objLottoFor.Chiave, _
                                                                                                                          prelievo.CodiceProdotto, prelievo.Quantita, prelievo.DataPrelievo, prelievo.Magazzino, 0, 0, KeyRigaDDT)
                                            If ChiavePrelievo <= 0 Then
                                                Throw New Exception("er_InserisciPrelievo")
                                            End If
                                        End If
                                    Next
                                Else
                                    'Gestione dello scarico dal magazzino del fornitore in c/reso o c/riparazione
                                    Dim ChiaveInsMovimentoScaricoFornitore As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                        MagazzinoProv, Prodotto.Codice, FunzioniMagazzino.ComportamentoCausale.ScaricoPerResoFornitore, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                        objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                        0, Prodotto.VoceDiCosto, 0, 0, 0, 0, NotaMovMaga, "", "", 0)

                                    ' The supplier-warehouse unload has no linked movement, no lot
                                    ' and no location, and is posted at the same PrezzoMerce as
                                    ' the load.
                                    If ChiaveInsMovimentoScaricoFornitore <= 0 Then
                                        Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                    End If
                                End If
                            End If
                        End If
                    End If

                    'inserimento collegamenti tra componente e quella del prodotto finito
                    If Not InserisciRiferimentiCommessa(DBdata, DBdataTran, KeyRigaDDT, Prodotto, CodiceCommessa, ChiaveStazione, CreaComponenteInCommessa, Quantita, UnitaMisura, ChiaveOrdine, ChiaveRigaOrdine, TipoOrdine, objDDT) Then
                        ' Links the row to the commessa and station. Its failure stops the row
                        ' like any other step.
                        Throw New Exception("er_Inserisciri_" & objDDT.NumeroDDT)
                    End If

                    'Legame della commessa sulla riga ddt fornitore x la notifica all'ufficio costi in caso di componente extra
                    Dim objListaRicRigaOrdineLink As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(DBdata, DBdataTran, KeyRigaDDT, objDDT.Chiave, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno)
                    ' Requests linked to this DDT row. Each one's remaining quantity is allocated
                    ' over the movements available for the product, in the order returned, and
                    ' applied as request progress.
                    For Each objRicRigaOrdineLink As FunzioniRichieste.RichiestaRigaOrdineLegame In objListaRicRigaOrdineLink
                        ' The request is read inside the transaction, with its note returned as
                        ' plain text.
                        Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, objRicRigaOrdineLink.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        ' Remaining is competence minus already received. For example, competence
                        ' 10 with 4 received leaves 6, and available movements of 5 and 3 then
                        ' allocate 5 and 1.
                        Dim QuantitaDaBollattare As Double = objRicRigaOrdineLink.Competenza - objRichiesta.QuantitaRicevuta
                        ' A competence already covered, or over-covered, skips the request without
                        ' an error.
                        If QuantitaDaBollattare > 0 Then
                            ' The list is read again for each request, after the progress of the
                            ' requests before it has been written.
                            Dim objMovimentiDisponibili As List(Of FunzioniMagazzino.MovimentoDisponibilePerPrelievo) = objFunzioniMagazzino.RecuperaMovimentiDisponibiliPerPrelievo(DBdata, DBdataTran, CodiceProdotto, "", False)
                            For Each objAssegnameto As FunzioniMagazzino.MovimentoDisponibilePerPrelievo In objMovimentiDisponibili
                                ' The request type decides the allocation rule. Types other than
                                ' sales and commessa allocate nothing.
                                Select Case objRichiesta.TipoRichiesta
                                    Case FunzioniRichieste.TipoRichiesta.PerVendita
                                        ' For example, 6 still to cover and a movement with 5
                                        ' available allocates 5, leaving 1 for the next movement.
                                        Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare, objAssegnameto.QuantitaDisponibile)
                                        ' The scan stops at the first movement with nothing
                                        ' available; later movements are not looked at.
                                        If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                        QuantitaDaBollattare -= QuantitaPrelievo_Bollato
                                        ' Progress is written once per allocated movement, so one
                                        ' request can get several progress entries from a single
                                        ' row.
                                        If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                            QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine) Then _
                                            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                        If QuantitaDaBollattare <= 0 Then Exit For
                                    Case FunzioniRichieste.TipoRichiesta.PerCommessa
                                        Dim ChiaveMovimentoPrelievo As Integer = 0
                                        ' The destination's default receiving location, computed
                                        ' again before the load below with the same arguments.
                                        Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                                                        CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)

                                        ' The allocated movement is read in full only to compare
                                        ' its order row with ChiaveRigaOrdine.
                                        Dim objMovimentoAssociato As FunzioniMagazzino.MovimentoMagazzino = objFunzioniMagazzino.RecuperaMovimentoMagazzino(DBdata, DBdataTran, objAssegnameto.ChiaveMovimento)
                                        Dim ProcedeElaborazione As Boolean = True
                                        ' When an order row is known, only movements of that same
                                        ' order row are allocated to a commessa request. Others
                                        ' are skipped without stopping the scan.
                                        If ChiaveRigaOrdine <> 0 AndAlso objMovimentoAssociato.ChiaveRigaOrdine <> ChiaveRigaOrdine Then
                                            ProcedeElaborazione = False
                                        End If
                                        If ProcedeElaborazione Then
                                            ' Same allocation arithmetic as for sales requests. A
                                            ' movement with nothing available ends the scan.
                                            Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare, objAssegnameto.QuantitaDisponibile)
                                            If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                            QuantitaDaBollattare -= QuantitaPrelievo_Bollato
                                            ' Declared inside the loop, so each allocation starts
                                            ' from 0 and only the progress call below can set it.
                                            Dim QuantitaOrdinata_1 As Decimal
                                            If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                            QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine, False, QuantitaOrdinata_1, False) Then _
                                            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                            If objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerCommessa Then
                                                ' Depending on how the order type loads the
                                                ' commessa, the quantity reported back is also
                                                ' loaded onto it. The load movement is linked to the
                                                ' allocated movement and the commessa detail.
                                                Dim objModalitaCaricamento As FunzioniCommessa.ModalitaCaricoInCommessa = objFunzioniCommessa.CalcolaModalitaCaricamentoQtaInCommessa(TipoOrdine)
                                                If objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaOrdinato OrElse _
                                                    objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaResiduo Then
                                                    ' QuantitaOrdinata_1 starts at 0, so nothing is
                                                    ' loaded unless the progress call above set it.
                                                    If QuantitaOrdinata_1 > 0 Then
                                                        MagazzinoUbicazione_1 = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                                                CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)

                                                        ' The commessa load posts QuantitaOrdinata_1 rather
                                                        ' than the allocated quantity, carries no DDT
                                                        ' reference, uses type AltroDocumento, and links the
                                                        ' request's commessa, detail and allocated movement.
                                                        ' RigaOrdine is the empty instance here, so its cost
                                                        ' item is blank.
                                                        ChiaveMovimentoPrelievo = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                            objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa, _
                                                            UnitaMisura, QuantitaOrdinata_1, PrezzoMerce, objDDT.DataMovimenti, "", _
                                                            "", 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.AltroDocumento, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, _
                                                            objRichiesta.CodiceCommessa, objRichiesta.ChiaveDettaglioRigaCommessa, objAssegnameto.ChiaveMovimento, RigaOrdine.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, "", MagazzinoUbicazione_1, objRichiesta.ChiaveDettaglioRigaCommessa)

                                                        If ChiaveMovimentoPrelievo <= 0 Then
                                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                                        End If
                                                    End If
                                                End If
                                                ' The descriptive fields of the commessa detail are
                                                ' refreshed for every allocation, whether or not a
                                                ' load movement was posted.
                                                If Not objFunzioniCommessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True, _
                                                objRichiesta.ChiaveDettaglioRigaCommessa, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) Then
                                                    ' A failed refresh of the commessa detail stops the
                                                    ' row.
                                                    Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                                                End If
                                            End If
                                            ' The scan stops once the remaining quantity is
                                            ' covered; the next request then starts its own scan.
                                            If QuantitaDaBollattare <= 0 Then Exit For
                                        End If
                                End Select
                            Next
                        End If
                    Next
                ElseIf TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto AndAlso ChiaveRigaOrdine > 0 Then
                    ' A purchase row with a commessa posts a single load into the destination.
                    ' There is no test warehouse and no free pass, even when checking is enabled.
                    ' This load happens on a pre-note too, but the request progress after it does
                    ' not.
                    If If(RigaOrdine.CodiceCommessa, "").Trim() <> "" Then
                        ' The destination's default receiving location for this product.
                        Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                           CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)
                        ' The movement carries the full order references and the order row's
                        ' commessa, cost item and warehouse, and is linked to the pre-note unload
                        ' when there is one.
                        Dim ChiaveMovimento As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdinePerCommessa, UnitaMisura, Quantita, PrezzoMerce, _
                                objDDT.DataMovimenti, Riferimento, objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, _
                                TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, ChiaveOrdine, ChiaveRigaOrdine, TestataOrdine.NumeroOrdine, _
                                TestataOrdine.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, RigaOrdine.CodiceCommessa, 0, _
                                ChiaveMovimentoScarico, RigaOrdine.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdine.Magazzino, MagazzinoUbicazione_1, 0)
                        If ChiaveMovimento <= 0 Then
                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                        End If
                        If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                            'caso di interfaccia da ricezione merce a cui corrisponde un legame ordine BC/richiesta
                            Dim ListaRicRigaOrdineLink As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto)
                            ' Here requests are found through the order row, not the DDT row. Only
                            ' movements of the request's own commessa are considered.
                            For Each RicRigaOrdineLink As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRicRigaOrdineLink
                                ' Each request is read fresh inside the transaction.
                                Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RicRigaOrdineLink.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                                ' Remaining is competence minus received, with no cap on the
                                ' request quantity, unlike the non-commessa purchase branch
                                ' further down.
                                Dim QuantitaDaBollattare_1 As Double = RicRigaOrdineLink.Competenza - objRichiesta.QuantitaRicevuta
                                If QuantitaDaBollattare_1 > 0 Then
                                    ' Only movements of the request's commessa are offered, and
                                    ' they are filtered again by order row below.
                                    Dim objMovimentiDisponibili As List(Of FunzioniMagazzino.MovimentoDisponibilePerPrelievo) = objFunzioniMagazzino.RecuperaMovimentiDisponibiliPerPrelievo(DBdata, DBdataTran, CodiceProdotto, objRichiesta.CodiceCommessa, False)
                                    For Each objAssegnameto As FunzioniMagazzino.MovimentoDisponibilePerPrelievo In objMovimentiDisponibili
                                        Dim objMovimentoAssociato As FunzioniMagazzino.MovimentoMagazzino = objFunzioniMagazzino.RecuperaMovimentoMagazzino(DBdata, DBdataTran, objAssegnameto.ChiaveMovimento)
                                        Dim ProcedeElaborazione As Boolean = True
                                        ' Movements from other order rows are skipped without
                                        ' ending the scan.
                                        If ChiaveRigaOrdine <> 0 AndAlso objMovimentoAssociato.ChiaveRigaOrdine <> ChiaveRigaOrdine Then
                                            ProcedeElaborazione = False
                                        End If
                                        If ProcedeElaborazione Then
                                            ' For example, 3 remaining and a movement with 10
                                            ' available allocates 3, and the scan ends after the
                                            ' progress update.
                                            Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare_1, objAssegnameto.QuantitaDisponibile)
                                            If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                            QuantitaDaBollattare_1 -= QuantitaPrelievo_Bollato

                                            Dim QuantitaOrdinata_1 As Decimal
                                            ' The ordered quantity comes back in
                                            ' QuantitaOrdinata_1 and decides whether a commessa
                                            ' load follows.
                                            If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                            QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine, False, QuantitaOrdinata_1, False) Then _
                                            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                            If objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerCommessa Then
                                                ' The loading mode follows the purchase order type.
                                                Dim objModalitaCaricamento As FunzioniCommessa.ModalitaCaricoInCommessa = objFunzioniCommessa.CalcolaModalitaCaricamentoQtaInCommessa(TipoOrdine)
                                                If objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaOrdinato OrElse _
                                                    objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaResiduo Then
                                                    If QuantitaOrdinata_1 > 0 Then
                                                        MagazzinoUbicazione_1 = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                                                CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)

                                                        ' The same commessa load as in the no-order branch,
                                                        ' but here the cost item comes from the real order
                                                        ' row.
                                                        Dim ChiaveMovimentoPrelievo As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                            objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa, _
                                                            UnitaMisura, QuantitaOrdinata_1, PrezzoMerce, objDDT.DataMovimenti, "", _
                                                            "", 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.AltroDocumento, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, _
                                                            objRichiesta.CodiceCommessa, objRichiesta.ChiaveDettaglioRigaCommessa, objAssegnameto.ChiaveMovimento, RigaOrdine.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, "", MagazzinoUbicazione_1, objRichiesta.ChiaveDettaglioRigaCommessa)

                                                        If ChiaveMovimentoPrelievo <= 0 Then
                                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                                        End If
                                                    End If
                                                End If
                                                ' Refreshed for every allocation, with the purchase
                                                ' order and row keys.
                                                If Not objFunzioniCommessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True, _
                                                objRichiesta.ChiaveDettaglioRigaCommessa, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) Then
                                                    Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                                                End If
                                            End If
                                            ' The scan ends once this request is covered.
                                            If QuantitaDaBollattare_1 <= 0 Then Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Else
                        ' A pre-note on a purchase row without commessa posts no movement and
                        ' updates no request in this branch.
                        If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                            ' The pre-note is excluded by the enclosing test rather than here.
                            ' ResoContoVisione is not among the exclusions, so with checking
                            ' enabled it goes to the test warehouse.
                            If objParametriProdotto.ControlloQualita_RicezioneAcquisto <> FunzioniControlloQualita.TipoControlloAbilitato.NonAbilitato _
                                AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente _
                                AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore _
                                AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt _
                                AndAlso (objDDT.MaterialeInEntrata = 0 OrElse objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.ArrivoConfermato) Then

                                ' The test warehouse's default receiving location.
                                Dim MagaUbicazione As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMagazzinoCO.Codice, _
                                            CodiceProdotto, objMagazzinoCO.UbicazioneDefaultRicezione)

                                ' The caller's ComportamentoCausale is not consulted in this
                                ' branch.
                                Dim ComportamentoCausaleInt As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.NonImpostato
                                Select Case objCausaleAcq.TipoCausale
                                    Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente
                                    Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita
                                    Case Else
                                        ' In this branch the caller's ComportamentoCausale is not
                                        ' used. The default for a purchase order is
                                        ' AcquistoConOrdine.
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine
                                End Select
                                ' The test-warehouse load carries the purchase order references,
                                ' the order row's cost item and warehouse, and the test stock lot.
                                Dim KeyMovimentoCO As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                    objMagazzinoCO, CodiceProdotto, ComportamentoCausaleInt, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                    objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, ChiaveOrdine, ChiaveRigaOrdine, TestataOrdine.NumeroOrdine, TestataOrdine.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                    ChiaveMovimentoScarico, RigaOrdine.VoceDiCosto, 0, objLottoCollaudo.Chiave, objLottoCollaudo.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdine.Magazzino, MagaUbicazione, 0)

                                ' The movement key is needed to link the check, so a failed insert
                                ' stops here.
                                If KeyMovimentoCO <= 0 Then
                                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                End If
                                'associazione del controllo qualità al movimento magazzino
                                If objControllaFreePass Then
                                    ' Open-check reuse and the closing result work as in the
                                    ' no-order branch, with the supplier-receipt control type.
                                    Dim ChiaveControlloQLotto As Integer = 0
                                    Dim objControlloQualitaLotti As FunzioniControlloQualita.ControlloQualitaLotti = _
                                            objFunzioniControlloQualita.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBdata, DBdataTran, objLottoCollaudo.Chiave, FunzioniControlloQualita.TipoControllo.RiceFornitore)

                                    ' A check that already has a result, or has a plan other than
                                    ' FreePass, leads to a new check covering this row only.
                                    If objControlloQualitaLotti.Chiave > 0 AndAlso objControlloQualitaLotti.Esito = "" AndAlso objControlloQualitaLotti.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                        ChiaveControlloQLotto = objControlloQualitaLotti.Chiave

                                        Dim NumeroControllo As String = objControlloQualitaLotti.NumeroControllo
                                        Dim DataControllo As Integer = objControlloQualitaLotti.DataControllo
                                        Dim Descrizione As String = objControlloQualitaLotti.Descrizione
                                        Dim FaseControllo As String = objControlloQualitaLotti.FaseControllo
                                        Dim LivelloIspezione As String = objControlloQualitaLotti.LivelloIspezione
                                        Dim AQL As Decimal = objControlloQualitaLotti.AQL
                                        ' For example, an open check of 25 and a row of 5 is
                                        ' rewritten with 30.
                                        Dim QuantitaLotto As Decimal = objControlloQualitaLotti.QuantitaLotto + Quantita
                                        Dim QuantitaDaControllare As Decimal = objControlloQualitaLotti.QuantitaDaControllare
                                        Dim QuantitaControllata As Decimal = objControlloQualitaLotti.QuantitaControllata
                                        Dim QuantitaDifettosa As Decimal = objControlloQualitaLotti.QuantitaDifettosa
                                        Dim PercDifetti As Decimal = objControlloQualitaLotti.PercDifetti
                                        Dim Respinti As Decimal = objControlloQualitaLotti.Respinti
                                        Dim Esito As String = objControlloQualitaLotti.Esito
                                        Dim Osservazione As String = objControlloQualitaLotti.Osservazione
                                        Dim NotaOsservazione As String = objControlloQualitaLotti.NotaOsservazione
                                        Dim Azione As FunzioniControlloQualita.TipoAzioneCorrettiva = objControlloQualitaLotti.Azione
                                        Dim MagazzinoDestinazioneControlloQ As String = objControlloQualitaLotti.MagazzinoDestinazione
                                        Dim StatoControllo As String = objControlloQualitaLotti.StatoControllo
                                        Dim Dipendente As String = objControlloQualitaLotti.Dipendente
                                        Dim TipoControllo As FunzioniControlloQualita.TipoControllo = objControlloQualitaLotti.TipoControllo
                                        Dim NotaControllo As String = objControlloQualitaLotti.Nota
                                        ' Only QuantitaLotto differs from the values read; all
                                        ' else is written back.
                                        If Not objFunzioniControlloQualita.ModificaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQLotto, NumeroControllo, DataControllo, _
                                        Descrizione, FaseControllo, LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, QuantitaControllata, _
                                        QuantitaDifettosa, PercDifetti, Respinti, Esito, Osservazione, NotaOsservazione, Azione, MagazzinoDestinazioneControlloQ, _
                                        StatoControllo, Dipendente, TipoControllo, NotaControllo) Then
                                            Throw New Exception("er_ModificaControlloQualitaLotti_" & objControlloQualitaLotti.Chiave)
                                        End If
                                    Else
                                        Dim NumeroControllo As String = "Controllo ricezione merce prodotto: " & objParametriProdotto.CodiceProdotto & " lotto n. " & objLottoCollaudo.LottoInterno
                                        ' A new check with the same fixed values as in the other
                                        ' branches.
                                        ChiaveControlloQLotto = objFunzioniControlloQualita.InserisciControlloQualitaLotti(DBdata, DBdataTran, objLottoCollaudo.ChiaveTestataLotto, objLottoCollaudo.Chiave, objDDT.DataMovimenti, _
                                            NumeroControllo, "", "", 0, Quantita, 0, objMaga_Destinazione.Codice, FunzioniControlloQualita.TipoControllo.RiceFornitore, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                        If ChiaveControlloQLotto <= 0 Then
                                            Throw New Exception("er_InserisciControlloQualitaLotti")
                                        End If
                                    End If
                                    Dim sqlWhere As New Specialized.StringCollection
                                    sqlWhere.Add("CHIAVE=" & KeyMovimentoCO)
                                    ' Exactly one movement must take the check key.
                                    If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", ChiaveControlloQLotto, "CHIAVECONTROLLOQ", sqlWhere) <> 1 Then
                                        Throw New Exception("er_CHIAVECONTROLLOQ")
                                    End If

                                    ' Closed at once with result A01, through DBdataRead and the
                                    ' transaction.
                                    If Not objFunzioniControlloQualita.SettaEsitoControlloQualitaLotti(DBdataRead, DBdata, DBdataTran, ChiaveControlloQLotto, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDT.DataMovimenti) Then
                                        Throw New Exception("er_SettaEsitoControlloQualitaLotti")
                                    End If
                                End If
                            Else
                                ' Direct load into the destination when checking is off, the
                                ' causal is a customer or supplier return, or in-transit material
                                ' is not confirmed yet.
                                Dim MagaUbicazione As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                            CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)
                                ' For example, RicezioneDaCliente maps to RicezioneMerceCliente,
                                ' while an ordinary receipt falls to AcquistoConOrdine rather than
                                ' RicezioneMerceFornitore.
                                Dim FlagReso As Boolean = False
                                Dim ComportamentoCausaleInt As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.NonImpostato
                                Select Case objCausaleAcq.TipoCausale
                                    Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente
                                    Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita
                                    Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                                    Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore, FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoFornitore
                                        FlagReso = True
                                    Case FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                                        FlagReso = True
                                    Case Else
                                        ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine
                                End Select
                                ' The load carries the purchase order references and the
                                ' destination stock lot.
                                Dim ChiaveInsMovimentoMerce As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                    objMaga_Destinazione, CodiceProdotto, ComportamentoCausaleInt, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                                    objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, ChiaveOrdine, ChiaveRigaOrdine, TestataOrdine.NumeroOrdine, TestataOrdine.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                                    ChiaveMovimentoScarico, RigaOrdine.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdine.Magazzino, MagaUbicazione, 0)

                                If ChiaveInsMovimentoMerce <= 0 Then
                                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                End If
                                ' Return causals on a purchase order also handle the supplier
                                ' side.
                                If FlagReso Then
                                    'associazione impiego lotti fornitore
                                    If objParametriProdotto.Tracciabilita AndAlso ListaPrelieviDaTerzista IsNot Nothing Then
                                        ' Returns on a purchase order: any non-Nothing pick list
                                        ' for a traceable product is used, even an empty one. The
                                        ' supplier-warehouse unload runs only when the list is
                                        ' Nothing or the product is not traceable.
                                        For Each prelievo As FunzioniControlloQualita.Prelievo In ListaPrelieviDaTerzista
                                            ' Picks for other product codes are ignored for this
                                            ' row.
                                            If prelievo.CodiceProdotto = CodiceProdotto Then
                                                Dim objLottoFor As FunzioniControlloQualita.GiacenzaLotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, prelievo.ChiaveLottoPrelievo)
                                                If objLottoFor.Chiave <= 0 Then
                                                    Throw New Exception("er_RecuraTestataLotto")
                                                End If
                                                Dim FlagLFittizio As Boolean = (objLottoFor.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio)
                                                Dim ChiavePrelievo As Integer = objFunzioniControlloQualita.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, _
                                                                                                                              FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzista, _
                                                                                                                              KeyRigaDDT, FlagLFittizio, objLottoFor.Chiave, _
                                                                                                                              prelievo.CodiceProdotto, prelievo.Quantita, prelievo.DataPrelievo, prelievo.Magazzino, 0, 0, KeyRigaDDT)
                                                If ChiavePrelievo <= 0 Then
                                                    Throw New Exception("er_InserisciPrelievo")
                                                End If
                                            End If
                                        Next
                                    Else
                                        'Gestione dello scarico dal magazzino del fornitore in c/reso o c/riparazione
                                        Dim ChiaveInsMovimentoScaricoFornitore As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                            MagazzinoProv, Prodotto.Codice, FunzioniMagazzino.ComportamentoCausale.ScaricoPerResoFornitore, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                            objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                            0, Prodotto.VoceDiCosto, 0, 0, 0, 0, NotaMovMaga, "", "", 0)

                                        If ChiaveInsMovimentoScaricoFornitore <= 0 Then
                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                        End If
                                    End If
                                End If
                            End If
                            'caso di interfaccia da ricezione merce a cui corrisponde un legame ordine BC/richiesta
                            Dim ListaRicRigaOrdineLink As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto)
                            For Each RicRigaOrdineLink As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRicRigaOrdineLink
                                Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RicRigaOrdineLink.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                                ' Only sales requests progress here. Commessa requests on a
                                ' purchase row without commessa are left alone.
                                If objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
                                    ' For example, competence 10, request quantity 8 and 5
                                    ' received gives Min(10, 3) = 3.
                                    Dim QuantitaDaBollattare_1 As Double = Math.Min(RicRigaOrdineLink.Competenza, objRichiesta.Quantita - objRichiesta.QuantitaRicevuta)
                                    If QuantitaDaBollattare_1 > 0 Then
                                        ' Movements are read for the request's own commessa.
                                        Dim objMovimentiDisponibili As List(Of FunzioniMagazzino.MovimentoDisponibilePerPrelievo) = objFunzioniMagazzino.RecuperaMovimentiDisponibiliPerPrelievo(DBdata, DBdataTran, CodiceProdotto, objRichiesta.CodiceCommessa, False)
                                        For Each objAssegnameto As FunzioniMagazzino.MovimentoDisponibilePerPrelievo In objMovimentiDisponibili
                                            Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare_1, objAssegnameto.QuantitaDisponibile)
                                            ' The first movement with nothing available ends the
                                            ' scan.
                                            If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                            QuantitaDaBollattare_1 -= QuantitaPrelievo_Bollato

                                            ' Progress is called without the extra arguments, so
                                            ' no ordered quantity comes back and nothing is loaded
                                            ' onto a commessa.
                                            If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                            QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine) Then _
                                            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                            ' The scan ends once the request is covered.
                                            If QuantitaDaBollattare_1 <= 0 Then Exit For
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                ElseIf TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro AndAlso ChiaveRigaOrdine > 0 AndAlso Not TestataOrdineContoLavoro.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then
                    ' A subcontract row tied to a production phase goes to the test warehouse when
                    ' subcontract receipt checking is enabled, the material has arrived and the
                    ' row is not a pre-note. Otherwise it goes straight to the destination. Both
                    ' movements carry a blank cost item.
                    If RigaOrdineContoLavoro.ChiaveOrdineProduzione > 0 AndAlso RigaOrdineContoLavoro.ChiaveFaseProduzione > 0 Then
                        ' For example, an in-transit header whose arrival is not confirmed sends
                        ' the goods straight to the destination even with checking enabled.
                        If (objDDT.MaterialeInEntrata = 0 OrElse objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.ArrivoConfermato) AndAlso _
                            objParametriProdotto.ControlloQualita_RicezioneContoLavoro <> FunzioniControlloQualita.TipoControlloAbilitato.NonAbilitato AndAlso _
                            objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                            ' The test warehouse's default receiving location.
                            Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMagazzinoCO.Codice, _
                                CodiceProdotto, objMagazzinoCO.UbicazioneDefaultRicezione)

                            ' Checks on subcontract receipts use the RiceTerzista type. The
                            ' open-check lookup below uses the same type, so checks of supplier
                            ' receipts are never reused here.
                            Dim ChiaveMovimentoCO As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                objMagazzinoCO, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, RigaOrdineContoLavoro.ChiaveOrdine, _
                                RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                ChiaveMovimentoScarico, "", 0, objLottoCollaudo.Chiave, objLottoCollaudo.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdineContoLavoro.Magazzino, MagazzinoUbicazione_1, 0)
                            ' The check below needs this key, so a failed insert stops here.
                            If ChiaveMovimentoCO <= 0 Then
                                Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                            End If

                            'associazione del controllo qualità al movimento magazzino
                            If objControllaFreePass Then
                                ' ChiaveControlloQLottiDDT ends up holding the reused or the new
                                ' check.
                                Dim ChiaveControlloQLottiDDT As Integer = 0
                                Dim objControlloQualitaLotti As FunzioniControlloQualita.ControlloQualitaLotti = _
                                        objFunzioniControlloQualita.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBdata, DBdataTran, objLottoCollaudo.Chiave, FunzioniControlloQualita.TipoControllo.RiceTerzista)

                                ' Reuse rule as elsewhere: an open check without result on the
                                ' FreePass plan.
                                If objControlloQualitaLotti.Chiave > 0 AndAlso objControlloQualitaLotti.Esito = "" AndAlso objControlloQualitaLotti.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                    ChiaveControlloQLottiDDT = objControlloQualitaLotti.Chiave

                                    Dim NumeroControllo As String = objControlloQualitaLotti.NumeroControllo
                                    Dim DataControllo As Integer = objControlloQualitaLotti.DataControllo
                                    Dim Descrizione As String = objControlloQualitaLotti.Descrizione
                                    Dim FaseControllo As String = objControlloQualitaLotti.FaseControllo
                                    Dim LivelloIspezione As String = objControlloQualitaLotti.LivelloIspezione
                                    Dim AQL As Decimal = objControlloQualitaLotti.AQL
                                    ' The lot quantity grows by this row; all other fields are
                                    ' kept.
                                    Dim QuantitaLotto As Decimal = objControlloQualitaLotti.QuantitaLotto + Quantita
                                    Dim QuantitaDaControllare As Decimal = objControlloQualitaLotti.QuantitaDaControllare
                                    Dim QuantitaControllata As Decimal = objControlloQualitaLotti.QuantitaControllata
                                    Dim QuantitaDifettosa As Decimal = objControlloQualitaLotti.QuantitaDifettosa
                                    Dim PercDifetti As Decimal = objControlloQualitaLotti.PercDifetti
                                    Dim Respinti As Decimal = objControlloQualitaLotti.Respinti
                                    Dim Esito As String = objControlloQualitaLotti.Esito
                                    Dim Osservazione As String = objControlloQualitaLotti.Osservazione
                                    Dim NotaOsservazione As String = objControlloQualitaLotti.NotaOsservazione
                                    Dim Azione As FunzioniControlloQualita.TipoAzioneCorrettiva = objControlloQualitaLotti.Azione
                                    Dim MagazzinoDestinazioneControlloQ As String = objControlloQualitaLotti.MagazzinoDestinazione
                                    Dim StatoControllo As String = objControlloQualitaLotti.StatoControllo
                                    Dim Dipendente As String = objControlloQualitaLotti.Dipendente
                                    Dim TipoControllo As FunzioniControlloQualita.TipoControllo = objControlloQualitaLotti.TipoControllo
                                    Dim NotaControllo As String = objControlloQualitaLotti.Nota
                                    ' Only the quantity differs in the rewrite.
                                    If Not objFunzioniControlloQualita.ModificaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQLottiDDT, NumeroControllo, DataControllo, _
                                    Descrizione, FaseControllo, LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, QuantitaControllata, _
                                    QuantitaDifettosa, PercDifetti, Respinti, Esito, Osservazione, NotaOsservazione, Azione, MagazzinoDestinazioneControlloQ, _
                                    StatoControllo, Dipendente, TipoControllo, NotaControllo) Then
                                        Throw New Exception("er_ModificaControlloQualitaLotti_" & objControlloQualitaLotti.Chiave)
                                    End If
                                Else
                                    Dim NumeroControllo As String = "Controllo ricezione merce prodotto: " & objParametriProdotto.CodiceProdotto & " lotto n. " & objLottoCollaudo.LottoInterno
                                    ' A new RiceTerzista check covering only this row and
                                    ' targeting the destination warehouse.
                                    ChiaveControlloQLottiDDT = objFunzioniControlloQualita.InserisciControlloQualitaLotti(DBdata, DBdataTran, objLottoCollaudo.ChiaveTestataLotto, objLottoCollaudo.Chiave, objDDT.DataMovimenti, _
                                        NumeroControllo, "", "", 0, Quantita, 0, objMaga_Destinazione.Codice, FunzioniControlloQualita.TipoControllo.RiceTerzista, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                    If ChiaveControlloQLottiDDT <= 0 Then
                                        Throw New Exception("er_InserisciControlloQualitaLotti")
                                    End If
                                End If
                                Dim sqlWhere As New Specialized.StringCollection
                                sqlWhere.Add("CHIAVE=" & ChiaveMovimentoCO)
                                ' Exactly one movement must take the check key.
                                If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", ChiaveControlloQLottiDDT, "CHIAVECONTROLLOQ", sqlWhere) <> 1 Then
                                    Throw New Exception("er_CHIAVECONTROLLOQ")
                                End If

                                ' Closed at once with result A01.
                                If Not objFunzioniControlloQualita.SettaEsitoControlloQualitaLotti(DBdataRead, DBdata, DBdataTran, ChiaveControlloQLottiDDT, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDT.DataMovimenti) Then
                                    Throw New Exception("er_SettaEsitoControlloQualitaLotti")
                                End If
                            End If
                        Else
                            ' The destination's default receiving location for the direct load.
                            Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)

                            ' Load into the destination with the destination stock lot and the
                            ' subcontract order references.
                            Dim ChiaveInsMovimentoMerce As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, RigaOrdineContoLavoro.ChiaveOrdine, _
                                RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                ChiaveMovimentoScarico, "", 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdineContoLavoro.Magazzino, MagazzinoUbicazione_1, 0)
                            If ChiaveInsMovimentoMerce <= 0 Then
                                Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                            End If
                        End If
                    Else
                        ' A subcontract row with a commessa is loaded straight into the
                        ' destination, even on a pre-note. Requests linked through the order row
                        ' then progress with the same rules as on purchase orders.
                        If If(RigaOrdineContoLavoro.CodiceCommessa, "").Trim() <> "" Then
                            ' Commessa rows on a subcontract order never use the test warehouse,
                            ' whatever the checking setting.
                            Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                               CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)
                            ' The movement uses RicezioneMerceTerzistaPerCommessa with the order
                            ' row's commessa, cost item and warehouse, linked to the pre-note
                            ' unload when there is one.
                            Dim ChiaveMovimento As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                    objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzistaPerCommessa, UnitaMisura, Quantita, PrezzoMerce, _
                                    objDDT.DataMovimenti, Riferimento, objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, _
                                    TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, ChiaveOrdine, ChiaveRigaOrdine, TestataOrdineContoLavoro.NumeroOrdine, _
                                    TestataOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, RigaOrdineContoLavoro.CodiceCommessa, 0, _
                                    ChiaveMovimentoScarico, RigaOrdineContoLavoro.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdineContoLavoro.Magazzino, MagazzinoUbicazione_1, 0)
                            If ChiaveMovimento <= 0 Then
                                Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                            End If
                            'caso di interfaccia da ricezione merce a cui corrisponde un legame ordine BC/richiesta
                            Dim ListaRicRigaOrdineLink As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro)
                            ' Requests are found through the subcontract order row.
                            For Each RicRigaOrdineLink As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRicRigaOrdineLink
                                Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RicRigaOrdineLink.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                                ' Remaining is competence minus received, as in the purchase
                                ' commessa branch.
                                Dim QuantitaDaBollattare_1 As Double = RicRigaOrdineLink.Competenza - objRichiesta.QuantitaRicevuta
                                If QuantitaDaBollattare_1 > 0 Then
                                    ' Only movements of the request's commessa are offered. No
                                    ' order-row filter applies here, unlike the purchase commessa
                                    ' branch.
                                    Dim objMovimentiDisponibili As List(Of FunzioniMagazzino.MovimentoDisponibilePerPrelievo) = objFunzioniMagazzino.RecuperaMovimentiDisponibiliPerPrelievo(DBdata, DBdataTran, CodiceProdotto, objRichiesta.CodiceCommessa, False)
                                    For Each objAssegnameto As FunzioniMagazzino.MovimentoDisponibilePerPrelievo In objMovimentiDisponibili
                                        ' For example, 4 remaining with movements of 3 and 2
                                        ' available allocates 3 and then 1.
                                        Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare_1, objAssegnameto.QuantitaDisponibile)
                                        If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                        QuantitaDaBollattare_1 -= QuantitaPrelievo_Bollato

                                        Dim QuantitaOrdinata_1 As Decimal
                                        ' The ordered quantity comes back in QuantitaOrdinata_1.
                                        If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                        QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine, False, QuantitaOrdinata_1, False) Then _
                                        Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                        If objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerCommessa Then
                                            ' The loading mode follows the subcontract order type.
                                            Dim objModalitaCaricamento As FunzioniCommessa.ModalitaCaricoInCommessa = objFunzioniCommessa.CalcolaModalitaCaricamentoQtaInCommessa(TipoOrdine)
                                            If objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaOrdinato OrElse _
                                                objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaResiduo Then
                                                If QuantitaOrdinata_1 > 0 Then
                                                    MagazzinoUbicazione_1 = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                                            CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)
                                                    ' Commessa load with the subcontract row's cost
                                                    ' item.
                                                    Dim ChiaveMovimentoPrelievo As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                        objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa, _
                                                        UnitaMisura, QuantitaOrdinata_1, PrezzoMerce, objDDT.DataMovimenti, "", _
                                                        "", 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.AltroDocumento, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, _
                                                        objRichiesta.CodiceCommessa, objRichiesta.ChiaveDettaglioRigaCommessa, objAssegnameto.ChiaveMovimento, RigaOrdineContoLavoro.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, "", MagazzinoUbicazione_1, objRichiesta.ChiaveDettaglioRigaCommessa)
                                                    If ChiaveMovimentoPrelievo <= 0 Then
                                                        Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                                    End If
                                                End If
                                            End If
                                            ' Refreshed for every allocation with the subcontract
                                            ' order and row keys.
                                            If Not objFunzioniCommessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True, _
                                            objRichiesta.ChiaveDettaglioRigaCommessa, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) Then
                                                Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                                            End If
                                        End If
                                        If QuantitaDaBollattare_1 <= 0 Then Exit For
                                    Next
                                End If
                            Next
                        Else
                            ' A subcontract row without phase or commessa follows the same
                            ' test-warehouse or direct split. Only sales requests progress
                            ' afterwards.
                            If (objDDT.MaterialeInEntrata = 0 OrElse objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.ArrivoConfermato) AndAlso _
                                objParametriProdotto.ControlloQualita_RicezioneContoLavoro <> FunzioniControlloQualita.TipoControlloAbilitato.NonAbilitato AndAlso _
                                objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                                ' Test-warehouse load for plain subcontract rows.
                                Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMagazzinoCO.Codice, _
                                    CodiceProdotto, objMagazzinoCO.UbicazioneDefaultRicezione)

                                ' Unlike the phase branch, this load passes the order row's cost
                                ' item.
                                Dim ChiaveMovimentoCO As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                    objMagazzinoCO, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                    objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, ChiaveOrdine, _
                                    ChiaveRigaOrdine, TestataOrdineContoLavoro.NumeroOrdine, TestataOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                    ChiaveMovimentoScarico, RigaOrdineContoLavoro.VoceDiCosto, 0, objLottoCollaudo.Chiave, objLottoCollaudo.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdineContoLavoro.Magazzino, MagazzinoUbicazione_1, 0)
                                If ChiaveMovimentoCO <= 0 Then
                                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                End If

                                'associazione del controllo qualità al movimento magazzino
                                If objControllaFreePass Then
                                    ' Holds the reused or new RiceTerzista check.
                                    Dim ChiaveControlloQLottiDDT As Integer = 0
                                    Dim objControlloQualitaLotti As FunzioniControlloQualita.ControlloQualitaLotti = _
                                            objFunzioniControlloQualita.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBdata, DBdataTran, objLottoCollaudo.Chiave, FunzioniControlloQualita.TipoControllo.RiceTerzista)

                                    ' Reused only when open, without result and on the FreePass
                                    ' plan.
                                    If objControlloQualitaLotti.Chiave > 0 AndAlso objControlloQualitaLotti.Esito = "" AndAlso objControlloQualitaLotti.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                        ChiaveControlloQLottiDDT = objControlloQualitaLotti.Chiave

                                        Dim NumeroControllo As String = objControlloQualitaLotti.NumeroControllo
                                        Dim DataControllo As Integer = objControlloQualitaLotti.DataControllo
                                        Dim Descrizione As String = objControlloQualitaLotti.Descrizione
                                        Dim FaseControllo As String = objControlloQualitaLotti.FaseControllo
                                        Dim LivelloIspezione As String = objControlloQualitaLotti.LivelloIspezione
                                        Dim AQL As Decimal = objControlloQualitaLotti.AQL
                                        ' For example, an open check of 12 plus a row of 8 is
                                        ' rewritten with 20.
                                        Dim QuantitaLotto As Decimal = objControlloQualitaLotti.QuantitaLotto + Quantita
                                        Dim QuantitaDaControllare As Decimal = objControlloQualitaLotti.QuantitaDaControllare
                                        Dim QuantitaControllata As Decimal = objControlloQualitaLotti.QuantitaControllata
                                        Dim QuantitaDifettosa As Decimal = objControlloQualitaLotti.QuantitaDifettosa
                                        Dim PercDifetti As Decimal = objControlloQualitaLotti.PercDifetti
                                        Dim Respinti As Decimal = objControlloQualitaLotti.Respinti
                                        Dim Esito As String = objControlloQualitaLotti.Esito
                                        Dim Osservazione As String = objControlloQualitaLotti.Osservazione
                                        Dim NotaOsservazione As String = objControlloQualitaLotti.NotaOsservazione
                                        Dim Azione As FunzioniControlloQualita.TipoAzioneCorrettiva = objControlloQualitaLotti.Azione
                                        Dim MagazzinoDestinazioneControlloQ As String = objControlloQualitaLotti.MagazzinoDestinazione
                                        Dim StatoControllo As String = objControlloQualitaLotti.StatoControllo
                                        Dim Dipendente As String = objControlloQualitaLotti.Dipendente
                                        Dim TipoControllo As FunzioniControlloQualita.TipoControllo = objControlloQualitaLotti.TipoControllo
                                        Dim NotaControllo As String = objControlloQualitaLotti.Nota
                                        ' Only the quantity differs in the rewrite.
                                        If Not objFunzioniControlloQualita.ModificaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQLottiDDT, NumeroControllo, DataControllo, _
                                        Descrizione, FaseControllo, LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, QuantitaControllata, _
                                        QuantitaDifettosa, PercDifetti, Respinti, Esito, Osservazione, NotaOsservazione, Azione, MagazzinoDestinazioneControlloQ, _
                                        StatoControllo, Dipendente, TipoControllo, NotaControllo) Then
                                            Throw New Exception("er_ModificaControlloQualitaLotti_" & objControlloQualitaLotti.Chiave)
                                        End If
                                    Else
                                        Dim NumeroControllo As String = "Controllo ricezione merce prodotto: " & objParametriProdotto.CodiceProdotto & " lotto n. " & objLottoCollaudo.LottoInterno
                                        ' A new check covering only this row.
                                        ChiaveControlloQLottiDDT = objFunzioniControlloQualita.InserisciControlloQualitaLotti(DBdata, DBdataTran, objLottoCollaudo.ChiaveTestataLotto, objLottoCollaudo.Chiave, objDDT.DataMovimenti, _
                                            NumeroControllo, "", "", 0, Quantita, 0, objMaga_Destinazione.Codice, FunzioniControlloQualita.TipoControllo.RiceTerzista, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                        If ChiaveControlloQLottiDDT <= 0 Then
                                            Throw New Exception("er_InserisciControlloQualitaLotti")
                                        End If
                                    End If
                                    Dim sqlWhere As New Specialized.StringCollection
                                    sqlWhere.Add("CHIAVE=" & ChiaveMovimentoCO)
                                    ' Exactly one movement must take the check key.
                                    If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", ChiaveControlloQLottiDDT, "CHIAVECONTROLLOQ", sqlWhere) <> 1 Then
                                        Throw New Exception("er_CHIAVECONTROLLOQ")
                                    End If

                                    ' Closed at once with result A01.
                                    If Not objFunzioniControlloQualita.SettaEsitoControlloQualitaLotti(DBdataRead, DBdata, DBdataTran, ChiaveControlloQLottiDDT, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDT.DataMovimenti) Then
                                        Throw New Exception("er_SettaEsitoControlloQualitaLotti")
                                    End If
                                End If
                            Else
                                ' The destination's default receiving location.
                                Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                    CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)

                                ' Direct load with the order row's cost item and the destination
                                ' stock lot.
                                Dim ChiaveInsMovimentoMerce As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                    objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                    objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, ChiaveOrdine, _
                                    ChiaveRigaOrdine, TestataOrdineContoLavoro.NumeroOrdine, TestataOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                    ChiaveMovimentoScarico, RigaOrdineContoLavoro.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, RigaOrdineContoLavoro.Magazzino, MagazzinoUbicazione_1, 0)
                                If ChiaveInsMovimentoMerce <= 0 Then
                                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                End If
                            End If
                            'caso di interfaccia da ricezione merce a cui corrisponde un legame ordine BC/richiesta
                            Dim ListaRicRigaOrdineLink As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro)
                            ' Requests linked through the subcontract order row.
                            For Each RicRigaOrdineLink As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRicRigaOrdineLink
                                Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RicRigaOrdineLink.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                                ' Only sales requests progress; commessa requests are left alone
                                ' in this branch.
                                If objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
                                    ' Sales requests here consider available movements of any
                                    ' commessa.
                                    Dim QuantitaDaBollattare_1 As Double = RicRigaOrdineLink.Competenza - objRichiesta.QuantitaRicevuta
                                    If QuantitaDaBollattare_1 > 0 Then
                                        Dim objMovimentiDisponibili As List(Of FunzioniMagazzino.MovimentoDisponibilePerPrelievo) = objFunzioniMagazzino.RecuperaMovimentiDisponibiliPerPrelievo(DBdata, DBdataTran, CodiceProdotto, "", False)
                                        For Each objAssegnameto As FunzioniMagazzino.MovimentoDisponibilePerPrelievo In objMovimentiDisponibili
                                            ' For example, 7 remaining with movements of 4 and 0
                                            ' allocates 4 and stops at the empty one, leaving 3
                                            ' uncovered by this row.
                                            Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare_1, objAssegnameto.QuantitaDisponibile)
                                            If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                            QuantitaDaBollattare_1 -= QuantitaPrelievo_Bollato

                                            'prosecuzione solo se esiste qta bollabile
                                            If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                            QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine) Then _
                                            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                            ' The scan ends once the request is covered.
                                            If QuantitaDaBollattare_1 <= 0 Then Exit For
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' Subcontract components are unloaded once per delivery. This happens either
                    ' on the pre-note itself or on an ordinary DDT that is not confirming a
                    ' pre-note. A confirmation skips this whole block, since the pre-note already
                    ' did it.
                    If objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla OrElse (objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla AndAlso TestataPrebolla.Chiave = 0) Then
                        'scarico da magazzino FOR/Cliente dei componenti di Fase associati alla Riga di OC
                        If RigaOrdineContoLavoro.DistinteRiga IsNot Nothing AndAlso RigaOrdineContoLavoro.DistinteRiga.Count > 0 Then
                            ' The BOM lines are read again from the database rather than taken
                            ' from the order row, which is only used to see whether any exist.
                            Dim ListaComponenti As ArrayList = objFunzioniOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrdineContoLavoro.Chiave, "")
                            ' Each BOM line is processed in the order returned, and a failure on
                            ' any line stops the row.
                            For Each DistintaRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In ListaComponenti
                                Dim Prodotto_comp As FunzioniProdotti.Prodotto = Nothing
                                ' Components share the product cache with the main row, but here
                                ' the product is read through DBdata and the transaction rather
                                ' than DBdataRead.
                                If Not HashProdotti Is Nothing Then
                                    If HashProdotti.ContainsKey(DistintaRigaOrdineContoLavoro.Prodotto.Trim) Then
                                        Prodotto_comp = CType(HashProdotti(DistintaRigaOrdineContoLavoro.Prodotto.Trim), FunzioniProdotti.Prodotto)
                                    Else
                                        Prodotto_comp = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.Prodotto.Trim, False, False)
                                        If If(Prodotto_comp.Codice, "").Trim = "" Then
                                            Throw New Exception("er_PrelevaProdotto_" & DistintaRigaOrdineContoLavoro.Prodotto.Trim)
                                        End If
                                        ' Cached under the trimmed code.
                                        HashProdotti.Add(DistintaRigaOrdineContoLavoro.Prodotto.Trim, Prodotto_comp)
                                    End If
                                Else
                                    ' Without a cache, the existence check still applies.
                                    Prodotto_comp = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.Prodotto.Trim, False, False)
                                    If If(Prodotto_comp.Codice, "").Trim = "" Then
                                        Throw New Exception("er_PrelevaProdotto_" & DistintaRigaOrdineContoLavoro.Prodotto.Trim)
                                    End If
                                End If

                                ' Quality parameters of the component. As for the main product,
                                ' there is no existence check.
                                Dim parametriComp As New FunzioniProdotti.ParametriControlloQualita
                                If Not HashParametriCQ Is Nothing Then
                                    If HashParametriCQ.ContainsKey(DistintaRigaOrdineContoLavoro.Prodotto.Trim) Then
                                        parametriComp = CType(HashParametriCQ(DistintaRigaOrdineContoLavoro.Prodotto.Trim), FunzioniProdotti.ParametriControlloQualita)
                                    Else
                                        parametriComp = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.Prodotto.Trim)
                                        ' Cached under the trimmed code, like the product.
                                        HashParametriCQ.Add(DistintaRigaOrdineContoLavoro.Prodotto.Trim, parametriComp)
                                    End If
                                Else
                                    parametriComp = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.Prodotto.Trim)
                                End If

                                ' The initial MagazzinoProv value is always replaced. The
                                ' component warehouse is the one associated with the subcontractor
                                ' entity for this BOM line's warehouse, and when none exists the
                                ' row fails.
                                Dim MagaComponente As String = MagazzinoProv
                                ' The subcontractor entity is resolved from the subcontract row's
                                ' supplier, with type Entita.
                                Dim objFunzioniElementi As New FunzioniElementi(Login)
                                Dim fornitore As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementiDipendenti(DBdata, DBdataTran, RigaOrdineContoLavoro.Fornitore, FunzioniMagazzino.TipologiaElemento.Entita)
                                If If(fornitore.Codice, "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementiDipendenti_" & RigaOrdineContoLavoro.Fornitore)
                                End If
                                ' The warehouse associated with that entity for the BOM line's
                                ' warehouse code.
                                Dim objMagazzinoRecuperoA As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaMazzinoDaElementoAssociato(DBdata, DBdataTran, fornitore.Tipo, fornitore.Codice, DistintaRigaOrdineContoLavoro.Magazzino, False, Nothing)
                                ' A BOM warehouse with no associated warehouse stops the row.
                                If objMagazzinoRecuperoA.Codice.IsEmpty Then
                                    Throw New Exception("er_RecuperaMazzinoDaElementoAssociato_" & fornitore.Tipo & "_" & fornitore.Codice)
                                End If
                                ' MagaComponente is used for both the return and the consumption
                                ' movements of this component.
                                MagaComponente = objMagazzinoRecuperoA.Codice

                                ' Components coming back from the subcontractor. The quantity is
                                ' coefficient times received quantity, converted into the product
                                ' unit when the technical unit differs, then rounded to 2
                                ' decimals. For example, coefficient 0.5 and 12 received give 6;
                                ' with a unit ratio of 2.5 that becomes 15.00.
                                If DistintaRigaOrdineContoLavoro.Recupero Then
                                    ' Coefficient times received quantity, converted to Decimal.
                                    Dim QuantitaImPrelevata As Decimal = CDec(DistintaRigaOrdineContoLavoro.Coefficiente * Quantita)
                                    If Prodotto_comp.UnitaMisuraTecnica <> Prodotto_comp.UnitaMisura Then
                                        ' The quantity is multiplied by RapportoUnitaMisura only
                                        ' when the technical unit differs from the product unit.
                                        QuantitaImPrelevata = CDec(QuantitaImPrelevata * Prodotto_comp.RapportoUnitaMisura)
                                    End If
                                    ' Math.Round on a Decimal with no mode rounds half to even, so
                                    ' 2.345 becomes 2.34 and 2.355 becomes 2.36.
                                    QuantitaImPrelevata = System.Math.Round(QuantitaImPrelevata, 2)

                                    If parametriComp.Tracciabilita Then
                                        ' A traceable component gets a fresh production lot on
                                        ' every return, named "Rec. " plus the order number. It
                                        ' has a stock record in the BOM line's warehouse, and the
                                        ' return movement carries that lot. Non-traceable
                                        ' components are moved without lot.
                                        Dim ChiaveTestataLottoRecupero As Integer = objFunzioniControlloQualita.InserisciTestataLotto(DBdata, DBdataTran, FunzioniControlloQualita.TipoLotto.Produzione, _
                                                                                             "Rec. " & RigaOrdineContoLavoro.NumeroOrdine, "", DistintaRigaOrdineContoLavoro.Prodotto, _
                                                                                             DistintaRigaOrdineContoLavoro.Magazzino, objDDT.DataMovimenti, 0, QuantitaImPrelevata, _
                                                                                             FunzioniControlloQualita.TipoRiferimentoOrigineLotto.DDTFornitore, KeyRigaDDT, objDDT.Chiave, "")
                                        ' A key of 0 or less means the recovery lot header was not
                                        ' created.
                                        If ChiaveTestataLottoRecupero <= 0 Then
                                            Throw New Exception("er_ChiaveTestataLottoRecupero")
                                        End If
                                        ' Read back for its internal and external lot numbers and
                                        ' product.
                                        Dim objTestataLottoRecupero As FunzioniControlloQualita.TestataLotto = objFunzioniControlloQualita.RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestataLottoRecupero)
                                        If objTestataLottoRecupero.Chiave <= 0 Then
                                            Throw New Exception("er_TestataLottoRecupero")
                                        End If
                                        ' The stock record is placed in the BOM line's warehouse,
                                        ' not in MagaComponente.
                                        Dim ChiaveGiacenzLottoRecupero As Integer = objFunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, _
                                                                                                                       ChiaveTestataLottoRecupero, FunzioniControlloQualita.TipoLotto.Produzione, _
                                                                                                                       objTestataLottoRecupero.LottoInterno, objTestataLottoRecupero.LottoEsterno, _
                                                                                                                       objTestataLottoRecupero.CodiceProdotto, DistintaRigaOrdineContoLavoro.Magazzino)
                                        If ChiaveGiacenzLottoRecupero <= 0 Then
                                            Throw New Exception("er_ChiaveGiacenzaLottoRecupero")
                                        End If

                                        ' Posts RecuperoComponentiDaTerzista on MagaComponente at
                                        ' price 0 with the new lot. It references the subcontract
                                        ' order and passes MagazzinoProv and the BOM line's
                                        ' commessa detail.
                                        Dim ChiaveScaricoComponenteA As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                     MagaComponente, DistintaRigaOrdineContoLavoro.Prodotto, FunzioniMagazzino.ComportamentoCausale.RecuperoComponentiDaTerzista, _
                                                     DistintaRigaOrdineContoLavoro.UnitaMisura, QuantitaImPrelevata, 0, objDDT.DataMovimenti, "FORNITORE", objDDT.Fornitore, _
                                                     objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, RigaOrdineContoLavoro.ChiaveOrdine, _
                                                     RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, _
                                                     "", 0, "", 0, 0, "", 0, ChiaveGiacenzLottoRecupero, objTestataLottoRecupero.Chiave, 0, NotaMovMaga, MagazzinoProv, "", DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                        If ChiaveScaricoComponenteA <= 0 Then
                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                        End If
                                    Else
                                        ' The same return movement, without lot keys.
                                        Dim ChiaveScaricoComponenteA As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                     MagaComponente, DistintaRigaOrdineContoLavoro.Prodotto, FunzioniMagazzino.ComportamentoCausale.RecuperoComponentiDaTerzista, _
                                                     DistintaRigaOrdineContoLavoro.UnitaMisura, QuantitaImPrelevata, 0, objDDT.DataMovimenti, "FORNITORE", objDDT.Fornitore, _
                                                     objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, RigaOrdineContoLavoro.ChiaveOrdine, _
                                                     RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, _
                                                     "", 0, "", 0, 0, "", 0, 0, 0, 0, NotaMovMaga, MagazzinoProv, "", DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                        If ChiaveScaricoComponenteA <= 0 Then
                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                        End If
                                    End If
                                Else
                                    'Componente fisicamente impiegato dal terzista
                                    If parametriComp.Tracciabilita AndAlso Not ListaPrelieviScaricoComponentiTerzista Is Nothing Then
                                        ' Components the subcontractor actually used. A traceable
                                        ' component with a pick list records only the picks for
                                        ' this component code, each against the BOM line key, and
                                        ' posts no stock movement. Picks for other codes are
                                        ' ignored here.
                                        For Each prelievo As FunzioniControlloQualita.Prelievo In ListaPrelieviScaricoComponentiTerzista
                                            ' Only picks for this BOM product code are recorded.
                                            If prelievo.CodiceProdotto = DistintaRigaOrdineContoLavoro.Prodotto Then
                                                Dim objLottoComponenteImpiegato As FunzioniControlloQualita.GiacenzaLotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, prelievo.ChiaveLottoPrelievo)
                                                If objLottoComponenteImpiegato.Chiave <= 0 Then
                                                    Throw New Exception("er_RecuraTestataLotto")
                                                End If
                                                ' Tells InserisciPrelievo whether the picked stock
                                                ' belongs to a fictitious lot.
                                                Dim FlagLFittizio As Boolean = (objLottoComponenteImpiegato.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio)
                                                ' Pick type ScaricoComponentiImpiegatiDaTerzista
                                                ' against the BOM line key, with KeyRigaDDT as row
                                                ' reference.
                                                Dim ChiavePrelievoLottoImpiegato As Integer = objFunzioniControlloQualita.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, _
                                                                                                                                              FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista, _
                                                                                                                                              DistintaRigaOrdineContoLavoro.Chiave, FlagLFittizio, objLottoComponenteImpiegato.Chiave, _
                                                                                                                                              prelievo.CodiceProdotto, prelievo.Quantita, prelievo.DataPrelievo, prelievo.Magazzino, 0, 0, KeyRigaDDT)
                                                If ChiavePrelievoLottoImpiegato <= 0 Then
                                                    Throw New Exception("er_InserisciPrelievo")
                                                End If
                                            End If
                                        Next
                                    Else
                                        ' Without traceability, or without a pick list, the
                                        ' theoretical quantity is unloaded from the
                                        ' subcontractor's warehouse at price 0. It uses the same
                                        ' coefficient, unit and rounding rule as the return branch
                                        ' above.
                                        Dim QuantitaImPrelevata As Decimal = CDec(DistintaRigaOrdineContoLavoro.Coefficiente * Quantita)
                                        If Prodotto_comp.UnitaMisuraTecnica <> Prodotto_comp.UnitaMisura Then
                                            QuantitaImPrelevata = CDec(QuantitaImPrelevata * Prodotto_comp.RapportoUnitaMisura)
                                        End If
                                        QuantitaImPrelevata = System.Math.Round(QuantitaImPrelevata, 2)
                                        ' Unloads ScaricoComponentiImpegnatiDaTerzista at price 0
                                        ' without lot, referencing the subcontract order.
                                        Dim ChiaveScaricoComponenteA As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, MagaComponente, DistintaRigaOrdineContoLavoro.Prodotto, _
                                                                                            FunzioniMagazzino.ComportamentoCausale.ScaricoComponentiImpegnatiDaTerzista, DistintaRigaOrdineContoLavoro.UnitaMisura, QuantitaImPrelevata, 0, _
                                                                                            objDDT.DataMovimenti, "FORNITORE", objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, _
                                                                                            TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, _
                                                                                            "", 0, "", 0, 0, "", 0, 0, 0, 0, NotaMovMaga, MagazzinoProv, "", DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                        If ChiaveScaricoComponenteA <= 0 Then
                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                        End If
                                    End If
                                End If

                                ' Commessa quantities move from in-preparation to used, per BOM
                                ' line linked to a commessa detail, and never on a pre-note. The
                                ' coefficient is needed quantity over order-row quantity. For
                                ' example, 20 needed for a row of 10 gives 2, so receiving 3 posts
                                ' -6 in preparation and +6 used.
                                If Not RigaOrdineContoLavoro.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then
                                    If DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa > 0 AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
                                        ' A row quantity of 0 makes this division or its Decimal
                                        ' conversion throw, ending the call with -1.
                                        Dim coefficiente As Decimal = CType(DistintaRigaOrdineContoLavoro.QuantitaNecessaria / RigaOrdineContoLavoro.Quantita, Decimal)
                                        ' In-preparation is reduced first, and used is raised only
                                        ' if that succeeded.
                                        If Not objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa, _
                                           FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, (-coefficiente) * Quantita) Then
                                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPTER_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                        Else
                                            If Not objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa, _
                                             FunzioniCommessa.TipoQuantitaInCommessa.Utilizzata, coefficiente * Quantita) Then
                                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_UTILIZZATA_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' For subcontract rows the saldo flag on the DDT row is written here,
                            ' inside the component block. It is therefore written only when the
                            ' order row has BOM lines.
                            If SaldaRigaOrdine Then
                                ' Written only after every BOM line succeeded.
                                If Not SettaFlagSaldaRigaOrdineSuRigaDDTFornitore(DBdata, DBdataTran, KeyRigaDDT, True) Then
                                    Throw New Exception("er_SettaFlagSaldaRigaOrdineSuRigaDDTFornitore_" & KeyRigaDDT)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' All remaining cases: rows whose order type has no order row, and maintenance
                    ' subcontract orders. Test-warehouse loading excludes the customer and
                    ' supplier return causals.
                    If (objDDT.MaterialeInEntrata = 0 OrElse objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.ArrivoConfermato) _
                        AndAlso (objParametriProdotto.ControlloQualita_RicezioneAcquisto <> FunzioniControlloQualita.TipoControlloAbilitato.NonAbilitato _
                        AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente _
                        AndAlso objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore) _
                        AndAlso Not objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt Then

                        Dim KeyMovimentoCO As Integer = 0
                        Dim MagaUbicazione As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMagazzinoCO.Codice, _
                                    CodiceProdotto, objMagazzinoCO.UbicazioneDefaultRicezione)

                        ' As in the no-order branch, an explicit ComportamentoCausale wins over
                        ' the one derived from the causal.
                        Dim ComportamentoCausaleInt As FunzioniMagazzino.ComportamentoCausale = ComportamentoCausale
                        If ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.NonImpostato Then
                            Select Case objCausaleAcq.TipoCausale
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita
                                Case Else
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceFornitore
                            End Select
                        End If
                        KeyMovimentoCO = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                            objMagazzinoCO, CodiceProdotto, ComportamentoCausaleInt, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                            objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                            0, Prodotto.VoceDiCosto, 0, objLottoCollaudo.Chiave, objLottoCollaudo.ChiaveTestataLotto, 0, NotaMovMaga, "", MagaUbicazione, 0)

                        If KeyMovimentoCO <= 0 Then
                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                        End If
                        'associazione del controllo qualità al movimento magazzino
                        If objControllaFreePass Then
                            Dim ChiaveControlloQLotto As Integer = 0
                            Dim objControlloQualitaLotti As FunzioniControlloQualita.ControlloQualitaLotti = _
                                    objFunzioniControlloQualita.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBdata, DBdataTran, objLottoCollaudo.Chiave, FunzioniControlloQualita.TipoControllo.RiceFornitore)

                            If objControlloQualitaLotti.Chiave > 0 AndAlso objControlloQualitaLotti.Esito = "" AndAlso objControlloQualitaLotti.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                ChiaveControlloQLotto = objControlloQualitaLotti.Chiave

                                Dim NumeroControllo As String = objControlloQualitaLotti.NumeroControllo
                                Dim DataControllo As Integer = objControlloQualitaLotti.DataControllo
                                Dim Descrizione As String = objControlloQualitaLotti.Descrizione
                                Dim FaseControllo As String = objControlloQualitaLotti.FaseControllo
                                Dim LivelloIspezione As String = objControlloQualitaLotti.LivelloIspezione
                                Dim AQL As Decimal = objControlloQualitaLotti.AQL
                                Dim QuantitaLotto As Decimal = objControlloQualitaLotti.QuantitaLotto + Quantita
                                Dim QuantitaDaControllare As Decimal = objControlloQualitaLotti.QuantitaDaControllare
                                Dim QuantitaControllata As Decimal = objControlloQualitaLotti.QuantitaControllata
                                Dim QuantitaDifettosa As Decimal = objControlloQualitaLotti.QuantitaDifettosa
                                Dim PercDifetti As Decimal = objControlloQualitaLotti.PercDifetti
                                Dim Respinti As Decimal = objControlloQualitaLotti.Respinti
                                Dim Esito As String = objControlloQualitaLotti.Esito
                                Dim Osservazione As String = objControlloQualitaLotti.Osservazione
                                Dim NotaOsservazione As String = objControlloQualitaLotti.NotaOsservazione
                                Dim Azione As FunzioniControlloQualita.TipoAzioneCorrettiva = objControlloQualitaLotti.Azione
                                Dim MagazzinoDestinazioneControlloQ As String = objControlloQualitaLotti.MagazzinoDestinazione
                                Dim StatoControllo As String = objControlloQualitaLotti.StatoControllo
                                Dim Dipendente As String = objControlloQualitaLotti.Dipendente
                                Dim TipoControllo As FunzioniControlloQualita.TipoControllo = objControlloQualitaLotti.TipoControllo
                                Dim NotaControllo As String = objControlloQualitaLotti.Nota
                                If Not objFunzioniControlloQualita.ModificaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQLotto, NumeroControllo, DataControllo, _
                                Descrizione, FaseControllo, LivelloIspezione, AQL, QuantitaLotto, QuantitaDaControllare, QuantitaControllata, _
                                QuantitaDifettosa, PercDifetti, Respinti, Esito, Osservazione, NotaOsservazione, Azione, MagazzinoDestinazioneControlloQ, _
                                StatoControllo, Dipendente, TipoControllo, NotaControllo) Then
                                    Throw New Exception("er_ModificaControlloQualitaLotti_" & objControlloQualitaLotti.Chiave)
                                End If
                            Else
                                Dim NumeroControllo As String = "Controllo ricezione merce prodotto: " & objParametriProdotto.CodiceProdotto & " lotto n. " & objLottoCollaudo.LottoInterno
                                ChiaveControlloQLotto = objFunzioniControlloQualita.InserisciControlloQualitaLotti(DBdata, DBdataTran, objLottoCollaudo.ChiaveTestataLotto, objLottoCollaudo.Chiave, objDDT.DataMovimenti, _
                                    NumeroControllo, "", "", 0, Quantita, 0, objMaga_Destinazione.Codice, FunzioniControlloQualita.TipoControllo.RiceFornitore, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                If ChiaveControlloQLotto <= 0 Then
                                    Throw New Exception("er_InserisciControlloQualitaLotti")
                                End If
                            End If
                            Dim sqlWhere As New Specialized.StringCollection
                            sqlWhere.Add("CHIAVE=" & KeyMovimentoCO)
                            If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", ChiaveControlloQLotto, "CHIAVECONTROLLOQ", sqlWhere) <> 1 Then
                                Throw New Exception("er_CHIAVECONTROLLOQ")
                            End If

                            If Not objFunzioniControlloQualita.SettaEsitoControlloQualitaLotti(DBdataRead, DBdata, DBdataTran, ChiaveControlloQLotto, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDT.DataMovimenti) Then
                                Throw New Exception("er_SettaEsitoControlloQualitaLotti")
                            End If
                        End If
                    Else
                        Dim MagaUbicazione As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                    CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)
                        Dim FlagReso As Boolean = False
                        Dim ComportamentoCausaleInt As FunzioniMagazzino.ComportamentoCausale = ComportamentoCausale
                        If ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.NonImpostato Then
                            Select Case objCausaleAcq.TipoCausale
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore, FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoFornitore
                                    FlagReso = True
                                Case FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                                    FlagReso = True
                                Case Else
                                    ComportamentoCausaleInt = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceFornitore
                            End Select
                        End If
                        Dim ChiaveInsMovimentoMerce As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                            objMaga_Destinazione, CodiceProdotto, ComportamentoCausaleInt, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                            objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                            0, Prodotto.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, "", MagaUbicazione, 0)

                        If ChiaveInsMovimentoMerce <= 0 Then
                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                        End If
                        If FlagReso Then
                            'associazione impiego lotti fornitore
                            If objParametriProdotto.Tracciabilita AndAlso ListaPrelieviDaTerzista IsNot Nothing Then
                                ' Same return rule as on purchase orders: a non-Nothing pick list
                                ' for a traceable product replaces the supplier-warehouse unload,
                                ' even when it is empty.
                                For Each prelievo As FunzioniControlloQualita.Prelievo In ListaPrelieviDaTerzista
                                    If prelievo.CodiceProdotto = CodiceProdotto Then
                                        Dim objLottoFor As FunzioniControlloQualita.GiacenzaLotto = objFunzioniControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, prelievo.ChiaveLottoPrelievo)
                                        If objLottoFor.Chiave <= 0 Then
                                            Throw New Exception("er_RecuraTestataLotto")
                                        End If
                                        Dim FlagLFittizio As Boolean = (objLottoFor.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio)
                                        Dim ChiavePrelievo As Integer = objFunzioniControlloQualita.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, _
                                                                                                                      FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzista, _
                                                                                                                      KeyRigaDDT, FlagLFittizio, objLottoFor.Chiave, _
                                                                                                                      prelievo.CodiceProdotto, prelievo.Quantita, prelievo.DataPrelievo, prelievo.Magazzino, 0, 0, KeyRigaDDT)
                                        If ChiavePrelievo <= 0 Then
                                            Throw New Exception("er_InserisciPrelievo")
                                        End If
                                    End If
                                Next
                            Else
                                'Gestione dello scarico dal magazzino del fornitore in c/reso o c/riparazione
                                Dim ChiaveInsMovimentoScaricoFornitore As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                    MagazzinoProv, Prodotto.Codice, FunzioniMagazzino.ComportamentoCausale.ScaricoPerResoFornitore, UnitaMisura, Quantita, PrezzoMerce, objDDT.DataMovimenti, Riferimento, _
                                    objDDT.Fornitore, objDDT.Chiave, KeyRigaDDT, objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, "", 0, _
                                    0, Prodotto.VoceDiCosto, 0, 0, 0, 0, NotaMovMaga, "", "", 0)

                                If ChiaveInsMovimentoScaricoFornitore <= 0 Then
                                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                End If
                            End If
                        End If
                    End If

                    'inserimento collegamenti tra componente e quella del prodotto finito
                    If Not InserisciRiferimentiCommessa(DBdata, DBdataTran, KeyRigaDDT, Prodotto, CodiceCommessa, ChiaveStazione, CreaComponenteInCommessa, Quantita, UnitaMisura, ChiaveOrdine, ChiaveRigaOrdine, TipoOrdine, objDDT) Then
                        Throw New Exception("er_Inserisciri_" & objDDT.NumeroDDT)
                    End If

                    'Legame della commessa sulla riga ddt fornitore x la notifica all'ufficio costi in caso di componente extra
                    Dim objListaRicRigaOrdineLink As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(DBdata, DBdataTran, KeyRigaDDT, objDDT.Chiave, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno)
                    ' Request progress through the DDT row, with the same allocation rules as in
                    ' the no-order branch.
                    For Each objRicRigaOrdineLink As FunzioniRichieste.RichiestaRigaOrdineLegame In objListaRicRigaOrdineLink
                        Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, objRicRigaOrdineLink.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        Dim QuantitaDaBollattare As Double = objRicRigaOrdineLink.Competenza - objRichiesta.QuantitaRicevuta
                        If QuantitaDaBollattare > 0 Then
                            Dim objMovimentiDisponibili As List(Of FunzioniMagazzino.MovimentoDisponibilePerPrelievo) = objFunzioniMagazzino.RecuperaMovimentiDisponibiliPerPrelievo(DBdata, DBdataTran, CodiceProdotto, "", False)
                            For Each objAssegnameto As FunzioniMagazzino.MovimentoDisponibilePerPrelievo In objMovimentiDisponibili
                                Select Case objRichiesta.TipoRichiesta
                                    Case FunzioniRichieste.TipoRichiesta.PerVendita
                                        Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare, objAssegnameto.QuantitaDisponibile)
                                        If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                        QuantitaDaBollattare -= QuantitaPrelievo_Bollato
                                        If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                            QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine) Then _
                                            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                        If QuantitaDaBollattare <= 0 Then Exit For
                                    Case FunzioniRichieste.TipoRichiesta.PerCommessa
                                        Dim ChiaveMovimentoPrelievo As Integer = 0
                                        Dim MagazzinoUbicazione_1 As String = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                                                        CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)

                                        Dim objMovimentoAssociato As FunzioniMagazzino.MovimentoMagazzino = objFunzioniMagazzino.RecuperaMovimentoMagazzino(DBdata, DBdataTran, objAssegnameto.ChiaveMovimento)
                                        Dim ProcedeElaborazione As Boolean = True
                                        If ChiaveRigaOrdine <> 0 AndAlso objMovimentoAssociato.ChiaveRigaOrdine <> ChiaveRigaOrdine Then
                                            ProcedeElaborazione = False
                                        End If
                                        If ProcedeElaborazione Then
                                            Dim QuantitaPrelievo_Bollato As Double = Math.Min(QuantitaDaBollattare, objAssegnameto.QuantitaDisponibile)
                                            If QuantitaPrelievo_Bollato <= 0 Then Exit For
                                            QuantitaDaBollattare -= QuantitaPrelievo_Bollato
                                            Dim QuantitaOrdinata_1 As Decimal
                                            If Not objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, _
                                            QuantitaPrelievo_Bollato, objDDT.DataMovimenti, TipoOrdine, False, QuantitaOrdinata_1, False) Then _
                                            Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                                            If objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerCommessa Then
                                                Dim objModalitaCaricamento As FunzioniCommessa.ModalitaCaricoInCommessa = objFunzioniCommessa.CalcolaModalitaCaricamentoQtaInCommessa(TipoOrdine)
                                                If objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaOrdinato OrElse _
                                                    objModalitaCaricamento = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaResiduo Then
                                                    If QuantitaOrdinata_1 > 0 Then
                                                        MagazzinoUbicazione_1 = objFunzioniMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, objMaga_Destinazione.Codice, _
                                                                CodiceProdotto, objMaga_Destinazione.UbicazioneDefaultRicezione)

                                                        ChiaveMovimentoPrelievo = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, _
                                                            objMaga_Destinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa, _
                                                            UnitaMisura, QuantitaOrdinata_1, PrezzoMerce, objDDT.DataMovimenti, "", _
                                                            "", 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.AltroDocumento, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.AltriDocumenti, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, "", 0, _
                                                            objRichiesta.CodiceCommessa, objRichiesta.ChiaveDettaglioRigaCommessa, objAssegnameto.ChiaveMovimento, RigaOrdine.VoceDiCosto, 0, objLottoProdotto.Chiave, objLottoProdotto.ChiaveTestataLotto, 0, NotaMovMaga, "", MagazzinoUbicazione_1, objRichiesta.ChiaveDettaglioRigaCommessa)

                                                        If ChiaveMovimentoPrelievo <= 0 Then
                                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                                        End If
                                                    End If
                                                End If
                                                If Not objFunzioniCommessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True, _
                                                objRichiesta.ChiaveDettaglioRigaCommessa, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) Then
                                                    Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                                                End If
                                            End If
                                            If QuantitaDaBollattare <= 0 Then Exit For
                                        End If
                                End Select
                            Next
                        End If
                    Next
                End If
            End If

            ' Order progress is not recalculated when confirming a pre-note. Only the pre-note
            ' row's own progress is updated, because the order was already advanced by the
            ' pre-note.
            If RigaPrebolla.Chiave > 0 Then
                ' The pre-note row's own progress is recalculated, with True.
                If Not aggAvanzFattRigaDDT(DBdata, DBdataTran, RigaPrebolla.Chiave, True) Then
                    Throw New Exception("er_aggAvanzFattRigaDDT_Prebolla_" & RigaPrebolla.Chiave)
                End If
            ElseIf ChiaveRigaOrdine > 0 Then
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto
                        If objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla OrElse (objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla AndAlso TestataPrebolla.Chiave = 0) Then
                            ' The saldo flag is written on the DDT row before the purchase order
                            ' row's progress is recalculated.
                            If SaldaRigaOrdine Then
                                ' A failed flag write stops the row before any order progress
                                ' changes.
                                If Not SettaFlagSaldaRigaOrdineSuRigaDDTFornitore(DBdata, DBdataTran, KeyRigaDDT, True) Then
                                    Throw New Exception("er_SettaFlagSaldaRigaOrdineSuRigaDDTFornitore_" & KeyRigaDDT)
                                End If
                            End If
                            ' AggiornaAvanzamentoTestataOrdine lets the caller defer recalculating
                            ' the order header.
                            If Not objFunzioniOrdiniAcquisto.aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then
                                Throw New Exception("er_AggAvanzBolleRigaOrdAcq_" & ChiaveRigaOrdine)
                            End If
                        End If
                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                        If objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla OrElse (objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla AndAlso TestataPrebolla.Chiave = 0) Then
                            ' Subcontract order progress, then, for normal rows, the linked
                            ' production phase and the equipment progress of the order row.
                            If Not objFunzioniOrdiniContoLavoro.aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then
                                ' A failed subcontract progress update stops the row.
                                Throw New Exception("aggAvanzBolleRigaOrdTer_" & ChiaveRigaOrdine)
                            End If

                            ' Phase and equipment progress apply only to normal rows.
                            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                                If RigaOrdineContoLavoro.ChiaveOrdineProduzione > 0 AndAlso RigaOrdineContoLavoro.ChiaveFaseProduzione > 0 Then
                                    Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                                    ' Phase progress is recalculated from its key alone.
                                    If Not objFunzioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, RigaOrdineContoLavoro.ChiaveFaseProduzione) Then
                                        Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
                                    End If
                                End If
                                'AttrEst
                                Dim objFunzioniAttrezzature As New FunzioniAttrezzature(Login)
                                ' Equipment progress for the subcontract order and row, with
                                ' FORNITORE as reference.
                                If Not objFunzioniAttrezzature.AggiornaAvanzLavEstDaDDT(DBdata, DBdataTran, RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave, "FORNITORE") Then
                                    Throw New Exception("er_AggiornaAvanzLavEstDaDDT")
                                End If
                            End If
                        End If

                        'scarico imballi a terzista presenti sulla riga RC
                        If objCausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla OrElse (objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla AndAlso TestataPrebolla.Chiave = 0) Then
                            ' hashInfoMaga lives only for this call, so the packaging warehouse is
                            ' read at most once per row.
                            Dim hashInfoMaga As New Hashtable
                            Dim objProdottoComponente As New FunzioniProdotti.Prodotto
                            Dim objMagaImballo As New FunzioniMagazzino.Magazzino

                            ' A Nothing list is a read failure, while an empty list simply means
                            ' no packaging.
                            Dim ListaImballi As ArrayList = objFunzioniOrdiniContoLavoro.RecuperaImballiRigaOrdine(DBdata, DBdataTran, RigaOrdineContoLavoro.Chiave)
                            If ListaImballi Is Nothing Then
                                Throw New Exception("er_RecuperaImballiRigaOrdine_" & RigaOrdineContoLavoro.Chiave)
                            End If

                            ' Only packaging lines with a component code and unloaded on
                            ' versamento are handled. The other modes are left to other steps.
                            For Each objImballoRigaOrdine As FunzioniOrdiniContoLavoro.ImballoRigaOrdine In ListaImballi
                                ' This block is not limited to normal rows, so packaging is
                                ' unloaded for every product type, services included.
                                If If(objImballoRigaOrdine.CodiceComponente, "").Trim() <> "" _
                                    AndAlso objImballoRigaOrdine.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then

                                    'gli imballi vanno scaricati per tutte le tipologie di prodotto durante il carico prodotto finito
                                    Dim QuantitaImballo As Decimal = CDec(Quantita / objImballoRigaOrdine.CapacitaImballo)
                                    'arrotondamento al multiplo impostato sull'imballo
                                    If objImballoRigaOrdine.MultiploArrotondamento > 0 Then
                                        ' Packaging count is quantity over capacity, rounded up to
                                        ' the set multiple when there is one. For example, 130
                                        ' over capacity 12 is 10.83; with a multiple of 5 that
                                        ' becomes 15, while an exact 10 stays 10. Without a
                                        ' multiple the fractional count is posted as it is. A
                                        ' capacity of 0 makes CDec throw on the infinite result,
                                        ' which ends the call with -1.
                                        If (QuantitaImballo Mod objImballoRigaOrdine.MultiploArrotondamento) > 0 Then
                                            ' Not yet a multiple: the count is truncated to the
                                            ' lower multiple and one more multiple is added.
                                            QuantitaImballo = Math.Truncate(QuantitaImballo / objImballoRigaOrdine.MultiploArrotondamento) * objImballoRigaOrdine.MultiploArrotondamento + objImballoRigaOrdine.MultiploArrotondamento
                                        Else
                                            ' Already a multiple: truncation leaves the count
                                            ' unchanged.
                                            QuantitaImballo = Math.Truncate(QuantitaImballo / objImballoRigaOrdine.MultiploArrotondamento) * objImballoRigaOrdine.MultiploArrotondamento
                                        End If
                                    End If

                                    'recupero del magazzino dell'imballo
                                    Dim ChiaveMovScaricoImballo As Integer = 0
                                    ' The packaging warehouse is that of the subcontract order
                                    ' header. It must exist, and it is looked up once per call.
                                    If Not hashInfoMaga.ContainsKey(TestataOrdineContoLavoro.Magazzino) Then
                                        ' The packaging warehouse is read inside the transaction.
                                        objMagaImballo = objFunzioniMagazzino.RecuperaInformazioniMazzino(DBdata, DBdataTran, TestataOrdineContoLavoro.Magazzino)

                                        If If(objMagaImballo.Codice, "").Trim = "" Then
                                            ' The order header warehouse must exist in the master
                                            ' data.
                                            Throw New Exception("er_objMagaImballo_" & TestataOrdineContoLavoro.Magazzino)
                                        End If

                                        ' Cached so later packaging lines of this row reuse it.
                                        hashInfoMaga.Add(TestataOrdineContoLavoro.Magazzino, objMagaImballo)
                                    Else
                                        objMagaImballo = CType(hashInfoMaga(TestataOrdineContoLavoro.Magazzino), FunzioniMagazzino.Magazzino)
                                    End If

                                    'recupero informazioni del prodotto
                                    If HashProdotti Is Nothing OrElse Not HashProdotti.ContainsKey(objImballoRigaOrdine.CodiceComponente) Then
                                        ' Packaging components share the product cache with the
                                        ' row products and must exist in the master data.
                                        objProdottoComponente = objFunzioniProdotti.PrelevaProdotto(DBdataRead, objImballoRigaOrdine.CodiceComponente, False, False)

                                        ' A packaging code missing from the master data stops the
                                        ' row.
                                        If If(objProdottoComponente.Codice, "").Trim = "" Then
                                            Throw New Exception("er_PrelevaProdotto_" & objImballoRigaOrdine.CodiceComponente)
                                        End If
                                        ' Added to the shared cache when one is passed.
                                        If HashProdotti IsNot Nothing Then HashProdotti.Add(objImballoRigaOrdine.CodiceComponente, objProdottoComponente)
                                    Else
                                        ' A cached packaging product skips the existence check.
                                        objProdottoComponente = CType(HashProdotti(objImballoRigaOrdine.CodiceComponente), FunzioniProdotti.Prodotto)
                                    End If

                                    'inserimento movimento magazzino
                                    ChiaveMovScaricoImballo = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, objMagaImballo, _
                                                                                      objImballoRigaOrdine.CodiceComponente, FunzioniMagazzino.ComportamentoCausale.ScaricoImballiVersProduzioneInt, objProdottoComponente.UnitaMisura, _
                                                                                       QuantitaImballo, 0, objDDT.DataDDT, "FORNITORE", TestataOrdineContoLavoro.Fornitore, objDDT.Chiave, KeyRigaDDT, _
                                                                                       objDDT.NumeroDDT, objDDT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTDiLavoroEsterno, TestataOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.Chiave, _
                                                                                       TestataOrdineContoLavoro.NumeroOrdine, TestataOrdineContoLavoro.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, 0, 0, TelnoVan.TelnoVan.TipoFattura.NonDefinita, _
                                                                                       "", 0, RigaOrdineContoLavoro.CodiceCommessa, 0, 0, "", 0, 0, 0, 0, NotaMovMaga, TestataOrdineContoLavoro.Magazzino, objMagaImballo.UbicazioneDefaultRicezione, 0)
                                    ' Packaging unloads are dated with the DDT date, whereas the
                                    ' goods movements use DataMovimenti. They use the warehouse's
                                    ' default receiving location.
                                    If ChiaveMovScaricoImballo <= 0 Then
                                        ' A failed packaging unload stops the row.
                                        Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                    End If
                                End If
                            Next
                        End If
                End Select
            End If

            ' Triangulated goods without order are handed to TriangolazioneMerceFor with the
            ' destination stock lot. This happens only for arrived material on normal,
            ' non-pre-note rows.
            If objCausaleAcq.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla AndAlso TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale AndAlso Triangolazione = FunzioniDDTFornitore.Triangolazione.SenzaOrdine AndAlso _
                (objDDT.MaterialeInEntrata = 0 OrElse objDDT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.ArrivoConfermato) Then
                ' Passes the company-currency price, the product's cost item, and the resolved lot
                ' and destination. A False result stops the row.
                If Not TriangolazioneMerceFor(DBdataRead, DBdata, DBdataTran, objDDT, KeyRigaDDT, TipoRiga, Prodotto.Codice, UnitaMisura, Quantita, PrezzoInValutaAzienda, Prodotto.VoceDiCosto, objLottoProdotto, objMaga_Destinazione, FornitoreTriangolazione, False) Then
                    Throw New Exception("er_TriangolazioneMerceFor_" & KeyRigaDDT)
                End If
            End If

            ' Callers adding several rows can pass False and refresh the header once at the end.
            If AggiornaTestataDDT Then
                ' The header is refreshed through AggiornaTestataDDTFornitore inside the
                ' transaction.
                If Not AggiornaTestataDDTFornitore(DBdata, DBdataTran, objDDT.Chiave) Then
                    Throw New Exception("er_AggiornaTestataDDTFornitore")
                End If
            End If

            ' Ticket activities for project orders. These require InserisciAttivitaPrj, an order,
            ' and a purchase order row of type normal or RifiutoIDM. Order types other than
            ' purchase and subcontract leave ChiaveOrdineCespite at 0 and are skipped.
            If InserisciAttivitaPrj AndAlso ChiaveOrdine > 0 AndAlso (RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale OrElse RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RifiutoIDM) Then
                ' -1 is not one of the named TipoCosto values. It remains only when the order type
                ' matches neither case, and then ChiaveOrdineCespite stays 0 and nothing runs.
                Dim TipoCosto As FunzioniCespiti.TipoCosto = -1
                Dim ChiaveOrdineCespite As Integer = 0
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.AcquistoDiretto
                        TipoCosto = FunzioniCespiti.TipoCosto.Acquisto
                        ChiaveOrdineCespite = RigaOrdine.ChiaveOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                        TipoCosto = FunzioniCespiti.TipoCosto.ContoLavoro
                        ChiaveOrdineCespite = RigaOrdineContoLavoro.ChiaveOrdine
                End Select
                ' Only purchase and subcontract orders give a positive key.
                If ChiaveOrdineCespite > 0 Then
                    Dim noteTickett As String = ""
                    ' Every activity of the order leads to its practice. Only practices with a
                    ' ticket get a note, and the ticket must exist.
                    For Each AttivitaOrdine As FunzioniCespiti.AttivitaOrdine In objFunzioniCespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdataRead, TipoCosto, ChiaveOrdineCespite, "", UsaDittaPerCespiti)
                        ' Practices are read through DBdataRead, with the asset company flag.
                        Dim objPratica As FunzioniCespiti.Pratica = objFunzioniCespiti.RecuperaPratica(DBdataRead, AttivitaOrdine.ChiavePratica, UsaDittaPerCespiti)
                        If objPratica.ChiaveTicket > 0 Then
                            Dim ticket As FunzioniTicket.Ticket = objFunzioniTicket.RecuperaTicket(DBdataRead, objPratica.ChiaveTicket)
                            ' A practice whose ticket cannot be read stops the row.
                            If ticket.Chiave <= 0 Then
                                Throw New Exception("Er_RecuperaTicket_" & objPratica.ChiaveTicket)
                            End If
                            ' Each ticket gets at most one activity across all rows sharing
                            ' ListaKTicketLegatePerNotifica, which must not be Nothing when this
                            ' point is reached.
                            If Not ListaKTicketLegatePerNotifica.Contains(ticket.Chiave) Then
                                ' For example, with no translations the note reads
                                ' creatarigainddtfornitore, the DDT number, legataallapratica,
                                ' indata and today's date.
                                noteTickett = ""
                                If LanguageProject.ContainsKey("creatarigainddtfornitore") Then
                                    noteTickett = LanguageProject("creatarigainddtfornitore") & " " & objDDT.NumeroDDT & " "
                                Else
                                    noteTickett = "creatarigainddtfornitore" & " " & objDDT.NumeroDDT & " "
                                End If
                                If LanguageProject.ContainsKey("legataallapratica") Then
                                    noteTickett &= LanguageProject("legataallapratica") & " "
                                Else
                                    noteTickett &= "legataallapratica" & " "
                                End If
                                If LanguageProject.ContainsKey("indata") Then
                                    ' The note carries the current date, not the DDT date. The "/"
                                    ' in the format is replaced by the current culture's date
                                    ' separator.
                                    noteTickett &= LanguageProject("indata") & " " & Date.Now.ToString("dd/MM/yyyy")
                                Else
                                    noteTickett &= "indata" & " " & Date.Now.ToString("dd/MM/yyyy")
                                End If
                                ' The activity keeps the ticket's state, progress and priority as
                                ' they are, passing each as both old and new value, and references
                                ' this DDT and row.
                                Dim Chiaveattivita As Integer = objFunzioniTicket.InserisciAttivitaTicket(DBdata, DBdataTran, ticket.Chiave, Login.Utente, Date.Now, noteTickett, FunzioniTicket.TipoAttivita.gpMaterialeIntegrativo, "", "", "", ticket.StatoTicket, _
                                                    ticket.StatoTicket, ticket.Avanzamento, 0, LanguageProject, FunzioniTicket.TipoRiferimentoAttivita.BollaFornitore, objDDT.Chiave, KeyRigaDDT, 0, ticket.Priorita, ticket.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing)
                                ' A failed activity stops the row.
                                If Chiaveattivita <= 0 Then
                                    Throw New Exception("er_InserisciAttivitaTicket")
                                End If
                                ' Recorded only after the activity was saved.
                                ListaKTicketLegatePerNotifica.Add(ticket.Chiave)
                            End If
                        End If
                    Next
                End If
            End If

            ' The row key is returned only after every step above has succeeded.
            Return KeyRigaDDT

        Catch ex As Exception

            ' Every failure, including the error keys thrown above, ends here. It is logged for
            ' Login.Utente and reported only as -1, never rethrown, so callers must test for a key
            ' above 0.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
End Class
