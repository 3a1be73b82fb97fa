' Adds one line to a sales DDT inside the caller's ODBC transaction and returns the new line key,
' or -1 on any failure. It first checks the causal and the optional order line, and resolves
' MegaAssociazione. It then computes the discounted line amount in the document currency and in
' the company currency, and writes the row through InserisciRigaDDTVendita_Dati. The new key is
' then passed to every later step: packaging, lot withdrawals or warehouse movements, notes copied
' from upstream documents and the product, references, bill-of-materials components, order
' progress and the header update. Writes go through DBdata/DBdataTran, and this method neither
' commits nor rolls back that transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Imports System.Math

Partial Public Class FunzioniDDTVendita


    ''' <summary>
    ''' Returns the positive key of the inserted DDT line, or -1 after logging an error.
    ''' Quantita/UnitaMisura/Prezzo drive the stock movements and lot withdrawals, while
    ''' PrezzoVendita/QuantitaVendita/UMVendita drive the line amounts and the weight. Both sets are
    ''' also stored on the row.
    ''' </summary>
    Public Function InserisciRigaDDTVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal ChiaveDDT As Integer, _
                                            ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal ChiaveRigaOrdine As Integer, _
                                            ByVal ChiaveOrdine As Integer, ByVal CausaleVendita As String, _
                                            ByVal Magazzino As String, ByVal Intestatario As String, _
                                            ByVal ClienteFatturazione As String, ByVal Valuta As String, _
                                            ByVal DataConsegnaRichiesta As Integer, ByVal TipoProdotto As String, _
                                            ByVal TipoRiga As TipoRigaCicloAttivo, _
                                            ByVal Prodotto As String, ByVal UnitaMisura As String, _
                                            ByVal Quantita As Decimal, ByVal Prezzo As Decimal, _
                                            ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, _
                                            ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, _
                                            ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                            ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, _
                                            ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                            ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, _
                                            ByVal CodiceIva As String, ByVal Peso As Decimal, ByVal Colli As Decimal, _
                                            ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, _
                                            ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, _
                                            ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, _
                                            ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean, _
                                            ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, _
                                            ByVal Omaggio As Boolean, ByVal AggiornaTestataDDT As Boolean, _
                                            ByVal AggiornaAvanzamentoTestataOrdineVendita As Boolean, _
                                            ByVal ComportamentoKitMellalia As Boolean, _
                                            ByVal MemorizzaDistintaMellalia As Boolean, ByVal InserisciImballoProdotto As Boolean, _
                                            ByVal ArrayPrelieviDaLotto As ArrayList, ByVal RicalcolaAutoPesiColli As Boolean, _
                                            ByVal DescProdotto As String, _
                                            ByVal Consorzio As String, ByVal Associazione As String, _
                                            ByVal AreaManager As String, ByVal aggFlagStampato As Boolean, ByVal PrelieviAutomaticiLotti As Boolean, _
                                            ByVal KKit As Integer, ByVal MegaCons As String, ByVal Commessa As String, _
                                            ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, _
                                            ByVal CalcolaNote As Boolean) As Integer

        ' Every failure below is raised as an exception whose message is a code, usually prefixed
        ' "er_" plus the key involved. The single Catch turns it into -1, and rows already written
        ' in DBdataTran stay pending for the caller.
        Try

        ' These helper objects share this instance's Login and are reused across the whole method,
        ' including inside the note-copying section.
        Dim f As New FunzioniProdotti(Me.Login)
        Dim ord As New FunzioniOrdiniVendita(Me.Login)
        Dim Ana As New FunzioniAnagrafiche(Me.Login)
        Dim e As New FunzioniElementi(Me.Login)

        Dim Causale As FunzioniAnagrafiche.CausaleVendita
        ' The causal is needed later for NoMovMaga and TipoCausale. An empty Codice means the
        ' lookup found nothing, so the line is refused before anything is written.
        Causale = Ana.RecuperaCausaleVendita(dbDataRead, CausaleVendita)
        If (Causale.Codice & "").Trim = "" Then Throw New Exception("er_objCausale_" & CausaleVendita)

        ' Both are created empty so that later checks on ProdottoPrel.LivelloProd,
        ' RigaOrdine.Chiave and RigaOrdine.ChiaveRigaOfferta still work when there is no order
        ' line or the row is not Normale.
        Dim ProdottoPrel As FunzioniProdotti.Prodotto
        ProdottoPrel = New FunzioniProdotti.Prodotto
        Dim MegaAssociazione As String = ""
        Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine
        RigaOrdine = New FunzioniOrdiniVendita.RigaOrdine

        ' The order line is read through the transactional connection. The second check rejects a
        ' line whose stored key or parent order key differs from the keys passed in, so a line
        ' cannot be attached to the wrong order.
        If ChiaveRigaOrdine > 0 Then
            RigaOrdine = ord.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdine)
            If RigaOrdine.Chiave <> ChiaveRigaOrdine OrElse RigaOrdine.ChiaveOrdine <> ChiaveOrdine Then Throw New Exception("er_CHIAVE_RIGA_ORDINE")
            MegaAssociazione = RigaOrdine.MegaAssociazione
        End If

        ' When the order line gives no MegaAssociazione, or there is no order line, the value
        ' comes from the billing customer's element record. Only Nothing is treated as a failure,
        ' so an empty string is accepted and stored.
        If (MegaAssociazione & "").Trim = "" Then
            Dim ProdottoElem As FunzioniElementi.AnagraficaElementi
            ProdottoElem = e.PrelevaAnagraficaElementi(dbDataRead, ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)
            If (ProdottoElem.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ClienteFatturazione)
            MegaAssociazione = e.RecuperaMegaAssociazione(dbDataRead, ProdottoElem)
            If MegaAssociazione Is Nothing Then Throw New Exception("er_RecuperaMegaAssociazione_" & ProdottoElem.Codice)
        End If

        ' For Normale rows only, the Peso argument is overridden when UMVendita is listed in
        ' an_unitmisurapeso. ConversionePesoProdotti then derives the weight from QuantitaVendita,
        ' and -1 signals a failed conversion.
        If TipoRiga = TipoRigaCicloAttivo.Normale Then
            If (Utility.GetCodeValue(dbDataRead, "an_unitmisurapeso", UMVendita, "CODICE", "CODICE") & "").Trim <> "" Then
                Dim PesoCal As Decimal = Utility.ConversionePesoProdotti(dbDataRead, UMVendita, QuantitaVendita)
                If PesoCal = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                Peso = PesoCal
            End If
            ' The product is required only for Normale rows. For other row types ProdottoPrel
            ' stays the empty instance created above.
            ProdottoPrel = f.PrelevaProdotto(DBdata, DBdataTran, Prodotto, False)
            If ProdottoPrel.Codice & "" = "" Then Throw New Exception("er_PrelevaProdotto_" & Prodotto)
        End If

        ' The net unit price is built from PrezzoVendita, the nine numbered discounts and the
        ' Omaggio flag. ScontoNC is not part of it and is only stored on the row.
        Dim ImponibilePrezzo As Decimal = CalcolaPrezzoScontatoRigaDDT(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Omaggio)
        ' CambioNumero stays 1 and the company-currency price equals the document price when
        ' Valuta is the company currency. Otherwise CambioValuta computes the converted price at
        ' DataDDT, receiving CambioNumero as well. The value is then stored with the line.
        Dim CambioNumero As Decimal = 1
        Dim ImponibilePrezzoValutaAzi As Decimal = ImponibilePrezzo
        If Login.ValutaAzienda <> Valuta Then
            ImponibilePrezzoValutaAzi = Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, Valuta, DataDDT, ImponibilePrezzo, CambioNumero)
        End If

        ' Each total is rounded to two decimals with midpoint away from zero, from its own unit
        ' price. Example: net price 3.335 × quantity 3 = 10.005 becomes 10.01, where banker's
        ' rounding would give 10.00.
        Dim ImponibileRiga As Decimal = Round(ImponibilePrezzo * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
        Dim ImponibileRigaValutaAzi As Decimal = Round(ImponibilePrezzoValutaAzi * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

        ' The row insert must come first because every later step needs ChiaveRigaDDT. It receives
        ' the recalculated Peso, both rounded totals, CambioNumero and the resolved
        ' MegaAssociazione.
        Dim ChiaveRigaDDT As Integer = InserisciRigaDDTVendita_Dati(DBdata, DBdataTran, ChiaveDDT, NumeroDDT, DataDDT, ChiaveRigaOrdine, _
                                              ChiaveOrdine, CausaleVendita, Magazzino, Intestatario, _
                                              ClienteFatturazione, Valuta, DataConsegnaRichiesta, TipoProdotto, _
                                              TipoRiga, Prodotto, UnitaMisura, _
                                              Quantita, Prezzo, _
                                              Sconto1, Sconto2, _
                                              Sconto3, Sconto4, _
                                              Sconto5, Sconto6, _
                                              Sconto7, Sconto8, _
                                              Sconto9, ScontoNC, _
                                              Riferimenti, DataRiferimenti, _
                                              CodiceIva, Peso, Colli, _
                                              Capozona, ProvvigioneCapozona, _
                                              Agente, ProvvigioneAgente, _
                                              Negozio, ProvvigioneNegozio, _
                                              Promozione, _
                                              DistintaBase, Coupon, Omaggio, _
                                              DescProdotto, _
                                              Consorzio, Associazione, _
                                              AreaManager, _
                                              ImponibileRiga, _
                                              CambioNumero, ImponibileRigaValutaAzi, _
                                              KKit, MegaCons, Commessa, UMVendita, QuantitaVendita, PrezzoVendita, MegaAssociazione)
        If ChiaveRigaDDT <= 0 Then Throw New Exception("er_InserisciRigaDDTVendita_Dati")

        ' Packaging groups are recalculated only for Normale rows when the caller asks for it.
        ' This needs the row to exist already.
        If TipoRiga = TipoRigaCicloAttivo.Normale AndAlso InserisciImballoProdotto Then
            If RicalcolaGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT, True) = False Then
                Throw New Exception("er_RicalcolaGruppoImballiRigaDDT")
            End If
        End If

        ' The stock section is skipped for non-Normale rows, for causals flagged NoMovMaga and for
        ' products at the service level. Those rows produce neither lot withdrawals nor warehouse
        ' movements.
        If TipoRiga = TipoRigaCicloAttivo.Normale AndAlso Causale.NoMovMaga = False AndAlso ProdottoPrel.LivelloProd <> FunzioniProdotti.LivelloProdotto.Servizi Then

            Dim FunzioniMag As New FunzioniMagazzino(Me.Login)
            Dim MagazzinoPrel As FunzioniMagazzino.Magazzino
            ' The warehouse record supplies Ubicazioni and UbicazioneDefaultSpedizione, which
            ' choose the automatic-picking strategy and are passed to the movements.
            MagazzinoPrel = FunzioniMag.RecuperaInformazioniMazzino(dbDataRead, Magazzino)
            If (MagazzinoPrel.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino" & Magazzino)

            Dim AnagraficaElementiPres As FunzioniElementi.AnagraficaElementi
            ' The recipient's element type is needed because every movement below is recorded
            ' against the pair TipoEle/Intestatario.
            AnagraficaElementiPres = e.PrelevaAnagraficaElementi(dbDataRead, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)
            If (AnagraficaElementiPres.Codice & "").Trim = "" Then Throw New Exception("er_objClie_" & Intestatario)

            Dim TipoEle As String = AnagraficaElementiPres.Tipo

            Dim FunzioniCQ As New FunzioniControlloQualita(Me.Login)
            ' Tracciabilita selects the path: traced products get lot withdrawals linked to the
            ' DDT line, and untraced products get warehouse movements.
            Dim ParametriCQProdotto As FunzioniProdotti.ParametriControlloQualita = f.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, Prodotto)

            ' Caller-supplied withdrawals take priority over automatic picking. Automatic picking
            ' runs only when the list is Nothing or empty and PrelieviAutomaticiLotti is set. A
            ' traced product with neither gets no stock entry in this method.
            If ParametriCQProdotto.Tracciabilita = True AndAlso ArrayPrelieviDaLotto IsNot Nothing AndAlso ArrayPrelieviDaLotto.Count > 0 Then
                For Each Prel As FunzioniControlloQualita.Prelievo In ArrayPrelieviDaLotto
                    Dim ChiavePrelMovi As Integer

                    ' Each supplied withdrawal keeps its own lot key, quantity and date, and uses
                    ' the Magazzino argument rather than the resolved warehouse code.
                    ChiavePrelMovi = FunzioniCQ.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRigaDDT, False, Prel.ChiaveLottoPrelievo, Prodotto, Prel.Quantita, Prel.DataPrelievo, Magazzino, 0, 0, 0)

                    If ChiavePrelMovi <= 0 Then Throw New Exception("er_InserisciPrelievo")
                Next
            ElseIf ParametriCQProdotto.Tracciabilita = True AndAlso PrelieviAutomaticiLotti = True Then
                ' Picking comes from location stock only when the warehouse uses locations and has
                ' a default shipping location. Otherwise it uses plain lot availability.
                If MagazzinoPrel.Ubicazioni = True AndAlso (MagazzinoPrel.UbicazioneDefaultSpedizione & "").Trim <> "" Then
                    ' This is a greedy allocation over the stock list in the order it is returned.
                    ' Example: Quantita 10 with stocks 4, 3, 8 gives withdrawals of 4, 3 and 3,
                    ' and the loop stops once the remainder reaches 0.
                    Dim QtaDaPrel As Decimal = Quantita

                    Dim LLstGiacUbi As ArrayList = FunzioniMag.RecuperaGiacenzeUbiDisponibiliProd(DBdata, DBdataTran, MagazzinoPrel.UbicazioneDefaultSpedizione, Prodotto, MagazzinoPrel.Codice)
                    For Each GiacUbiPrel As FunzioniMagazzino.GiacenzaUbicazione In LLstGiacUbi
                        Dim QtaPrelGiac As Decimal = GiacUbiPrel.Quantita
                        If GiacUbiPrel.Quantita > QtaDaPrel Then
                            QtaPrelGiac = QtaDaPrel
                        End If

                        QtaDaPrel -= QtaPrelGiac

                        ' Zero quantities are never written. With Quantita 0, the first stock
                        ' entry yields 0, the remainder is already 0, and the loop exits without
                        ' inserting anything.
                        If QtaPrelGiac > 0 Then

                            Dim ChiavePrelMovi As Integer
                            ChiavePrelMovi = FunzioniCQ.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRigaDDT, False, GiacUbiPrel.ChiaveLotto, Prodotto, QtaPrelGiac, DataDDT, MagazzinoPrel.Codice, 0, 0, 0)

                            If ChiavePrelMovi <= 0 Then Throw New Exception("er_InserisciPrelievo")
                        End If

                        If QtaDaPrel = 0 Then Exit For

                    Next

                    ' Any quantity the listed stock could not cover is written as one extra
                    ' withdrawal with lot key 0 and True as the sixth argument. Example: stocks
                    ' totalling 7 against 10 leave a final withdrawal of 3.
                    If QtaDaPrel > 0 Then
                        Dim ChiavePrelMovi As Integer
                        ChiavePrelMovi = FunzioniCQ.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRigaDDT, True, 0, Prodotto, QtaDaPrel, DataDDT, MagazzinoPrel.Codice, 0, 0, 0)

                        If ChiavePrelMovi <= 0 Then Throw New Exception("er_InserisciPrelievo")
                    End If

                Else
                    ' This is the same greedy algorithm as the location branch, applied to
                    ' QuantitaDisponibile of each lot in the warehouse, with GiacenzaLotto.Chiave
                    ' as the lot key.
                    Dim QtaDaPrel As Decimal = Quantita

                    Dim LLstGiacLo As ArrayList = FunzioniCQ.RecuperaGiacenzeLottiDisponibiliProdotto(DBdata, DBdataTran, Prodotto, MagazzinoPrel.Codice)
                    For Each GiacUbiPrel As FunzioniControlloQualita.GiacenzaLotto In LLstGiacLo
                        Dim QtaPrelGiac As Decimal = GiacUbiPrel.QuantitaDisponibile
                        If GiacUbiPrel.QuantitaDisponibile > QtaDaPrel Then
                            QtaPrelGiac = QtaDaPrel
                        End If

                        QtaDaPrel -= QtaPrelGiac

                        If QtaPrelGiac > 0 Then

                            Dim ChiavePrelMovi As Integer
                            ChiavePrelMovi = FunzioniCQ.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRigaDDT, False, GiacUbiPrel.Chiave, Prodotto, QtaPrelGiac, DataDDT, MagazzinoPrel.Codice, 0, 0, 0)

                            If ChiavePrelMovi <= 0 Then Throw New Exception("er_InserisciPrelievo")
                        End If

                        If QtaDaPrel = 0 Then Exit For

                    Next

                    ' The uncovered remainder is handled exactly as in the location branch: lot
                    ' key 0 with the True flag.
                    If QtaDaPrel > 0 Then
                        Dim ChiavePrelMovi As Integer
                        ChiavePrelMovi = FunzioniCQ.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRigaDDT, True, 0, Prodotto, QtaDaPrel, DataDDT, MagazzinoPrel.Codice, 0, 0, 0)

                        If ChiavePrelMovi <= 0 Then Throw New Exception("er_InserisciPrelievo")
                    End If
                End If
            Else
                ' For untraced products, the movement is tied to the order when the row comes from
                ' an order line. Otherwise it is recorded as a direct DDT sale with all order
                ' fields zeroed.
                If ChiaveRigaOrdine > 0 Then

                    ' With ComportamentoKitMellalia the kit is assembled on the fly. Each
                    ' component is unloaded at Coefficiente × Quantita in its own unit, then the
                    ' kit is loaded, so the sale movement below finds it in stock. Example:
                    ' coefficient 2 and Quantita 5 unload 10 units of that component.
                    If ComportamentoKitMellalia Then
                        Dim DBase As New FunzioniDistintaBase(Me.Login)
                        ' The component list is taken at the order date, so it follows the bill of
                        ' materials valid when the order was placed.
                        Dim LFigli As ArrayList = DBase.RecuperaFigli(DBdata, DBdataTran, Prodotto, RigaOrdine.DataOrdine, "", 1, False)
                        If LFigli.Count > 0 Then
                            For Each FKit As FunzioniDistintaBase.DistintaBase In LFigli
                                Dim ProdottoFiglio As FunzioniProdotti.Prodotto = f.PrelevaProdotto(DBdata, DBdataTran, FKit.Codice, False)
                                If FunzioniMag.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, MagazzinoPrel, FKit.Codice, FunzioniMagazzino.ComportamentoCausale.ScaricoComponentiKit, ProdottoFiglio.UnitaMisura, FKit.Coefficiente * Quantita, 0, DataDDT, TipoEle, Intestatario, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.Vendita, ChiaveOrdine, ChiaveRigaOrdine, RigaOrdine.NumeroOrdine, RigaOrdine.DataOrdine, TipoOrdine.Vendita, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", RigaOrdine.Magazzino, MagazzinoPrel.UbicazioneDefaultSpedizione) <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_SCARICOKIT")
                            Next

                            ' The kit load and the component unloads carry a unit value of 0. Only
                            ' the sale movement carries ImponibilePrezzoValutaAzi.
                            If FunzioniMag.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, MagazzinoPrel, Prodotto, FunzioniMagazzino.ComportamentoCausale.CaricoKit, UnitaMisura, Quantita, 0, DataDDT, TipoEle, Intestatario, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.Vendita, ChiaveOrdine, ChiaveRigaOrdine, RigaOrdine.NumeroOrdine, RigaOrdine.DataOrdine, TipoOrdine.Vendita, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", RigaOrdine.Magazzino, MagazzinoPrel.UbicazioneDefaultSpedizione) <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_caricokit")
                        End If
                    End If

                    ' The causal type chooses the movement behaviour: Omaggio becomes
                    ' OmaggioConOrdine, Reso becomes Reso, and anything else stays
                    ' VenditaConOrdine.
                    Dim ComportamentoCausale1 As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.VenditaConOrdine
                    If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                        ComportamentoCausale1 = FunzioniMagazzino.ComportamentoCausale.OmaggioConOrdine
                    ElseIf Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Reso Then
                        ComportamentoCausale1 = FunzioniMagazzino.ComportamentoCausale.Reso
                    End If

                    ' The movement value is the company-currency net unit price, and the order
                    ' number, date and warehouse come from the order line.
                    Dim Risultato1 As Integer = FunzioniMag.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, MagazzinoPrel, Prodotto, ComportamentoCausale1, UnitaMisura, Quantita, ImponibilePrezzoValutaAzi, DataDDT, TipoEle, Intestatario, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.Vendita, ChiaveOrdine, ChiaveRigaOrdine, RigaOrdine.NumeroOrdine, RigaOrdine.DataOrdine, TipoOrdine.Vendita, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", RigaOrdine.Magazzino, MagazzinoPrel.UbicazioneDefaultSpedizione)

                    If Risultato1 <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                Else

                    ' This is the same kit assembly as the order case, except that the components
                    ' are read through dbDataRead and no order fields are passed.
                    If ComportamentoKitMellalia Then
                        Dim DBase As New FunzioniDistintaBase(Me.Login)
                        ' Without an order, the components valid today are used, with the current
                        ' date formatted as a yyyyMMdd integer.
                        Dim LFigli As ArrayList = DBase.RecuperaFigli(DBdata, DBdataTran, Prodotto, CInt(Date.Now.ToString("yyyyMMdd")), "", 1, False)
                        If LFigli.Count > 0 Then
                            For Each FKit As FunzioniDistintaBase.DistintaBase In LFigli
                                Dim ProdottoFiglio As FunzioniProdotti.Prodotto = f.PrelevaProdotto(dbDataRead, FKit.Codice, False)
                                If FunzioniMag.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, MagazzinoPrel, FKit.Codice, FunzioniMagazzino.ComportamentoCausale.ScaricoComponentiKit, ProdottoFiglio.UnitaMisura, FKit.Coefficiente * Quantita, 0, DataDDT, TipoEle, Intestatario, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.Vendita, 0, 0, "", 0, TipoOrdine.NonDefinito, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", "", MagazzinoPrel.UbicazioneDefaultSpedizione) <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_SCARICOKIT")
                            Next

                            If FunzioniMag.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, MagazzinoPrel, Prodotto, FunzioniMagazzino.ComportamentoCausale.CaricoKit, UnitaMisura, Quantita, 0, DataDDT, TipoEle, Intestatario, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.Vendita, 0, 0, "", 0, TipoOrdine.NonDefinito, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", "", MagazzinoPrel.UbicazioneDefaultSpedizione) <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_caricokit")
                        End If
                    End If

                    ' Without an order the default is VenditaDDTDiretta. Omaggio and Reso causals
                    ' map to Omaggio and Reso.
                    Dim ComportamentoCausale1 As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.VenditaDDTDiretta
                    If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                        ComportamentoCausale1 = FunzioniMagazzino.ComportamentoCausale.Omaggio
                    ElseIf Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Reso Then
                        ComportamentoCausale1 = FunzioniMagazzino.ComportamentoCausale.Reso
                    End If

                    Dim Risultato1 As Integer = FunzioniMag.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, MagazzinoPrel, Prodotto, ComportamentoCausale1, UnitaMisura, Quantita, ImponibilePrezzoValutaAzi, DataDDT, TipoEle, Intestatario, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.Vendita, 0, 0, "", 0, TipoOrdine.NonDefinito, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", "", MagazzinoPrel.UbicazioneDefaultSpedizione)

                    If Risultato1 <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                End If

                ' Only for untraced products: a Trasporto causal also loads the same quantity and
                ' value into the warehouse associated with the recipient. When no such warehouse
                ' exists (empty Codice), the extra load is skipped without error.
                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Trasporto Then
                    Dim MagazzinoCli As FunzioniMagazzino.Magazzino
                    MagazzinoCli = FunzioniMag.RecuperaMazzinoDaElementoAssociato(DBdata, DBdataTran, TipoEle, Intestatario, MagazzinoPrel.Codice)

                    If MagazzinoCli.Codice <> "" Then

                        Dim ChiaveMaviMagaCli = FunzioniMag.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, MagazzinoCli, Prodotto, FunzioniMagazzino.ComportamentoCausale.CaricoMerceContoVendita, UnitaMisura, Quantita, ImponibilePrezzoValutaAzi, DataDDT, TipoEle, Intestatario, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.Vendita, 0, 0, "", 0, TipoOrdine.NonDefinito, 0, 0, TipoFattura.NonDefinito, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", "", "")
                        If ChiaveMaviMagaCli <= 0 Then Throw New Exception("er_KMovCaricoClie")
                    End If
                End If
            End If
        End If

        ' The caller's note is stored as a user note, and RiportaNotaSuFattura decides whether it
        ' is carried on to the invoice.
        If Nota.Trim <> "" Then
            If InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, Nota, FunzioniCommenti.TipoNota.Utente, True, RiportaNotaSuFattura) = False Then Throw New Exception("er_InserisciNotaRiga")
        End If

        ' CalcolaNote copies notes from upstream documents in a fixed order: allestimento line,
        ' order line, offer line, then product. The flags checked at each level skip a note that
        ' would already arrive through an earlier document.
        If CalcolaNote = True Then

            Dim AllestimentiVendita As New FunzioniAllestimentiVendita(Login)
            Dim ofv As New FunzioniOfferteVendita(Login)
            Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento
            RigaAllestimento = New FunzioniAllestimentiVendita.RigaAllestimento
            ' An allestimento header is looked up by DDT key. When none exists, RigaAllestimento
            ' stays the empty instance with Chiave 0, which the order and product filters below
            ' test.
            Dim TestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita = AllestimentiVendita.RecuperaTestataAllestimentoVenditaDaChiaveDDT(dbDataRead, ChiaveDDT)

            If TestataAllestimento.Chiave > 0 Then
                RigaAllestimento = AllestimentiVendita.RecuperaRigaAllestimentoVenditaDaChiaveRigaOrdine(dbDataRead, RigaOrdine.Chiave, TestataAllestimento.Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                If Not RigaAllestimento.ListaNote Is Nothing Then
                    ' Only Utente, Referenza and RiportataDaProdotto notes flagged RIPORTASUDDT
                    ' are copied. Boolean.Parse throws on a value other than True/False, which
                    ' ends in the Catch and returns -1.
                    For Each n As FunzioniCommenti.Nota In RigaAllestimento.ListaNote
                        'Inserisco solamente le note di tipo Utente, Referenza, RiportataDaProdotto
                        If (n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto) AndAlso Boolean.Parse(n.CampiCodice("RIPORTASUDDT")) = True Then


                            ' The copied note keeps its original TIPONOTA and its RIPORTASUFATTURA
                            ' flag.
                            If InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, n.pa, CInt(n.CampiCodice("TIPONOTA")), True, Boolean.Parse(n.CampiCodice("RIPORTASUFATTURA"))) = False Then Throw New Exception("er_InserisciNotaRigaInTransito")
                        End If
                    Next

                End If
            End If

            ' Order-line notes follow the same type and RIPORTASUDDT filter. They are skipped when
            ' an allestimento row exists and the note was marked RIPORTASUALLESTIMENTO, because it
            ' was already copied from there.
            If RigaOrdine.Chiave > 0 Then
                Dim LLnote As ArrayList = ord.RecuperaNoteRigaOrdineVendita(dbDataRead, RigaOrdine.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                For Each n As FunzioniCommenti.Nota In LLnote
                    If n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto Then

                        If Boolean.Parse(n.CampiCodice("RIPORTASUDDT")) = True AndAlso (RigaAllestimento.Chiave <= 0 OrElse Boolean.Parse(n.CampiCodice("RIPORTASUALLESTIMENTO")) = False) Then
                            If InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, n.pa, CInt(n.CampiCodice("TIPONOTA")), True, Boolean.Parse(n.CampiCodice("RIPORTASUFATTURA"))) = False Then Throw New Exception("er_InserisciNotaRigaInTransito")
                        End If
                    End If
                Next

                ' An offer-line note is copied only if it was flagged for neither the allestimento
                ' nor the order. Those flags mean it has already reached this line through one of
                ' them.
                If RigaOrdine.ChiaveRigaOfferta > 0 Then
                    LLnote = ofv.RecuperaNoteRigaOfferta(DBdata, DBdataTran, RigaOrdine.ChiaveRigaOfferta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    For Each n As FunzioniCommenti.Nota In LLnote
                        If n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse n.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto Then

                            If Boolean.Parse(n.CampiCodice("RIPORTASUDDT")) = True _
                                AndAlso Boolean.Parse(n.CampiCodice("RIPORTASUALLESTIMENTO")) = False _
                                AndAlso Boolean.Parse(n.CampiCodice("RIPORTASUORDINE")) = False Then

                                If InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, n.pa, CInt(n.CampiCodice("TIPONOTA")), True, Boolean.Parse(n.CampiCodice("RIPORTASUFATTURA"))) = False Then Throw New Exception("er_InserisciNotaRigaInTransito")

                            End If
                        End If
                    Next
                End If
            End If

            'Se il prodotto prevede note le riporto sulla riga del ddt
            If TipoRiga = TipoRigaCicloAttivo.Normale Then
                ' Product notes are read for every Normale row. The recipient is fetched again
                ' here to get Lingua, since the earlier lookup exists only inside the stock
                ' section.
                Dim LLnotePror As ArrayList = f.RecuperaNote(dbDataRead, Prodotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Dim AnagraficaElementiPres As FunzioniElementi.AnagraficaElementi = e.PrelevaAnagraficaElementi(dbDataRead, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)
                If (AnagraficaElementiPres.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Intestatario)
                For Each Notaprod As FunzioniCommenti.Nota In LLnotePror
                    ' A product note is copied when TIPIDOCUMENTO contains "DDTVENDITA" and its
                    ' LINGUA is empty or equals the recipient's language, ignoring case. It is
                    ' skipped if it also names an upstream document that exists for this line.
                    ' Example: "ORDINEVENDITA" plus "DDTVENDITA" is skipped when there is an order
                    ' line and copied otherwise.
                    If (Notaprod.CampiCodice("TIPIDOCUMENTO") & "").Trim <> "" Then
                        If Notaprod.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") <> -1 Then
                            If (Notaprod.CampiCodice("LINGUA") & "").Trim = "" OrElse (Notaprod.CampiCodice("LINGUA") & "").Trim.ToLower = AnagraficaElementiPres.Lingua.ToLower Then
                                If RigaAllestimento.Chiave <= 0 OrElse Notaprod.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ALLESTIMENTOVENDITA") = -1 Then
                                    If RigaOrdine.Chiave <= 0 OrElse Notaprod.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEVENDITA") = -1 Then
                                        If RigaOrdine.ChiaveRigaOfferta <= 0 OrElse Notaprod.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("OFFERTAVENDITA") = -1 Then
                                            ' The invoice flag for product notes is derived from
                                            ' TIPIDOCUMENTO. It is true only when "FATTURAVENDITA"
                                            ' appears in it.
                                            Dim RiportaNotaSuFatturaProd = Notaprod.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") <> -1
                                            If InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, Notaprod.pa, FunzioniCommenti.TipoNota.RiportataDaProdotto, True, RiportaNotaSuFatturaProd) = False Then Throw New Exception("er_InserisciNotaRigaInTransito")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' References are calculated for every row type, after the notes, using the new line key
        ' and the order line key (0 when there is none).
        If CalcolaReferenzeRiga(DBdata, DBdataTran, Prodotto, ChiaveDDT, ChiaveRigaDDT, Intestatario, DataDDT, ChiaveRigaOrdine) = False Then Throw New Exception("Er_CalcolaReferenzeRiga")

        ' Bill-of-materials components are stored on the DDT line only when the line is neither a
        ' BOM nor a promotion line and MemorizzaDistintaMellalia is set. They are taken at
        ' DataDDT, independently of ComportamentoKitMellalia.
        If DistintaBase = "" AndAlso Promozione = 0 AndAlso MemorizzaDistintaMellalia Then
            Dim DBase As New FunzioniDistintaBase(Me.Login)
            Dim LFigli As ArrayList = DBase.RecuperaFigli(DBdata, DBdataTran, Prodotto, DataDDT, "", 1, False)
            If LFigli.Count > 0 Then
                For Each FKit As FunzioniDistintaBase.DistintaBase In LFigli
                    If InserisciRigaDDTVendita_Distinta(DBdata, DBdataTran, ChiaveRigaDDT, FKit.Codice, FKit.Coefficiente) = False Then Throw New Exception("er_InserisciRigaDDTVendita_Distinta")
                Next
            End If
        End If

        ' Order delivery progress is updated only after the DDT line exists. The flag decides
        ' whether the order header progress is refreshed as well.
        If ChiaveRigaOrdine > 0 Then
            If ord.aggAvanzBolleRigaOrdVen(DBdata, DBdataTran, ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdineVendita) = False Then Throw New Exception("er_aggAvanzBolleRigaOrdVen_" & ChiaveRigaOrdine)
        End If

        ' The header update is the last write, so it runs after the line, its movements and its
        ' notes are all in place.
        If AggiornaTestataDDT Then
            If AggiornaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, RicalcolaAutoPesiColli, aggFlagStampato) = False Then Throw New Exception("er_AggiornaTestataDDTVendita_" & ChiaveDDT)
        End If


        ' Reaching this point means every step succeeded. The caller still owns the commit of
        ' DBdataTran.
        Return ChiaveRigaDDT

        Catch ex As Exception
            ' The error is logged with the current user and -1 is returned. The caller must check
            ' for it and decide what to do with the open transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

End Class
