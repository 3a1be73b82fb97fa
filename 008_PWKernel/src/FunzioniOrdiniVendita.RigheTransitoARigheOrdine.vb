' Moves a sales order's staged ("in transito") rows into real order rows inside the caller's ODBC
' transaction, then refreshes the order data that depends on them. The one function first looks up
' the order's sales reason, customer, billing customer and mega-consortium through the read
' connection. It then makes three passes over staged rows, picked by three key lists: plain rows,
' bill-of-materials components and promotional-package components. Each pass inserts the order row
' with its packaging group, notes and reference, recalculates stock commitments for sales rows and
' deletes the staged row. Afterwards it fills in missing confirmed delivery dates, can update the
' header, and recalculates automatic charges.
Imports System.Math
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.Data.OleDb

Partial Public Class FunzioniOrdiniVendita


#Region "Funzioni di import dati in transito"
    ''' <summary>
    ''' Writes go through DBdata within DBdataTran, while dbDataRead serves the customer, reason and
    ''' mega-consortium lookups and the charge recalculation. The three key lists are strings handed
    ''' unchanged to the matching retrieval functions. RicalcolaProvv affects only the first pass,
    ''' and AbilitaApprovigionamento reaches only rows inserted by the first pass. The result is
    ''' True only when every step up to the final charge recalculation succeeded. It is False after
    ''' any exception, which is logged. Commit and rollback are never issued here, so the caller
    ''' decides what happens to the pending writes.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, _
                                                    Ordine As TestataOrdineVendita, _
                                                    ByVal ListaChiaviRigheOrdineInTransito As String, _
                                                    ByVal ListaChiaviRigheDistintaInTransito As String, _
                                             ByVal ListaChiaviRighePromozioniInTransito As String, _
                                           ByVal MemorizzaDistintaElos As Boolean, _
                                            ByVal AggiornaTestataOrdine As Boolean, _
                                            ByVal AbilitaApprovigionamento As Boolean, _
                                            ByVal aggFlagStampato As Boolean, _
                                            ByVal RicalcolaProvv As Boolean) As Boolean

        ' The function name holds False as the default result. Every exit from the Try still ends
        ' in an explicit Return.
        DaRigheInTranstitoARigheOrdine = False

        Try

            ' All helpers share this instance's Login. objFunzioniOrdini is a second instance of
            ' this same class and is used here only to read staged row references.
            Dim objFunzioniElementi As New FunzioniElementi(Me.Login)
            Dim objFunzioniPWStandard As New FunzioniPegasoWeb(Me.Login)
            Dim objFunzioniOrdini As New FunzioniOrdiniVendita(Me.Login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim objFunzioniMagazzino As New FunzioniMagazzino(Me.Login)
            Dim objFunzioniRichieste As New FunzioniRichieste(Me.Login)
            Dim objFunzioniListini As New FunzioniListini(Me.Login)

            ' The "GestioneOrdiniVendita" parameter group is read once and reused by every row of
            ' the first pass, both to pick the price-list validity type and to test the
            ' UTILIZZALISTINO switch.
            Dim Parametri As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneOrdiniVendita")

            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, Ordine.Causale)

            ' A blank code after trimming is treated as "reason not found". The exception text
            ' carries the reason code, so the log shows which one was missing.
            If Trim(objCausaleVen.Codice) = "" Then
                Throw New Exception("er_objCausaleVen_" & Ordine.Causale)
            End If

            Dim objCliente As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, Ordine.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)
            ' The customer is loaded without addresses. As with the reason, a blank code means the
            ' lookup failed and aborts the whole import before any row is written.
            If Trim(objCliente.Codice) = "" Then
                Throw New Exception("er_objCliente_" & Ordine.IntestatarioOriginale)
            End If
            ' The billing customer defaults to the ordering customer itself. A separate record is
            ' loaded only for reasons that are not ProgrammaVendite and only when the customer's
            ' billing code differs from its own code. The consortium and association stored on
            ' every inserted row come from this billing record.
            Dim objClienteFatturazione As FunzioniElementi.AnagraficaElementi = objCliente
            If objCausaleVen.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                If objCliente.Codice <> objCliente.ClienteFatturazione Then
                    objClienteFatturazione = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, objCliente.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)
                    If Trim(objClienteFatturazione.Codice) = "" Then
                        Throw New Exception("er_Clientefatt_" & objCliente.ClienteFatturazione)
                    End If
                End If
            End If

            ' Only a Nothing result is treated as failure here. Whatever string comes back is
            ' stored unchanged on each inserted row.
            Dim objMegaConsorzio As String = objFunzioniElementi.RecuperaMegaConsorzio(dbDataRead, objClienteFatturazione)
            If objMegaConsorzio Is Nothing Then
                Throw New Exception("er_RecuperaMegaConsorzio_" & objClienteFatturazione.Codice)
            End If

            ' Maps each staged row key to the key of the order row created from it. Hashtable.Add
            ' throws on a repeated key, so a staged key appearing twice across the three lists
            ' ends the import with False.
            Dim ListaCorrispondenzaNuoveChiaviRiga As New Hashtable

            ' First pass: plain staged rows. Only rows of this pass can have their commissions
            ' recalculated and pass the procurement flag through.
            Dim ListaRigheOrdineInTransito As ArrayList = RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheOrdineInTransito, True)
            For Each rigaOrdInTransito As RigaOrdineInTransito In ListaRigheOrdineInTransito
                'Per poterle elaborare devono avere:
                '   Codice prodotto e confezione
                '   Spedire a
                '   Qta ordin /confermata
                'e non devono avere ristampa etichette
                ' e non ci dev'essere giacenza da scaricare
                Dim Elabora As Boolean = True
                ' Of the conditions listed above, only the packaging group is tested in this
                ' function. A row with a non-blank group is inserted with the processing flag off,
                ' and its packaging group is stored below.
                If Trim(rigaOrdInTransito.GruppoImballi) <> "" Then Elabora = False


                Dim dataCons As Integer = 0
                ' The row's requested date wins when positive. Only a row value of exactly 0 falls
                ' back to the header's positive date. For example, a row value of 0 with a
                ' positive header takes the header date, while a negative row value leaves
                ' dataCons at 0 whatever the header holds.
                If rigaOrdInTransito.DataConsegnaRichiesta > 0 Then dataCons = rigaOrdInTransito.DataConsegnaRichiesta Else If rigaOrdInTransito.DataConsegnaRichiesta = 0 AndAlso Ordine.DataConsegnaRichiesta > 0 Then dataCons = Ordine.DataConsegnaRichiesta

                ' The confirmed date follows the same rule as the requested date: the row value if
                ' positive, the header value only when the row holds 0, otherwise 0.
                Dim DataConsegnaConfermata As Integer = 0
                If rigaOrdInTransito.DataConsegnaConfermata > 0 Then
                    DataConsegnaConfermata = rigaOrdInTransito.DataConsegnaConfermata
                ElseIf rigaOrdInTransito.DataConsegnaConfermata = 0 AndAlso Ordine.DataConsegnaConfermata > 0 Then
                    DataConsegnaConfermata = Ordine.DataConsegnaConfermata
                End If

                ' By default the row keeps the zone manager, agent and shop codes and percentages
                ' it was staged with. The block below may replace all six.
                Dim Capozona As String = rigaOrdInTransito.Capozona
                Dim ProvvigioneCapozona As Decimal = rigaOrdInTransito.ProvvigioneCapozona
                Dim Agente As String = rigaOrdInTransito.Agente
                Dim ProvvigioneAgente As Decimal = rigaOrdInTransito.ProvvigioneAgente
                Dim Negozio As String = rigaOrdInTransito.Negozio
                Dim ProvvigioneNegozio As Decimal = rigaOrdInTransito.ProvvigioneNegozio


                ' When recalculation is requested, the staged commission data is discarded and
                ' rebuilt from the customer master data.
                If RicalcolaProvv = True Then
                    'ricalcolo lo scaglione di validita
                    Dim TipoValidita As FunzioniListini.DataValiditaListino = FunzioniListini.CalcolaTipoDataValidita(Me.Login, Parametri)
                    ' The validity date is computed from the row's own requested date, not from
                    ' dataCons. A row holding 0 therefore does not pick up the header date here.
                    Dim DataValiditaListino As Integer = FunzioniListini.CalcolaDataValiditaListino(Me.Login, TipoValidita, 0, rigaOrdInTransito.DataConsegnaRichiesta)
                    Dim TipoListino As String = ""
                    ' A customer-specific price list is used only when the customer has financial
                    ' attributes (code above 0) with a non-blank sales list. Otherwise the list
                    ' type stays blank.
                    If objCliente.AttributiFinanziari.Codice > 0 AndAlso Trim(objCliente.AttributiFinanziari.ListinoVendita) <> "" Then TipoListino = objCliente.AttributiFinanziari.ListinoVendita

                    ' The price bracket stays Nothing unless the row has a product, is a sales
                    ' row, and UTILIZZALISTINO exists and parses as True. In every other case
                    ' CalcolaProvvigioni receives Nothing as the bracket.
                    Dim objScaglione As FunzioniListini.Scaglione = Nothing

                    ' Boolean.Parse accepts only "True" or "False" in any letter case. A value
                    ' such as "1" throws FormatException, which the outer Catch turns into a False
                    ' result for the whole import.
                    If rigaOrdInTransito.Prodotto <> "" AndAlso rigaOrdInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaVendita Then
                        'richiamo la stessa function utilizzata nel controbo lato client di ricalcolo listini
                        If Parametri.ContainsKey("UTILIZZALISTINO") AndAlso Boolean.Parse(Parametri("UTILIZZALISTINO")) = True Then
                            objScaglione = objFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, rigaOrdInTransito.Prodotto, DataValiditaListino, rigaOrdInTransito.QuantitaVendita, Me.Login.ValutaAzienda,
                                                                          objCliente.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, objCliente.Codice,
                                                                          objCliente.ClienteFatturazione, objCliente.CategoriaAppartenenza,
                                                                          objCliente.Consorzio, objCliente.Associazione, "", False, TipoListino, "", rigaOrdInTransito.UMVendita, rigaOrdInTransito.ChiaveListino)
                        End If
                    End If

                    ' The six commission variables are reset to the customer's zone manager, agent
                    ' and shop with zero percentages before the call. Whatever they hold after
                    ' CalcolaProvvigioni is what the row is inserted with.
                    Capozona = objCliente.Capozona
                    ProvvigioneCapozona = 0
                    Agente = objCliente.Agente
                    ProvvigioneAgente = 0
                    Negozio = objCliente.Negozio
                    ProvvigioneNegozio = 0
                    ' A False result from the commission calculation aborts the import. Rows
                    ' already inserted in earlier iterations stay pending in the caller's
                    ' transaction.
                    If objFunzioniListini.CalcolaProvvigioni(DBdata, DBdataTran, objScaglione, objCliente,
                                 objCliente.AttributiFinanziari, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) = False Then
                        Throw New Exception("er_CalcolaProvvigioni")
                    End If
                End If


                ' Order-level values (key, number, date, customer, reason, warehouse, currency)
                ' come from the header, and product, quantity, price and discounts come from the
                ' staged row. The commission values come from the possibly recalculated variables.
                ' This pass is the only one that forwards AbilitaApprovigionamento, and Elabora is
                ' passed as the processing flag.
                Dim ChiaveRiga As Integer = InserisciRigaOrdineVendita(DBdata, DBdataTran, Ordine.Chiave, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.IntestatarioOriginale, Ordine.ClienteFatturazione, _
                                                           dataCons, DataConsegnaConfermata, 0, 0, Ordine.Causale, Ordine.Magazzino, Ordine.Valuta, rigaOrdInTransito.TipoProdotto, rigaOrdInTransito.TipoRiga, rigaOrdInTransito.Prodotto, rigaOrdInTransito.UnitaMisura, rigaOrdInTransito.Quantita, rigaOrdInTransito.Prezzo, rigaOrdInTransito.Sconto1, rigaOrdInTransito.Sconto2, rigaOrdInTransito.Sconto3, rigaOrdInTransito.Sconto4, rigaOrdInTransito.Sconto5, rigaOrdInTransito.Sconto6, rigaOrdInTransito.Sconto7, rigaOrdInTransito.Sconto8, rigaOrdInTransito.Sconto9, rigaOrdInTransito.ScontoNC, rigaOrdInTransito.Riferimenti, rigaOrdInTransito.DataRiferimenti, "", False, rigaOrdInTransito.CodiceIva, _
                                                            rigaOrdInTransito.UtenteProprietario, Capozona, ProvvigioneCapozona, _
                                                            Agente, ProvvigioneAgente, _
                                                            Negozio, ProvvigioneNegozio, _
                                                            rigaOrdInTransito.Promozione, rigaOrdInTransito.DistintaBase, rigaOrdInTransito.Coupon, rigaOrdInTransito.Commessa, rigaOrdInTransito.Omaggio, _
                                                            MemorizzaDistintaElos, False, AbilitaApprovigionamento, "", False, Elabora, 0, 0, rigaOrdInTransito.DescrizioneProdotto, objClienteFatturazione.Consorzio, objClienteFatturazione.Associazione, objCliente.AreaManager, 0, objMegaConsorzio, rigaOrdInTransito.UMVendita, rigaOrdInTransito.QuantitaVendita, rigaOrdInTransito.PrezzoVendita, False, rigaOrdInTransito.ProporzionaValoreSuFatt, False, rigaOrdInTransito.PrezzoNettoListino)

                ' The insert returns the new row key, so zero or a negative value is treated as a
                ' failed insert.
                If ChiaveRiga <= 0 Then
                    Throw New Exception("er_InserisciRigheOrdine")
                End If

                If Trim(rigaOrdInTransito.GruppoImballi) <> "" Then
                    'Memorizzo il gruppo imballi            
                    Dim DataConsImballo As Integer = dataCons
                    ' The packaging date starts from dataCons, which may be the header's requested
                    ' date. It is replaced by the row's raw confirmed date when that is a valid
                    ' date. The header's confirmed date is never used for packaging.
                    If Utility.IsDate(rigaOrdInTransito.DataConsegnaConfermata) = True Then DataConsImballo = rigaOrdInTransito.DataConsegnaConfermata
                    If InserisciGruppoImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga, Ordine.Chiave, rigaOrdInTransito.GruppoImballi, rigaOrdInTransito.Quantita, 0, FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz, DataConsImballo, objCausaleVen) = False Then
                        Throw New Exception("er_InserisciGruppoImballiRigaOrdine")
                    End If
                End If


                ' Recorded only after the insert and packaging steps succeed, so an entry always
                ' pairs a staged key with an existing order row key.
                ListaCorrispondenzaNuoveChiaviRiga.Add(rigaOrdInTransito.Chiave, ChiaveRiga)

                'Aggiungo le note
                For Each objNota As FunzioniCommenti.Nota In rigaOrdInTransito.ListaNote
                    ' In this pass every note is copied whatever its type. The second and third
                    ' passes keep only user and reference notes.
                    If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, _
                                       Ordine.Chiave, _
                                       objNota.pa, _
                                       objNota.CampiCodice("TIPONOTA"), _
                                       objNota.CampiCodice("RIPORTASUORDINE"), _
                                       objNota.CampiCodice("RIPORTASUALLESTIMENTO"), _
                                       objNota.CampiCodice("RIPORTASUDDT"), _
                                       objNota.CampiCodice("RIPORTASUFATTURA"), _
                                       False, _
                                       objNota.CampiCodice("RIPORTASUORDINEPRODUZIONE")) = False Then
                        Throw New Exception("er_InserisciRigaNotaOrdine")
                    End If
                Next
                Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaOrdineInTransito(rigaOrdInTransito)

                ' References and stock recalculation apply only to sales rows. Other row types are
                ' just inserted and then removed from staging.
                If rigaOrdInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaVendita Then
                    Dim objRef As ReferenzaRigaTransito = objFunzioniOrdini.RecuperaReferenzaRigaTransito(DBdata, DBdataTran, rigaOrdInTransito.Chiave)
                    ' A reference key above 0 means the staged row had a reference. It is copied
                    ' to the new order row, and a failure names the new row key in the exception.
                    If objRef.Chiave > 0 Then
                        If InserisciReferenzaRiga(DBdata, DBdataTran, Ordine.Chiave, ChiaveRiga, objRef.CodiceReferenza, objRef.DescrizioneReferenza, objRef.Etichette, objRef.DescrizioneAggiuntiva) = False Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRiga)
                    End If


                    'ricalcolo le giacenze del prodotto inserito nella riga, dato che mi sono state tolte anche 
                    ' le giacenze dagli impegni degli ordini in transito
                    If objFunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, rigaOrdInTransito.Prodotto, Ordine.Magazzino) = False Then
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & rigaOrdInTransito.Prodotto & "_" & Ordine.Magazzino)
                    End If
                End If

                ' Deleting the staged row is the last step of each iteration. By then the
                ' reference has been read through the staged key and the stock for the product has
                ' been recalculated.
                If EliminaRigaOrdineVenditaInTransito(DBdata, DBdataTran, rigaOrdInTransito) = False Then
                    Throw New Exception("er_EliminaRigaOrdineVenditaInTransito")
                End If
            Next

            'Ora devo riportare in ordine anche le componenti delle distinte basi presenti nel carrello provvisorio
            Dim ListaRigheOrdineInTransitoDaDistintaBase As ArrayList = RecuperaRigheOrdineVenditaInTransitoDaChiaviDistintaBase(DBdata, DBdataTran, ListaChiaviRigheDistintaInTransito, True)
            ' Second pass: bill-of-materials components. Commissions are taken from the staged row
            ' as they are, and procurement is always passed as False.
            For Each rigaOrdInTransito As RigaOrdineInTransito In ListaRigheOrdineInTransitoDaDistintaBase

                'Per poterle elaborare devono avere:
                '   Codice prodotto e confezione
                '   Spedire a
                '   Qta ordin /confermata
                'e non devono avere ristampa etichette
                ' e non ci dev'essere giacenza da scaricare
                Dim Elabora As Boolean = True
                If Trim(rigaOrdInTransito.GruppoImballi) <> "" Then Elabora = False


                Dim dataCons As Integer = 0
                If rigaOrdInTransito.DataConsegnaRichiesta > 0 Then dataCons = rigaOrdInTransito.DataConsegnaRichiesta Else If rigaOrdInTransito.DataConsegnaRichiesta = 0 AndAlso Ordine.DataConsegnaRichiesta > 0 Then dataCons = Ordine.DataConsegnaRichiesta

                Dim DataConsegnaConfermata As Integer = 0
                ' The same date fallback as the first pass, written on a single line: a row value
                ' of 0 takes the header's positive date, and a negative row value gives 0.
                If rigaOrdInTransito.DataConsegnaConfermata > 0 Then DataConsegnaConfermata = rigaOrdInTransito.DataConsegnaConfermata Else If rigaOrdInTransito.DataConsegnaConfermata = 0 AndAlso Ordine.DataConsegnaConfermata > 0 Then DataConsegnaConfermata = Ordine.DataConsegnaConfermata

                ' The insert matches the first pass except for two things. Commission fields come
                ' straight from the staged row, and the procurement argument is fixed to False.
                Dim ChiaveRiga As Integer = InserisciRigaOrdineVendita(DBdata, DBdataTran, Ordine.Chiave, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.IntestatarioOriginale, Ordine.ClienteFatturazione, _
                                                           dataCons, DataConsegnaConfermata, 0, 0, Ordine.Causale, Ordine.Magazzino, Ordine.Valuta, rigaOrdInTransito.TipoProdotto, rigaOrdInTransito.TipoRiga, rigaOrdInTransito.Prodotto, rigaOrdInTransito.UnitaMisura, rigaOrdInTransito.Quantita, rigaOrdInTransito.Prezzo, rigaOrdInTransito.Sconto1, rigaOrdInTransito.Sconto2, rigaOrdInTransito.Sconto3, rigaOrdInTransito.Sconto4, rigaOrdInTransito.Sconto5, rigaOrdInTransito.Sconto6, rigaOrdInTransito.Sconto7, rigaOrdInTransito.Sconto8, rigaOrdInTransito.Sconto9, rigaOrdInTransito.ScontoNC, rigaOrdInTransito.Riferimenti, rigaOrdInTransito.DataRiferimenti, "", False, rigaOrdInTransito.CodiceIva, _
                                                            rigaOrdInTransito.UtenteProprietario, rigaOrdInTransito.Capozona, rigaOrdInTransito.ProvvigioneCapozona, _
                                                            rigaOrdInTransito.Agente, rigaOrdInTransito.ProvvigioneAgente, _
                                                            rigaOrdInTransito.Negozio, rigaOrdInTransito.ProvvigioneNegozio, _
                                                            rigaOrdInTransito.Promozione, rigaOrdInTransito.DistintaBase, rigaOrdInTransito.Coupon, rigaOrdInTransito.Commessa, rigaOrdInTransito.Omaggio, _
                                                            MemorizzaDistintaElos, False, False, "", False, Elabora, 0, 0, rigaOrdInTransito.DescrizioneProdotto, objClienteFatturazione.Consorzio, objClienteFatturazione.Associazione, objCliente.AreaManager, 0, objMegaConsorzio, rigaOrdInTransito.UMVendita, rigaOrdInTransito.QuantitaVendita, rigaOrdInTransito.PrezzoVendita, False, rigaOrdInTransito.ProporzionaValoreSuFatt, False, rigaOrdInTransito.PrezzoNettoListino)

                If ChiaveRiga <= 0 Then
                    Throw New Exception("er_InserisciRigheOrdine")
                End If

                If Trim(rigaOrdInTransito.GruppoImballi) <> "" Then
                    'Memorizzo il gruppo imballi            
                    Dim DataConsImballo As Integer = dataCons
                    ' As in the first pass, a valid confirmed date on the staged row overrides the
                    ' requested-date fallback for the packaging group.
                    If Utility.IsDate(rigaOrdInTransito.DataConsegnaConfermata) = True Then DataConsImballo = rigaOrdInTransito.DataConsegnaConfermata
                    If InserisciGruppoImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga, Ordine.Chiave, rigaOrdInTransito.GruppoImballi, rigaOrdInTransito.Quantita, 0, FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz, DataConsImballo, objCausaleVen) = False Then
                        Throw New Exception("er_InserisciGruppoImballiRigaOrdine")
                    End If
                End If


                ' Keys share the map with the first pass, so a component whose staged key was
                ' already handled raises a duplicate-key exception.
                ListaCorrispondenzaNuoveChiaviRiga.Add(rigaOrdInTransito.Chiave, ChiaveRiga)

                'Aggiungo le note
                For Each objNota As FunzioniCommenti.Nota In rigaOrdInTransito.ListaNote
                    'ATTENZIONE!!! SOLO LE NOTE DI TIPO UTENTE E TIPO REFERENZA DEVONO ESSERE RIPORTATE DAL CARRELLO PROVVISORIO -- NELLO SPECIFICO LE NOTE DI TIPO PROMOZIONALE
                    'SI ALIMENTANO DAL RECUPERO DELL'IMPEGNO PROMOZIONALE CON TIPOLOGIA: VENDITA IN DATA ATTUALE
                    If objNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse objNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Then
                        If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, _
                                           Ordine.Chiave, _
                                           objNota.pa, _
                                           objNota.CampiCodice("TIPONOTA"), _
                                           objNota.CampiCodice("RIPORTASUORDINE"), _
                                           objNota.CampiCodice("RIPORTASUALLESTIMENTO"), _
                                           objNota.CampiCodice("RIPORTASUDDT"), _
                                           objNota.CampiCodice("RIPORTASUFATTURA"), _
                                           False, _
                                           objNota.CampiCodice("RIPORTASUORDINEPRODUZIONE")) = False Then
                            Throw New Exception("er_InserisciRigaNotaOrdine")
                        End If
                    End If
                Next

                Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaOrdineInTransito(rigaOrdInTransito)

                If rigaOrdInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaVendita Then
                    Dim objRef As ReferenzaRigaTransito = objFunzioniOrdini.RecuperaReferenzaRigaTransito(DBdata, DBdataTran, rigaOrdInTransito.Chiave)
                    If objRef.Chiave > 0 Then
                        If InserisciReferenzaRiga(DBdata, DBdataTran, Ordine.Chiave, ChiaveRiga, objRef.CodiceReferenza, objRef.DescrizioneReferenza, objRef.Etichette, objRef.DescrizioneAggiuntiva) = False Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRiga)
                    End If


                    'ricalcolo le giacenze del prodotto inserito nella riga, dato che mi sono state tolte anche 
                    ' le giacenze dagli impegni degli ordini in transito
                    If objFunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, rigaOrdInTransito.Prodotto, Ordine.Magazzino) = False Then
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & rigaOrdInTransito.Prodotto & "_" & Ordine.Magazzino)
                    End If
                End If

                ' Removing the component from staging comes after its reference and stock steps,
                ' as in the first pass.
                If EliminaRigaOrdineVenditaInTransito(DBdata, DBdataTran, rigaOrdInTransito) = False Then
                    Throw New Exception("er_EliminaRigaOrdineVenditaInTransito")
                End If

            Next

            'Ora devo riportare in ordine anche le componenti dei Pacchetti promozionali presenti nella lista provvisoria           
            Dim ListaRigheOrdineInTransitoDaPromozioni As ArrayList = RecuperaRigheOrdineVenditaInTransitoDaChiaviPromozioni(DBdata, DBdataTran, ListaChiaviRighePromozioniInTransito, True)
            ' Third pass: promotional-package components. It follows the second pass step by step,
            ' with staged commissions and procurement off.
            For Each RigaOrdineInTrans As RigaOrdineInTransito In ListaRigheOrdineInTransitoDaPromozioni

                Dim Elabora As Boolean = True
                If Trim(RigaOrdineInTrans.GruppoImballi) <> "" Then Elabora = False

                Dim dataCons As Integer = 0
                If RigaOrdineInTrans.DataConsegnaRichiesta > 0 Then dataCons = RigaOrdineInTrans.DataConsegnaRichiesta Else If RigaOrdineInTrans.DataConsegnaRichiesta = 0 AndAlso Ordine.DataConsegnaRichiesta > 0 Then dataCons = Ordine.DataConsegnaRichiesta

                Dim DataConsegnaConfermata As Integer = 0
                ' The confirmed-date fallback is identical to the other passes: the header value
                ' is used only when the row holds exactly 0.
                If RigaOrdineInTrans.DataConsegnaConfermata > 0 Then DataConsegnaConfermata = RigaOrdineInTrans.DataConsegnaConfermata Else If RigaOrdineInTrans.DataConsegnaConfermata = 0 AndAlso Ordine.DataConsegnaConfermata > 0 Then DataConsegnaConfermata = Ordine.DataConsegnaConfermata

                ' The insert call is the same as the second pass, with the staged commissions,
                ' procurement False and Elabora from the packaging test.
                Dim ChiaveRiga As Integer = InserisciRigaOrdineVendita(DBdata, DBdataTran, Ordine.Chiave, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.IntestatarioOriginale, Ordine.ClienteFatturazione, _
                                                           dataCons, DataConsegnaConfermata, 0, 0, Ordine.Causale, Ordine.Magazzino, Ordine.Valuta, RigaOrdineInTrans.TipoProdotto, RigaOrdineInTrans.TipoRiga, RigaOrdineInTrans.Prodotto, RigaOrdineInTrans.UnitaMisura, RigaOrdineInTrans.Quantita, RigaOrdineInTrans.Prezzo, RigaOrdineInTrans.Sconto1, RigaOrdineInTrans.Sconto2, RigaOrdineInTrans.Sconto3, RigaOrdineInTrans.Sconto4, RigaOrdineInTrans.Sconto5, RigaOrdineInTrans.Sconto6, RigaOrdineInTrans.Sconto7, RigaOrdineInTrans.Sconto8, RigaOrdineInTrans.Sconto9, RigaOrdineInTrans.ScontoNC, RigaOrdineInTrans.Riferimenti, RigaOrdineInTrans.DataRiferimenti, "", False, RigaOrdineInTrans.CodiceIva, _
                                                            RigaOrdineInTrans.UtenteProprietario, RigaOrdineInTrans.Capozona, RigaOrdineInTrans.ProvvigioneCapozona, _
                                                            RigaOrdineInTrans.Agente, RigaOrdineInTrans.ProvvigioneAgente, _
                                                            RigaOrdineInTrans.Negozio, RigaOrdineInTrans.ProvvigioneNegozio, _
                                                            RigaOrdineInTrans.Promozione, RigaOrdineInTrans.DistintaBase, RigaOrdineInTrans.Coupon, RigaOrdineInTrans.Commessa, RigaOrdineInTrans.Omaggio, _
                                                            MemorizzaDistintaElos, False, False, "", False, Elabora, 0, 0, RigaOrdineInTrans.DescrizioneProdotto, objClienteFatturazione.Consorzio, objClienteFatturazione.Associazione, objCliente.AreaManager, 0, objMegaConsorzio, RigaOrdineInTrans.UMVendita, RigaOrdineInTrans.QuantitaVendita, RigaOrdineInTrans.PrezzoVendita, False, RigaOrdineInTrans.ProporzionaValoreSuFatt, False, RigaOrdineInTrans.PrezzoNettoListino)

                If ChiaveRiga <= 0 Then
                    Throw New Exception("er_InserisciRigheOrdine")
                End If

                If Trim(RigaOrdineInTrans.GruppoImballi) <> "" Then
                    'Memorizzo il gruppo imballi            
                    Dim DataConsImballo As Integer = dataCons
                    If Utility.IsDate(RigaOrdineInTrans.DataConsegnaConfermata) = True Then DataConsImballo = RigaOrdineInTrans.DataConsegnaConfermata
                    If InserisciGruppoImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga, Ordine.Chiave, RigaOrdineInTrans.GruppoImballi, RigaOrdineInTrans.Quantita, 0, FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz, DataConsImballo, objCausaleVen) = False Then
                        Throw New Exception("er_InserisciGruppoImballiRigaOrdine")
                    End If
                End If


                ' Promotional components join the same key map, so a staged key repeated from
                ' earlier passes aborts the import.
                ListaCorrispondenzaNuoveChiaviRiga.Add(RigaOrdineInTrans.Chiave, ChiaveRiga)

                'Aggiungo le note
                For Each objNota As FunzioniCommenti.Nota In RigaOrdineInTrans.ListaNote
                    ' The note filter is the same as the second pass. Only user and reference
                    ' notes are copied from staging, and other types are skipped silently.
                    If objNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse objNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Then
                        If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, _
                                           Ordine.Chiave, _
                                           objNota.pa, _
                                           objNota.CampiCodice("TIPONOTA"), _
                                           objNota.CampiCodice("RIPORTASUORDINE"), _
                                           objNota.CampiCodice("RIPORTASUALLESTIMENTO"), _
                                           objNota.CampiCodice("RIPORTASUDDT"), _
                                           objNota.CampiCodice("RIPORTASUFATTURA"), _
                                           False, _
                                           objNota.CampiCodice("RIPORTASUORDINEPRODUZIONE")) = False Then
                            Throw New Exception("er_InserisciRigaNotaOrdine")
                        End If
                    End If
                Next
                Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdineInTrans)

                If RigaOrdineInTrans.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaVendita Then
                    Dim objRef As ReferenzaRigaTransito = objFunzioniOrdini.RecuperaReferenzaRigaTransito(DBdata, DBdataTran, RigaOrdineInTrans.Chiave)
                    If objRef.Chiave > 0 Then
                        If InserisciReferenzaRiga(DBdata, DBdataTran, Ordine.Chiave, ChiaveRiga, objRef.CodiceReferenza, objRef.DescrizioneReferenza, objRef.Etichette, objRef.DescrizioneAggiuntiva) = False Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRiga)
                    End If


                    'ricalcolo le giacenze del prodotto inserito nella riga, dato che mi sono state tolte anche 
                    ' le giacenze dagli impegni degli ordini in transito
                    If objFunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, RigaOrdineInTrans.Prodotto, Ordine.Magazzino) = False Then
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & RigaOrdineInTrans.Prodotto & "_" & Ordine.Magazzino)
                    End If
                End If

                ' Removal from staging happens only after every earlier step for this component
                ' has succeeded.
                If EliminaRigaOrdineVenditaInTransito(DBdata, DBdataTran, RigaOrdineInTrans) = False Then
                    Throw New Exception("er_EliminaRigaOrdineVenditaInTransito")
                End If

            Next
            'Ricalcolo le date di consegna
            Dim DataConsCalcolata As Integer = 0
            ' Passed as True on every CalcolaDataCons call below. DataConsCalcolata is overwritten
            ' for each row that needs it.
            Dim AggiornaDataoraConferma As Boolean = True
            ' Builds the row-type filter as the two enum values converted to integers and joined
            ' by a comma. This keeps only sales and continuation rows.
            Dim ListaFiltriStato As String = CType(TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaVendita, Integer) & "," & CType(TelnoVan.TelnoVan.TipoRigaCicloAttivo.Continuazione, Integer)
            ' Reads back the order's rows by order key, so rows that existed before this import
            ' are also checked, not only the ones just inserted. Notes come back in HTML form.
            Dim ListaRighe As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, Ordine.Chiave, , , FunzioniCommenti.ModalitaRestituzioneNota.Html, ListaFiltriStato)

            For Each Riga As RigaOrdine In ListaRighe
                ' Only rows without a valid confirmed date get one computed. Rows whose confirmed
                ' date came from staging or the header are left untouched.
                If Utility.IsDate(Riga.DataConsegnaConfermata) = False Then
                    ' The date is computed from the row's entry date, requested date, warehouse,
                    ' product and quantity, with "dt_ordven_rows" passed as the table name.
                    DataConsCalcolata = objFunzioniPWStandard.CalcolaDataCons(DBdata, DBdataTran, "dt_ordven_rows", Riga.DataImmissione, Riga.DataConsegnaRichiesta, Riga.Magazzino, Riga.Prodotto, Riga.Quantita, AggiornaDataoraConferma)
                    ' The row is rewritten with all its current values read back above, so only
                    ' the confirmed date changes. RicalcoloPrzNetto is converted to Boolean for
                    ' the call.
                    If ModificaRigaOrdineVendita(DBdata, DBdataTran, Riga.Chiave, Riga.Prodotto, Riga.DataConsegnaRichiesta, DataConsCalcolata, Riga.UnitaMisura, Riga.Quantita, Riga.Prezzo, Riga.Sconto1, _
                                                        Riga.Sconto2, Riga.Sconto3, Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7, Riga.Sconto8, Riga.Sconto9, Riga.ScontoNC, Riga.CodiceIva, _
                                                        Riga.Riferimenti, Riga.DataRiferimenti, Riga.Capozona, Riga.ProvvigioneCapozona, Riga.Agente, Riga.ProvvigioneAgente, Riga.Negozio, _
                                                        Riga.ProvvigioneNegozio, Riga.Magazzino, Riga.Sollecito, Riga.Omaggio, MemorizzaDistintaElos, False, False, Riga.DataAcquisizione, Riga.DescrizioneProdotto, _
                                                        Riga.Promozione, Convert.ToBoolean(Riga.RicalcoloPrzNetto), Riga.DataConsegnaStampa, Riga.UMVendita, Riga.QuantitaVendita, Riga.PrezzoVendita, Riga.Commessa, Riga.Valuta, Riga.PrezzoNettoListino) = False Then
                        ' A failed update names the row key. Updates already made to earlier rows
                        ' remain pending in the transaction.
                        Throw New Exception("er_ModificaRigaOrdVe_" & Riga.Chiave)
                    End If
                End If
            Next

            ' The header is updated only on request, and aggFlagStampato is forwarded to that
            ' update.
            If AggiornaTestataOrdine Then
                If AggiornaTestataOrdineVendita(DBdata, DBdataTran, Ordine.Chiave, aggFlagStampato) = False Then Throw New Exception("er_AggiornaTestataOrdineVendita_k_" & Ordine.Chiave)
            End If
            'Aggiorno eventualmente le spese e gli imballi
            If CalcolaSpeseAggAuto(DBdata, DBdataTran, dbDataRead, Ordine.Chiave) < 0 Then
                ' A negative result from the automatic charge and packaging recalculation counts
                ' as failure. Zero or any positive value lets the import succeed.
                Throw New Exception("er_CalcolaSpeseAggAuto_" & Ordine.Chiave)
            End If

            ' True is reached only when all three passes, the date fill-in, the optional header
            ' update and the charge recalculation completed without an exception.
            Return True

        Catch ex As Exception
            ' Every failure, whether a thrown error code or a library exception such as a
            ' duplicate key or a parse error, is logged with the current user and reported only as
            ' False. Writes already made stay in DBdataTran for the caller to handle.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region
End Class
