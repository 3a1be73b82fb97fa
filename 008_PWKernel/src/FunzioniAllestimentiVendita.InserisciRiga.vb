' Inserts one sale-preparation (allestimento) row inside the caller's ODBC transaction and brings
' everything tied to it up to date. The method first checks the header. It then works out the
' discounted price, the sale amounts and the row weight, and takes commission and job data from
' the source order row if there is one. After the row is written it copies notes from the order
' row, from that row's offer and from the product. It then copies or recalculates the packaging,
' updates stock, updates the order's progress and, if asked, the header. Any failure is logged and
' ends the method with -1, so one return value signals success or failure for the whole sequence.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc


Partial Public Class FunzioniAllestimentiVendita


    ''' <summary>
    ''' Returns the key of the new row, or -1 after logging if any step throws. The steps share
    ''' DBdata and DBdataTran, and nothing is committed or rolled back here, so the caller decides
    ''' what happens to the partial writes after a -1.
    ''' </summary>
    Public Function InserisciRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal NumeroAllestimento As String, ByVal DataAllestimento As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal DataConsegnaRichiesta As Integer, ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Valuta As String, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Sconto1 As Double, ByVal Sconto2 As Double, ByVal Sconto3 As Double, ByVal Sconto4 As Double, ByVal Sconto5 As Double, ByVal Sconto6 As Double, ByVal Sconto7 As Double, ByVal Sconto8 As Double, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal ChiavePadre As String, ByVal CodiceIva As String, ByVal ChiaveOrdineVendita As Integer, ByVal ChiaveRigaOrdineVendita As Integer, ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Omaggio As Boolean, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal DescProdotto As String, ByVal TipoConfezione As TipoConfezione, ByVal aggFlagStampato As Boolean, ByVal KKit As Integer, ByVal Commessa As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal) As Integer

        ' Every check below throws instead of returning early, so all failures end in the single
        ' Catch at the bottom.
        Try

            ' Helper objects built from the same Login as this class; they are used for order,
            ' product, customer, element and price-list lookups.
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniListini As New FunzioniListini(Login)

            'testo se la testata allestimento esiste oppure no
            Dim TestataAllestimento As TestataAllestimentoVendita

            'controllo e recupero la testata dell'allestimento di vendita
            TestataAllestimento = Me.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)

            ' A header key of zero or less means the header was not found. The row is then never
            ' written.
            If TestataAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita " & ChiaveAllestimento)

            Dim PrezzoScontato As Decimal
            Dim PrezzoScontatoValutaEur As Decimal


            ' The discounted price starts from PrezzoVendita, the price in the sale unit, with
            ' nine discounts applied. Prezzo is only passed through to the stored row.
            PrezzoScontato = FunzioniListini.CalcolaPrezzoScontatoListino(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)


            'nel caso di omaggio azzero il prezzo da inserire
            If Omaggio = True Then
                ' A free item keeps its quantities and list price but has zero for both amounts
                ' computed below.
                PrezzoScontato = 0
            End If

            'faccio il cambio valuta sul prezzo unitario
            Dim Cambio As Decimal = 1
            ' When the document currency equals the company currency, the converted price stays
            ' equal to the discounted price and Cambio stays 1.
            PrezzoScontatoValutaEur = PrezzoScontato

            ' The conversion uses the header's DataAllestimento rather than the DataAllestimento
            ' parameter, so the exchange rate matches the date stored on the header.
            If Login.ValutaAzienda <> Valuta Then
                '10/03/2010 la data da considerare è quella della Testata
                PrezzoScontatoValutaEur = Me.Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, Valuta, TestataAllestimento.DataAllestimento, PrezzoScontato, Cambio)
            End If

            'CALCOLO
            Dim ImportoVendita As Decimal = Decimal.Multiply(PrezzoScontato, QuantitaVendita)
            ' Both amounts scale with the sale-unit quantity; for example, 12.50 discounted times
            ' QuantitaVendita 4 gives ImportoVendita 50.00.
            Dim ImportoVenditaValutaEur = Decimal.Multiply(PrezzoScontatoValutaEur, QuantitaVendita)

            Dim DatiElemento As FunzioniElementi.AnagraficaElementi

            'prelevo l'anagrafica dell'intestatario *****************************************************
            DatiElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' If(..., "") treats a missing code the same as a blank one. The customer record is
            ' needed later for its language when product notes are filtered.
            If If(DatiElemento.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Intestatario)
            ' ********************************************************************************************

            Dim PesoRigaAllestimento As Decimal = 0
            ' Rows that are not products keep weight zero.
            Dim PesoUnitario As Decimal = 0

            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                Dim PesoUnitarioVendita As Decimal = 0

                'tengo conto dell'unita di misura principale delle distinte
                'prelevo dall'anagrafica del prodotto il peso nella unita di misura principale
                'nel caso delle distinte devo tenere anche conto della quantita della riga distinta
                'per cui devo moltiplicare il valore unitario per la quantita del componente


                If (Utility.GetCodeValue(Login.DBAziendaString, "an_unitmisurapeso", UMVendita, "CODICE", "CODICE") & "").trim <> "" Then


                    ' UMVendita appears in the weight-unit table, so the sale unit is itself a
                    ' weight unit, and the sale quantity is converted directly without reading the
                    ' product record.
                    PesoUnitarioVendita = Me.Utility.ConversionePesoProdotti(DBdata, DBdataTran, UMVendita, QuantitaVendita)
                    ' -1 is the conversion routine's failure value and aborts the insert.
                    If PesoUnitarioVendita = -1 Then Throw New Exception("er_ ConversionePesoProdotti")

                    PesoUnitario = PesoUnitarioVendita

                    ' PesoUnitarioVendita already covers the whole QuantitaVendita, so it is the
                    ' row weight.
                    PesoRigaAllestimento = PesoUnitarioVendita

                Else

                    Dim Prodotto As FunzioniProdotti.Prodotto
                    Dim PesoUnitarioMP As Decimal = 0
                    Dim FunzioniMagazzino As New FunzioniMagazzino(Login)


                    'assegno il prodotto
                    Prodotto = FunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
                    If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)

                    ' The product's stored weight is normalised from the product's own weight
                    ' unit; -1 again signals failure.
                    PesoUnitarioMP = Me.Utility.ConversionePesoProdotti(DBdata, DBdataTran, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                    If PesoUnitarioMP = -1 Then Throw New Exception("er_ ConversionePesoProdotti")

                    Dim Fattore As Decimal
                    ' Factor between the product's warehouse unit and the sale unit; zero means no
                    ' conversion is defined and is treated as an error.
                    Fattore = FunzioniMagazzino.CalcolaFattoreConversione(DBdata, DBdataTran, Prodotto.Codice, Prodotto.UnitaMisuraMagazzino, UMVendita, False, )


                    'nel caso ci siano problemi sul prezzo
                    If Fattore = 0 Then
                        Throw New Exception("er_ ConversionePesoProdotti")
                    Else


                        ' Unit weight in the sale unit, rounded to four decimals; for example,
                        ' 0.25 × 12 gives 3.0000.
                        PesoUnitario = Math.Round((PesoUnitarioMP * Fattore), 4)

                        PesoRigaAllestimento = PesoUnitario * Quantita

                    End If

                End If

            End If

            ' Commission and area data stay empty or zero unless the row comes from an order row.
            Dim CapoZona As String = ""
            Dim ProvvigioneCapozona As Decimal = 0
            Dim Agente As String = ""
            Dim ProvvigioneAgente As Decimal = 0
            Dim Negozio As String = ""
            Dim ProvvigioneNegozio As Decimal = 0

            Dim RigaOrdine As New FunzioniOrdiniVendita.RigaOrdine

            ' Only rows linked to an order row inherit its agents, commissions and job.
            If ChiaveRigaOrdineVendita > 0 Then


                RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdineVendita)

                If RigaOrdine.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineVendita")
                Else
                    CapoZona = RigaOrdine.Capozona
                    ProvvigioneCapozona = RigaOrdine.ProvvigioneCapozona
                    Agente = RigaOrdine.Agente
                    ProvvigioneAgente = RigaOrdine.ProvvigioneAgente
                    Negozio = RigaOrdine.Negozio
                    ProvvigioneNegozio = RigaOrdine.ProvvigioneNegozio
                    ' The order row's Commessa replaces the value passed in, so linked rows always
                    ' carry the order's job.
                    Commessa = RigaOrdine.Commessa
                End If

            End If

            'INSERISCO LA RIGA
            Dim ChiaveRiga As Integer = Me.InserisciRigaAllestimento_Dati(DBdata, DBdataTran, ChiaveAllestimento, NumeroAllestimento, DataAllestimento, CausaleVendita, Magazzino,
                                                                    Intestatario, ClienteFatturazione, Valuta, DataConsegnaRichiesta, TipoProdotto,
                                                                    TipoRiga, CodiceProdotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3,
                                                                    Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti,
                                                                    DataRiferimenti, ChiavePadre, ChiaveOrdineVendita, ChiaveRigaOrdineVendita, CodiceIva,
                                                                    PesoRigaAllestimento, 0, CapoZona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio,
                                                                    ProvvigioneNegozio, Promozione, DistintaBase, Coupon, Omaggio,
                                                                    DescProdotto, TipoConfezione, KKit, Commessa, UMVendita, QuantitaVendita, PrezzoVendita,
                                                                    ImportoVendita, ImportoVenditaValutaEur)

            ' The row is written with the computed weight and the two sale amounts; a key of zero
            ' or less means the insert failed.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaAllestimento_Dati")

            'controllo se la riga deriva da ordine o ddt
            'inserisco le note di tipo ordine
            Dim RigaOrdineAllestimento As FunzioniOrdiniVendita.RigaOrdine

            '19/01/2012
            If ChiaveRigaOrdineVendita > 0 Then

                '5/07/2011 aggiunto terzo parametro TRUE per valorizzare righe ordine vendita.listanote
                RigaOrdineAllestimento = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdineVendita, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                ' This second read of the same order row also loads its notes in TextBox format,
                ' which the first read did not request.
                If RigaOrdineAllestimento.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdineVendita)
                End If

                ' A missing note list is an error, while an empty list simply copies nothing.
                If RigaOrdineAllestimento.ListaNote Is Nothing Then
                    Throw New Exception("er_ChiaveRigaOrdineVendita_Note_" & ChiaveRigaOrdineVendita)
                End If

                ' Only user, reference and product-derived notes are candidates. Each keeps its
                ' own type and its DDT and invoice flags on the new row.
                For Each Nota As FunzioniCommenti.Nota In RigaOrdineAllestimento.ListaNote
                    'modifica effettuata 3/12/2010
                    If Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Utente Or Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Or Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto Then

                        ' Boolean.Parse throws on a value that is neither True nor False, and that
                        ' throw also ends in -1.
                        If Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUALLESTIMENTO") & "") = True Then

                            'inserisco la Nota
                            If Me.InserisciNotaRigaAllestimento(DBdata, DBdataTran, ChiaveRiga, ChiaveAllestimento, Nota.Testo, CType(Nota.CampiCodice.Item("TIPONOTA"), FunzioniCommenti.TipoNota), Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUALLESTIMENTO") & ""), Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUDDT") & ""), Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUFATTURA") & "")) = False Then
                                Throw New Exception("impossibile inserire")
                            End If
                        End If
                    End If
                Next

                'se la riga deriva da un'offerta allora copio le note da inserire nell'allestimento

                If RigaOrdineAllestimento.ChiaveRigaOfferta > 0 Then

                    ' The offer is reached only through the order row, so a row with no order
                    ' never gets offer notes.
                    Dim FunzioniOfferteVendita As New FunzioniOfferteVendita(Login)

                    Dim ListaNoteOfferta As ArrayList

                    ListaNoteOfferta = FunzioniOfferteVendita.RecuperaNoteRigaOfferta(DBdata, DBdataTran, RigaOrdineAllestimento.ChiaveRigaOfferta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                    If ListaNoteOfferta Is Nothing Then
                        Throw New Exception("er_RecuperaNoteRigaOfferta_" & RigaOrdineAllestimento.ChiaveRigaOfferta)
                    End If

                    ' Offer notes pass the same type and RIPORTASUALLESTIMENTO filter as order
                    ' notes.
                    For Each Nota As FunzioniCommenti.Nota In ListaNoteOfferta
                        'modifica effettuata 3/12/2010
                        If (Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Utente Or Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Or Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto) Then

                            If Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUALLESTIMENTO") & "") = True Then

                                ' Offer notes already marked for the order are skipped here.
                                If Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUORDINE")) = False Then

                                    'inserisco la Nota
                                    If Me.InserisciNotaRigaAllestimento(DBdata, DBdataTran, ChiaveRiga, ChiaveAllestimento, _
                                                                        Nota.Testo, _
                                                                        CType(Nota.CampiCodice.Item("TIPONOTA"), FunzioniCommenti.TipoNota),
                                                                       Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUALLESTIMENTO") & ""),
                                                                       Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUDDT") & ""),
                                                                       Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUFATTURA") & "")) = False Then
                                        Throw New Exception("impossibile inserire")
                                    End If

                                End If

                            End If

                        End If
                    Next

                End If


            End If

            'INSERISCO LE NOTE DEL PRODOTTO RIPORTATE SULL'allestimento
            Dim ListaNoteProdotto As ArrayList

            'recupero le note collegate a quel prodotto
            '22/10/2009
            ListaNoteProdotto = FunzioniProdotti.RecuperaNote(DBdata, DBdataTran, CodiceProdotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

            ' Product notes are filtered by target document, by language and by origin before they
            ' are copied to the row.
            For Each nota As FunzioniCommenti.Nota In ListaNoteProdotto

                ' TIPIDOCUMENTO is a text field, and each target document is detected by a
                ' substring match.
                If Not (nota.CampiCodice.Item("TIPIDOCUMENTO") & "").trim = "" Then

                    If nota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("ALLESTIMENTOVENDITA") <> -1 Then

                        ' A note with no language applies to every customer; otherwise its
                        ' language must match the customer's language, ignoring case.
                        If (nota.CampiCodice.Item("LINGUA") & "").trim = "" Or (nota.CampiCodice.Item("LINGUA") & "").trim.ToLower = DatiElemento.Lingua.ToLower Then

                            '*************************************************************************************
                            '27/05/2014
                            'riporto la nota nell'allestimento solo se NON deriva da un ordine o da un'offerta
                            'se deriva da un ordine o da un offerta allora in base ai checkbox RIPORTASUORDINE,RIPORTASUDDT e RIPORTASUFATTURA
                            'in fase di controllo dei dati

                            If RigaOrdine.Chiave <= 0 OrElse nota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("ORDINEVENDITA") = (-1) Then
                                ' A note aimed at the order (or at the offer) is skipped when the
                                ' row comes from that order (or offer).
                                If RigaOrdineAllestimento.ChiaveRigaOfferta <= 0 OrElse nota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("OFFERTAVENDITA") = (-1) Then


                                    ' The DDT and invoice flags passed on come from whether
                                    ' DDTVENDITA and FATTURAVENDITA appear in TIPIDOCUMENTO.
                                    Dim InserisciDdt As Boolean = False
                                    Dim InserisciFatt As Boolean = False
                                    Dim InserisciOrdProd As Boolean = False

                                    If nota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") <> (-1) Then InserisciDdt = True
                                    If nota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") <> (-1) Then InserisciFatt = True
                                    If nota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("ORDINEPRODUZIONE") <> (-1) Then InserisciOrdProd = True

                                    'inserisco la Nota
                                    If Me.InserisciNotaRigaAllestimento(DBdata, DBdataTran, ChiaveRiga, ChiaveAllestimento, nota.Testo, FunzioniCommenti.TipoNota.RiportataDaProdotto, True, InserisciDdt, InserisciFatt) = False Then
                                        ' The product note is stored as RiportataDaProdotto and
                                        ' always with RIPORTASUALLESTIMENTO set to true.
                                        Throw New Exception("impossibile inserire")
                                    End If

                                End If
                            End If
                            '*************************************************************************************

                        End If

                    End If

                End If

            Next

            'modifica effettuata 20/07/2007
            'controllo se la riga deriva da ordine
            'se la quantita allestita è uguale all'ordinato (2 variabili identiche e uguali) e se la quantita evasa del componente è uguale alla quantita allestita richiamo la funzione di 
            'ricaricamento del gruppo imballi
            Dim ControlloGruppoImballi As Boolean = True


            ' Packaging is copied from the order only when this row prepares exactly the ordered
            ' quantity. Otherwise it is recalculated from the product further down.
            If ChiaveRigaOrdineVendita > 0 AndAlso CDbl(RigaOrdine.Quantita) = Quantita Then

                '17/01/2012
                Dim QuantitaEvasaCalcolata As Decimal = 0
                Dim ListaImballiRigaOrdine As ArrayList

                ' Order packing rows with an empty component code are the packages themselves;
                ' rows with a code are their components.
                ListaImballiRigaOrdine = FunzioniOrdiniVendita.RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdineVendita)

                ' Only the quantities assigned to package rows are added up, so component
                ' quantities do not count twice.
                For Each ImballoRigaOrdine As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballiRigaOrdine
                    'solo i componenti
                    If (ImballoRigaOrdine.CodiceComponente & "").Trim = "" Then
                        'NB: ko b la quantita di sopra in quanto ko considero anche la quantita evasa manualmente
                        QuantitaEvasaCalcolata += ImballoRigaOrdine.QuantitaAssegnata
                    End If
                Next


                '17/01/2012
                If CDbl(QuantitaEvasaCalcolata) = Quantita Then

                    ' Chiave starts at 1, which is the key used when dt_allven_rows_imb has no
                    ' rows and MAX returns an empty value.
                    Dim Chiave As Integer = 1
                    Dim ChiaveImballoPrecedente As Integer = 0


                    For Each ImballoRigaOrdine As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballiRigaOrdine

                        'se la chiave dell'imballo è diversa allora prelevo il massimo progressivo
                        If ChiaveImballoPrecedente <> ImballoRigaOrdine.ChiaveImballo Then
                            ' A new key is read only when ChiaveImballo changes between
                            ' consecutive rows, so consecutive rows of one order package share one
                            ' key. For example, with ChiaveImballo 7, 7, 9 and a table maximum of
                            ' 20, the first two rows get 21 and the third gets 22.
                            Dim Sql As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_allven_rows_imb"

                            Dim myCMD As New OdbcCommand(Sql, DBdata, DBdataTran)

                            ' Appending "" turns a null MAX into an empty string, and the empty
                            ' string is tested below.
                            Dim ChiaveMassima As String = myCMD.ExecuteScalar & ""

                            If ChiaveMassima.Trim <> "" Then
                                Chiave = Integer.Parse(ChiaveMassima) + 1
                            End If

                        End If


                        ' Each order packing row, package or component, is copied under the
                        ' current key to the new row.
                        Dim ChiaveImballoAllestimento As Integer = Me.InserisciImballoRigaAllestimento_Dati(DBdata, DBdataTran, ChiaveRiga, ChiaveAllestimento, Chiave, ImballoRigaOrdine.CodiceGruppoImballi, ImballoRigaOrdine.CodiceComponente, ImballoRigaOrdine.Magazzino, ImballoRigaOrdine.UM, ImballoRigaOrdine.QuantitaImballi, ImballoRigaOrdine.CapacitaImballo, ImballoRigaOrdine.QuantitaAssegnata, ImballoRigaOrdine.ScaricoComponente, ImballoRigaOrdine.MultiploArrotondamento, ImballoRigaOrdine.TipoComponente)

                        If ChiaveImballoAllestimento <= 0 Then Throw New Exception("er_InserisciImballoRigaAllestimento")

                        ' Once any packing row has been copied, the recalculation from the
                        ' product's packaging group is skipped.
                        ControlloGruppoImballi = False

                        ChiaveImballoPrecedente = ImballoRigaOrdine.ChiaveImballo

                    Next

                    'aggiorno il numero di colli
                    If Me.AggiornaColliRigaAllestimento(DBdata, DBdataTran, ChiaveRiga) = False Then Throw New Exception("er_AggiornaColliRigaAllestimento")

                End If

            End If


            'carico il gruppo imballi definito all'interno dell'anagrafica del prodotto
            If ControlloGruppoImballi = True Then
                ' This runs when the row has no order, when the quantities differ, or when the
                ' order had no packing rows to copy.
                If Me.RicalcolaGruppoImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRiga, True, False) = False Then Throw New Exception("er_RicalcolaGruppoImballiRigaAllestimento_" & CodiceProdotto)
            End If



            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                ' Only product rows add their Quantita to the warehouse's in-preparation stock.
                If FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, CodiceProdotto, Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) = False Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            '24/01/2011
            'aggiorno lo stato di avazamento dell'allestimento dell'ordine qualora l'allestimento derivi da un ordine
            If ChiaveRigaOrdineVendita > 0 Then

                ' The order row's preparation progress is updated after the row and its packaging
                ' exist. The flag decides whether the order header's progress is updated as well.
                If FunzioniOrdiniVendita.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, ChiaveRigaOrdineVendita, AggiornaAvanzamentoTestataOrdine) = False Then Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & ChiaveRigaOrdineVendita)

            End If

            ' Callers inserting several rows can turn this off and update the header once
            ' afterwards.
            If AggiornaTestataAllestimento = True Then
                'aggiorno eventuali relazioni collegate alla testata dell'allestimento
                'NB: funz richiamata nella gestione dell'interfaccia v_frmAllestimentoVen
                If Me.AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, aggFlagStampato, True, True) = False Then Throw New Exception("er_AggiornaTestataAllestimentoVendita")
            End If

            ' Reached only when every step above has succeeded.
            Return ChiaveRiga

        Catch ex As Exception
            ' The error is logged with the current user, and -1 tells the caller the row was not
            ' fully created.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


End Class
