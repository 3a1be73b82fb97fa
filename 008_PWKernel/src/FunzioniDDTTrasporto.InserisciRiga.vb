' Records one line of a transport delivery note (DDT) and carries its effects into stock, lots,
' job orders and subcontracting orders. The product, its weight and the sales reason are looked up
' before anything is written, so a bad code stops the call early. The line is then written, with
' an optional note. For product lines, the stock work takes one of two paths: internal transport
' when ChiaveOrdineContoLavoro is 0, or goods sent to a subcontractor when it is not. Writes and
' most lookups use DBdata with DBdataTran, while the product and reason are read through
' dbDataRead; any failure is logged and returns -1.
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniCommessa
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniOrdiniContoLavoro
Imports PWKernel.FunzioniProdotti
Imports PWKernel.PWDataAccessLayer
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniDDTTrasporto
#Region "Variabili"
#End Region

#Region "Gestione DDT Trasporto"
#Region "Inserimento"
#Region "Inserimento rigo"
    ''' <summary> 
    ''' Inserisce una nuova riga del DDT di tipo trasporto e gestisce la giacenza di magazzino.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database dei dati aziendali, necessaria per l'inserimento nel database, passata per riferimento.</param>
    ''' <param name="DBdataTran">Contesto di transazione nella quale eseguire l'inserimento, verrà creata una "nuova" transazione se non passati.</param>
    ''' <param name="dbDataRead">Connessione al database DSDBDATA.</param>
    ''' <param name="TipoElemento">Tipo dell'elemento al quale è associato il movimento della riga di trasporto (es: commessa, ordine cliente, conto lavoro, ecc.).</param>
    ''' <param name="CodiceElemento">Codice dell'elemento al quale è associato il movimento della riga di trasporto (es: C20120001, VE20120001, CL20120001,...).</param>
    ''' <param name="CodiceProdotto">Codice del prodotto da spostare.</param>
    ''' <param name="UnitaMisura">L'unita di misura per espimere la quantita che si vuole spostare.</param>
    ''' <param name="Quantita">Quantita del prodotto da spostare.</param>
    ''' <param name="MagazzinoOrigine">Magazzino d'origine del prodotto.</param>
    ''' <param name="MagazzinoDestinazione">Magazzino di destinazione del prodotto.</param>
    ''' <param name="DescProdotto">Campo in cui viene inserito la descrizione del prodotto in caso di prodotto non gestito da distinta.</param>
    ''' <param name="CodiceCommessa">Codice della commessa.</param>
    ''' <param name="Nota">Eventuale nota da associare alla riga di trasporto che viene generato.</param>
    ''' <param name="RiportaNotaSuDDT">Indica se la nota deve essere stampata il DDT.</param>
    ''' <param name="Temporanea">Indica se il DDT deve essere creato come Temporaneo.</param>
    ''' <returns>Un valore integer codificato. Significato del codice:
    ''' -1 errore generico
    ''' >0 ChiaveRigaDDT appena inserita
    ''' </returns>
    Public Function InserisciRigaDDTTrasporto(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByRef dbDataRead As OdbcConnection, _
                                              ByVal TipoElemento As String, _
                                              ByVal CodiceElemento As String, _
                                              ByVal MagazzinoOrigine As String, _
                                              ByVal MagazzinoDestinazione As String, _
                                              ByVal CodiceProdotto As String, _
                                              ByVal UnitaMisura As String, _
                                              ByVal Quantita As Double, _
                                              ByVal ChiaveDDT As Integer, _
                                              ByVal NumeroDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal ChiaveOrdineContoLavoro As Integer, _
                                              ByVal ChiaveRigaOrdineContoLavoro As Integer, _
                                              ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer, _
                                              ByVal CodiceCommessa As String, _
                                              ByVal Causale As String, _
                                              ByVal Nota As String, _
                                              ByVal RiportaNotaSuDDT As Boolean, _
                                              ByVal AggiornaTestata As Boolean, _
                                              ByVal ArrayPrelieviDaLotto As ArrayList, _
                                              ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                              ByVal DescProdotto As String, _
                                              ByVal Temporanea As Boolean, _
                                              ByVal PrelieviAutomaticiLotti As Boolean, _
                                              ByVal CalcolaReferenza As Boolean
                                              ) As Integer
        ' Every failure below, whether a thrown validation error or an error raised inside a
        ' helper, ends in the single catch at the bottom. The caller therefore sees either a new
        ' row key or -1, never an exception.
        Try
            ' This key is set by the data insert and is then passed to every later note, pick,
            ' movement and reference call, tying each one to the new line.
            Dim ChiaveRigaDDT As Integer
            ' PesoProdotto stays 0 for lines that are not products, so the data insert always gets
            ' a weight, even for descriptive lines.
            Dim PesoProdotto As Decimal = 0
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            ' Prodotto starts as an empty instance so that later reads of LivelloProd, Codice and
            ' VoceDiCosto do not fail on non-product lines, where no lookup is done.
            Dim Prodotto As New Prodotto
            ' Only product lines are looked up; other TipoRiga values keep the caller's
            ' DescProdotto as their only description.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.prodotto Then
                Prodotto = FunzioniProdotti.PrelevaProdotto(dbDataRead, CodiceProdotto)
                ' Concatenating with "" turns a Nothing code into an empty string before Trim, so
                ' "not found" and "blank code" are treated the same way.
                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                ' The unit weight is first converted by the unit helper; a result of -1 is the
                ' helper's failure signal and is checked on the next line.
                PesoProdotto = Utility.ConversionePesoProdotti(Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                If PesoProdotto = -1 Then Throw New Exception("er_ConversionePesoProdotti")
                ' The total weight is the converted unit weight times the moved quantity. For
                ' example, a converted weight of 0.5 with Quantita 4 gives a line weight of 2.
                PesoProdotto = PesoProdotto * Quantita
            End If

            ' The sales reason is checked before the row is written. If Causale is unknown,
            ' nothing has been inserted yet when the exception is raised.
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim CausaleVendita As CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, Causale)
            ' A reason with an empty TipoCausale is treated as not found. Its TipoCausale later
            ' decides the stock behaviour (Omaggio, Reso or the default) and whether intercompany
            ' handling runs.
            If (CausaleVendita.TipoCausale & "").Trim = "" Then Throw New Exception("er_TipoCausale")


            ' The data insert receives the computed weight, the description and the Temporanea
            ' flag. The note and its print flag are not part of this call; they are handled
            ' separately on the following lines.
            ChiaveRigaDDT = InserisciRigaDDTTrasporto_Dati(DBdata, DBdataTran, TipoElemento, CodiceElemento, _
                                                           MagazzinoOrigine, MagazzinoDestinazione, CodiceProdotto, _
                                                           UnitaMisura, Quantita, TipoRiga, _
                                                           ChiaveDDT, NumeroDDT, DataDDT, ChiaveOrdineContoLavoro, _
                                                           ChiaveRigaOrdineContoLavoro, ChiaveDistintaRigaOrdineContoLavoro, _
                                                           CodiceCommessa, PesoProdotto, _
                                                           Causale, DescProdotto, Temporanea)
            ' Zero or a negative value means the row was not created. Stopping here prevents notes
            ' and picks from being attached to a key that does not exist.
            If ChiaveRigaDDT <= 0 Then Throw New Exception("er_InserisciRigaDDT_Dati")
            ' A note made only of spaces counts as no note, so no empty note record is written.
            If Nota.Trim <> "" Then
                ' The note is stored as a user note against both the new row and its DDT.
                ' RiportaNotaSuDDT decides whether it is printed on the document.
                If Not (InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, Nota, FunzioniCommenti.TipoNota.Utente, RiportaNotaSuDDT, False)) Then Throw New Exception("er_InserisciNotaRigaDDT")
            End If

            ' All stock, lot and subcontracting work is limited to product lines; other line types
            ' go straight to the optional header update.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.prodotto Then
                'Recupero le informazioni dei magazzini
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                ' The warehouse record is read through the transaction, so it reflects any
                ' uncommitted changes. Its Ubicazioni flag and UbicazioneDefaultTrasporto steer
                ' the automatic picks and are passed to the movements.
                Dim MagazzinoInfo As Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBdata, DBdataTran, MagazzinoOrigine)
                If (MagazzinoInfo.Codice & "").Trim = "" Then Throw New Exception("er_MagazzinoOrigine_" & MagazzinoOrigine)

                ' *** PREDISPOSIZIONI ***
                Dim RigaOrdineContoLavoro As DistintaRigaOrdineContoLavoro = Nothing

                ' Tracciabilita from these parameters decides whether the line is covered by lot
                ' picks or by a direct stock movement.
                Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, CodiceProdotto)
                Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
                Dim ChiavePrelieviLotto As Integer

                ' A zero subcontracting order key means an ordinary transport between warehouses.
                ' Any other value sends the line to the subcontracting branch further down.
                If ChiaveOrdineContoLavoro = 0 Then
                    ' Service products have no stock, so they get no picks or movements here. They
                    ' still reach the progressive recalculation below.
                    If Prodotto.LivelloProd <> LivelloProdotto.Servizi Then
                        ' Lot picks supplied by the caller take priority over automatic picking.
                        ' Each pick is written as given, with its own lot, quantity and date, and
                        ' is taken from MagazzinoOrigine.
                        If ParametriControlloQualita.Tracciabilita AndAlso ArrayPrelieviDaLotto IsNot Nothing AndAlso ArrayPrelieviDaLotto.Count > 0 Then
                            'Se il prodotto è tracciato effettuo prelievi dai lotti
                            'Inserisco i prelievi
                            For Each Prelievi As FunzioniControlloQualita.Prelievo In ArrayPrelieviDaLotto
                                ' The pick is tied to the new DDT row through the RigaDDTTrasporto
                                ' destination type and ChiaveRigaDDT. The False flag marks it as a
                                ' pick from a specific lot.
                                ChiavePrelieviLotto = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, _
                                                                                                  ChiaveRigaDDT, False, Prelievi.ChiaveLottoPrelievo, CodiceProdotto, Prelievi.Quantita, Prelievi.DataPrelievo, MagazzinoOrigine, 0, 0, 0)
                                'Verifico chiave eseguo inserimento prelievi
                                If ChiavePrelieviLotto <= 0 Then Throw New Exception("er_InserisciPrelievo")
                            Next
                        ElseIf ParametriControlloQualita.Tracciabilita AndAlso PrelieviAutomaticiLotti Then
                            'TRACCIABILITA ON E CASO IN CUI I PRELIEVI VENGONO CALCOLATI DAL SISTEMA...

                            ' - se prelievo automatico leggo la giacenza per ubicazione - solo se il prodotto non è in inventariale ubicazioni
                            If MagazzinoInfo.Ubicazioni AndAlso
                                (MagazzinoInfo.UbicazioneDefaultTrasporto & "").Trim <> "" Then

                                ' The amount still to cover starts at the full line quantity and
                                ' is reduced by each location stock record that is used.
                                Dim QtaRimasta As Decimal = Quantita
                                Dim qui_qta As Decimal
                                Dim ChiaveDettPrelieaUbica As Integer
                                ' Available stock is read only for the warehouse's default
                                ' transport location and is used in the order the helper returns
                                ' it.
                                Dim ArrGiacUb As ArrayList = FunzioniMagazzino.RecuperaGiacenzeUbiDisponibiliProd(DBdata, DBdataTran, MagazzinoInfo.UbicazioneDefaultTrasporto, Prodotto.Codice, MagazzinoInfo.Codice)
                                ' This is a greedy split: each record gives the smaller of its
                                ' quantity and what is left. For example, Quantita 10 against
                                ' records of 4, 3 and 5 gives picks of 4, 3 and 3, and the loop
                                ' stops at the third record.
                                For Each qui_giac As GiacenzaUbicazione In ArrGiacUb
                                    qui_qta = qui_giac.Quantita
                                    If qui_giac.Quantita > QtaRimasta Then qui_qta = QtaRimasta
                                    QtaRimasta = QtaRimasta - qui_qta

                                    ' Only a positive portion creates a pick, so an empty stock
                                    ' record writes nothing.
                                    If qui_qta > 0 Then ' inserisco il prelievo  
                                        ChiaveDettPrelieaUbica = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                            ChiaveRigaDDT, False, qui_giac.ChiaveLotto, Prodotto.Codice, qui_qta, DataDDT, MagazzinoInfo.Codice, 0, 0, 0)
                                        'Verifico chiave eseguo inserimento prelievi
                                        If ChiaveDettPrelieaUbica <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                    End If
                                    ' The loop stops as soon as the quantity is covered, so later
                                    ' stock records are not read.
                                    If QtaRimasta = 0 Then Exit For
                                Next

                                ' Any quantity not covered by location stock becomes one free pick
                                ' (flag True, lot key 0). For example, Quantita 10 with records of
                                ' 4 and 3 leaves 3 for this free pick.
                                If QtaRimasta > 0 Then ' inserisco il prelievo  
                                    Dim ChiaveDettPrelieva As Integer = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                                    ChiaveRigaDDT, True, 0, Prodotto.Codice, QtaRimasta, DataDDT, MagazzinoInfo.Codice, 0, 0, 0)
                                    'Verifico chiave eseguo inserimento prelievi
                                    If ChiaveDettPrelieva <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                End If

                            Else
                                ' This is the same greedy split as above, but it is based on lot
                                ' stock across the whole warehouse rather than one location.
                                Dim QtaRimasta As Decimal = Quantita
                                Dim qui_qta As Decimal

                                ' - se prelievo automatico leggo la giacenza per lotto
                                Dim ArrGiacLot As ArrayList = FunzioniControlloQualita.RecuperaGiacenzeLottiDisponibiliProdotto(DBdata, DBdataTran, Prodotto.Codice, MagazzinoInfo.Codice)
                                ' Each lot gives the smaller of its QuantitaDisponibile and the
                                ' remaining amount, in the order the lot query returns the lots.
                                For Each qui_giac As GiacenzaLotto In ArrGiacLot
                                    qui_qta = qui_giac.QuantitaDisponibile
                                    If qui_giac.QuantitaDisponibile > QtaRimasta Then qui_qta = QtaRimasta
                                    QtaRimasta = QtaRimasta - qui_qta

                                    ' The lot key becomes the pick's lot. Here the whole warehouse
                                    ' record is passed, not just its code as in the location
                                    ' branch.
                                    If qui_qta > 0 Then ' inserisco il prelievo  
                                        Dim ChiaveDettPrelieaLotto As Integer = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                            ChiaveRigaDDT, False, qui_giac.Chiave, Prodotto.Codice, qui_qta, DataDDT, MagazzinoInfo, 0, 0, 0)
                                        'Verifico chiave eseguo inserimento prelievi
                                        If ChiaveDettPrelieaLotto <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                    End If
                                    ' The loop ends once the remaining amount reaches 0.
                                    If QtaRimasta = 0 Then Exit For
                                Next

                                ' Whatever the available lots could not cover is recorded as a
                                ' free pick with no lot.
                                If QtaRimasta > 0 Then ' inserisco il prelievo  
                                    Dim ChiaveDettPrelieva As Integer = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                            ChiaveRigaDDT, True, 0, Prodotto.Codice, QtaRimasta, DataDDT, MagazzinoInfo, 0, 0, 0)
                                    'Verifico chiave eseguo inserimento prelievi
                                    If ChiaveDettPrelieva <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                End If
                            End If

                        Else

                            ' *** FINE PREDISPOSIZIONI ***
                            Dim ComportamentoCausale As ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.TrasportoInUscita
                            ' The default behaviour is an outgoing transport; only the Omaggio and
                            ' Reso reason types replace it.
                            If CausaleVendita.TipoCausale = TipoCausaleVendita.Omaggio Then
                                ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.Omaggio
                            ElseIf CausaleVendita.TipoCausale = TipoCausaleVendita.Reso Then
                                ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.Reso
                            End If

                            ' A single movement against the origine warehouse carries the
                            ' quantity, the DDT and row references and the default transport
                            ' location. It is tagged as a vertical transport DDT and a sales order
                            ' type.
                            Dim ChiaveMovimentoMagazzino As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                    dbDataRead, DBdata, DBdataTran, MagazzinoInfo, CodiceProdotto, ComportamentoCausale, UnitaMisura, Quantita,
                                    0, DataDDT, TipoElemento, CodiceElemento, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale, 0, 0, "", 0, TipoOrdine.Vendita, 0, 0, TipoFattura.Fattura,
                                    "", 0, CodiceCommessa & "", 0, 0, (Prodotto.VoceDiCosto & ""), ChiaveDDT,
                                    0, 0, 0, "", "", MagazzinoInfo.UbicazioneDefaultTrasporto, 0)
                            ' A key of zero or less means the movement was not written; the line
                            ' fails before any intercompany order is created from it.
                            If ChiaveMovimentoMagazzino <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                            ' Intercompany handling runs only for reasons of type Trasporto, once
                            ' for each identifier linked to the destination warehouse.
                            If CausaleVendita.TipoCausale = TipoCausaleVendita.Trasporto Then
                                For Each IdentInter As Identificativi In FunzioniAnagrafiche.RecuperaIdentificativiMagazziniIntercompany(DBdata, DBdataTran, MagazzinoDestinazione)
                                    'RECUPERO LE INFORMAZIONI AZIENDALI DELL'IDENTIFICATIVO AZIENDALE PASSATO COME SOGGETTO
                                    Dim InformazioniAziendaSoggetto As Azienda = FunzioniAnagrafiche.RecuperaInformazioniAziendaQualsiasi(DBdata, DBdataTran, IdentInter.IdentificativoAzienda)
                                    ' An empty company name is treated as a failed lookup of that
                                    ' identifier.
                                    If (InformazioniAziendaSoggetto.Denominazione & "").Trim = "" Then Throw New Exception("er_Azienda_" & IdentInter.IdentificativoAzienda)
                                    ' Only companies flagged as intercompany get an order.
                                    ' GestioneOrdineIntercompany receives the movement key just
                                    ' created, so its order can refer back to it.
                                    If InformazioniAziendaSoggetto.AziendaIntercompany Then
                                        'Se il soggetto della fattura è intercompany, richiamo la funzione per la gestione e la creazione dell'ordine intercompany
                                        If Not GestioneOrdineIntercompany(DBdata, DBdataTran, dbDataRead, MagazzinoDestinazione, MagazzinoInfo, CodiceProdotto, ChiaveRigaDDT, UnitaMisura, Quantita,
                                                                        TipoDDT.TrasportoVerticale, TipoElemento, CodiceElemento, ChiaveDDT, NumeroDDT, DataDDT, ChiaveMovimentoMagazzino, InformazioniAziendaSoggetto, Prodotto.VoceDiCosto, CodiceCommessa, MagazzinoInfo.UbicazioneDefaultTrasporto) Then Throw New Exception("Errore::GestioneOrdineIntercompany")
                                    End If
                                Next
                            End If

                            ' Once the movement exists, the DDT header number, date and element
                            ' are copied onto the DDT rows and warehouse movements for ChiaveDDT.
                            If Not AggiornaRiferimentiTestataDDTTrasportoSuRigheDDTeMovimentiMagazzino(DBdata, DBdataTran, ChiaveDDT, NumeroDDT, DataDDT, CodiceElemento, TipoElemento) Then Throw New Exception("er_AggiornaRiferimentiTestataDDTTrasportoSuRigheDDTeMovimentiMagazzino_" & ChiaveDDT)

                        End If
                    End If

                        ' Both warehouses are recalculated with the impegno flag False. An empty
                        ' warehouse code skips its own recalculation.
                        If MagazzinoOrigine <> "" Then
                            If Not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdTer(DBdata, DBdataTran, dbDataRead, Prodotto.Codice, MagazzinoOrigine, False) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdTer_" & Prodotto.Codice)
                        End If
                        ' The destination is recalculated separately, so a transport with only an
                        ' origin, or only a destination, still updates the side it has.
                        If MagazzinoDestinazione <> "" Then
                            If Not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdTer(DBdata, DBdataTran, dbDataRead, Prodotto.Codice, MagazzinoDestinazione, False) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdTer_" & Prodotto.Codice)
                        End If
                    Else 'CASO PER CONTO TERZI ... CICLI ESTERNI

                        ' *** TRASPORTO CICLO ESTERNO O PER CONTO TERZI ***

                        Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                        ' The subcontracting order row is required. Its ChiaveOrdine is used at
                        ' the end to update the order header's progress.
                        Dim Riga As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdineContoLavoro)
                        ' A non-positive key means the row was not found, and the whole line
                        ' fails.
                        If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRigaOrdineContoLavoro)

                        ' The bill-of-materials row supplies the job detail key, the order number,
                        ' date and key, and the subcontractor's warehouse used by the movements
                        ' below.
                        RigaOrdineContoLavoro = FunzioniOrdiniContoLavoro.RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveDistintaRigaOrdineContoLavoro)
                        ' As with the order row, a missing bill-of-materials row stops the line
                        ' before any quantity is changed.
                        If RigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro_" & ChiaveDistintaRigaOrdineContoLavoro)

                        ' solo se il prodotto è gestito in distinta
                        If Prodotto.LivelloProd <> LivelloProdotto.Servizi Then

                            'Se è un ordine di trasporto per ciclo esterno dovrebbe essere sempre NON PER COMMESSA
                            If (CodiceCommessa & "").Trim <> "" Then
                                ' FunzioniCommessa is created only when a job code is given, since
                                ' only this branch changes job quantities.
                                Dim FunzioniCommessa As New FunzioniCommessa(Login)

                                ' GESTIONE PER COMMESSA
                                If RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa > 0 Then

                                    'Aggiorno la quantita in commessa per la riga in commessa
                                    If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, _
                                                                                                    RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa, _
                                                                                                    TipoQuantitaInCommessa.InCommessa, _
                                                                                                    -Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_QTACOMMESSA_" & RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)

                                    ' NB: in pratica qui dovrebbe scalare tutto (anche se non dovrebbe essere impegnata -> questa e` in conto lavoro)
                                    If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, _
                                                                                                    RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa, _
                                                                                                    TipoQuantitaInCommessa.ImpegnataPerContoLavoro, _
                                                                                                    -Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)

                                    ' Together with the two previous updates, this moves the
                                    ' quantity within the job detail. For Quantita 5, "in job" and
                                    ' "committed for subcontracting" each drop by 5, and "in
                                    ' preparation" rises by 5.
                                    If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran,
                                                                                                    RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa,
                                                                                                    TipoQuantitaInCommessa.InAllestimento,
                                                                                                    Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)

                                    ' provo a fare l'inserimento con comportamento causale
                                    Dim ChiaveMovimentoMagazzinoComm As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                        dbDataRead, DBdata, DBdataTran, MagazzinoInfo, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa,
                                        UnitaMisura, Quantita, 0, DataDDT, TipoElemento, CodiceElemento,
                                        ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale, 0, 0, "", 0, 0, 0, 0, 0,
                                        "", 0, CodiceCommessa & "",
                                        RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa, 0, (Prodotto.VoceDiCosto & ""), 0, 0, 0, 0, "", RigaOrdineContoLavoro.Magazzino, MagazzinoInfo.UbicazioneDefaultTrasporto, RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    ' This key is needed by the next movement, so a failure here
                                    ' stops the chain before an unlinked subcontractor movement is
                                    ' written.
                                    If ChiaveMovimentoMagazzinoComm <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                                    ' The second movement sends the goods to the subcontractor. It
                                    ' carries the subcontracting order references and the job-pick
                                    ' movement key, which links the two movements.
                                    Dim ChiaveMovimentoMagazzinoTer As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                        dbDataRead, DBdata, DBdataTran, MagazzinoInfo, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.PrelievoPerTerzista,
                                        UnitaMisura, Quantita, 0, DataDDT, TipoElemento, CodiceElemento,
                                        ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale, RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine,
                                        RigaOrdineContoLavoro.DataOrdine, TipoOrdine.ContoLavoro, 0, 0, 0,
                                        "", 0, CodiceCommessa & "",
                                        0, ChiaveMovimentoMagazzinoComm, (Prodotto.VoceDiCosto & ""), 0, 0, 0, 0, "", RigaOrdineContoLavoro.Magazzino, MagazzinoInfo.UbicazioneDefaultTrasporto, RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    If ChiaveMovimentoMagazzinoTer <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                                    ' The progressive stock of the origin warehouse's areas and
                                    ' products is updated straight from this movement's key.
                                    If Not FunzioniMagazzino.AggiornaCampoProgrGiacenzaMagazzinoAree(DBdata, DBdataTran, MagazzinoInfo.Codice, ChiaveMovimentoMagazzinoTer) Then Throw New Exception("er_AggiornaCampoProgrGiacenzaMagazzinoAree_" & ChiaveMovimentoMagazzinoTer)
                                    If Not FunzioniMagazzino.AggiornaCampoProgrGiacenzaProdottiMagazzino(DBdata, DBdataTran, CodiceProdotto, MagazzinoInfo.Codice, ChiaveMovimentoMagazzinoTer) Then Throw New Exception("er_AggiornaCampoProgrGiacenzaMagazzinoAree_" & ChiaveMovimentoMagazzinoTer)

                                    ' aggiunto per gestire le causali intercompany
                                    ' nuovo movimento
                                    ChiaveMovimentoMagazzinoTer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                                                    dbDataRead, DBdata, DBdataTran, MagazzinoDestinazione, CodiceProdotto,
                                                                    FunzioniMagazzino.ComportamentoCausale.CaricoComponentiATerzista, UnitaMisura,
                                                                    Quantita, 0, DataDDT, TipoElemento, CodiceElemento, ChiaveDDT, ChiaveRigaDDT,
                                                                    NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale, RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave,
                                                                    RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine,
                                                                    TipoOrdine.ContoLavoro, 0, 0, TipoFattura.Fattura,
                                                                    "", 0, CodiceCommessa, 0, 0,
                                                                    (Prodotto.VoceDiCosto & ""), 0, 0, 0, 0, "", MagazzinoDestinazione, "", RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    If ChiaveMovimentoMagazzinoTer <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                                    ' The destination's product and area progressives are then
                                    ' updated so that the subcontractor's stock includes the load.
                                    If Not FunzioniMagazzino.AggiornaCampoProgrGiacenzaProdottiMagazzino(DBdata, DBdataTran, CodiceProdotto, MagazzinoDestinazione) Then Throw New Exception("er_AggiornaCampoProgrGiacenzaMagazzinoAree" & ChiaveMovimentoMagazzinoTer)
                                    If Not FunzioniMagazzino.AggiornaCampoProgrGiacenzaMagazzinoAree(DBdata, DBdataTran, MagazzinoDestinazione, ChiaveMovimentoMagazzinoTer) Then Throw New Exception("er_AggiornaCampoProgrGiacenzaMagazzinoAree_" & ChiaveMovimentoMagazzinoTer)

                                Else

                                    ' allestimento e prelievo
                                    Dim ChiaveMovimentoMagazzinoPrelieva As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                        dbDataRead, DBdata, DBdataTran, MagazzinoInfo, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.PrelievoPerTerzista,
                                        UnitaMisura, Quantita, 0, DataDDT, TipoElemento, CodiceElemento,
                                        ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale,
                                        RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine,
                                        TipoOrdine.ContoLavoro, 0, 0, TipoFattura.Fattura,
                                        "", 0, CodiceCommessa & "", 0, 0,
                                        (Prodotto.VoceDiCosto & ""), 0, 0, 0, 0, "", RigaOrdineContoLavoro.Magazzino, MagazzinoInfo.UbicazioneDefaultTrasporto, RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    If ChiaveMovimentoMagazzinoPrelieva <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                                    ' nuovo movimento  
                                    ChiaveMovimentoMagazzinoPrelieva = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                        dbDataRead, DBdata, DBdataTran, MagazzinoDestinazione, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.CaricoComponentiATerzista,
                                        UnitaMisura, Quantita, 0, DataDDT, TipoElemento, CodiceElemento, ChiaveDDT, ChiaveRigaDDT,
                                        NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale, RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave,
                                        RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine,
                                        TipoOrdine.ContoLavoro, 0, 0, TipoFattura.Fattura,
                                        "", 0, CodiceCommessa & "", 0, 0,
                                        (Prodotto.VoceDiCosto & ""), 0, 0, 0, 0, "", MagazzinoDestinazione, "", RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    If ChiaveMovimentoMagazzinoPrelieva <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                End If

                            Else

                                ' PRELIEVO DIRETTO...

                                ' se il prodotto è tracciato e il sistema prevede gestione lotti  
                                ' effettuo prelievi dai lotti presenti, se non ci se nessuno lotto disponibile effettuo prelievo libero
                                If ParametriControlloQualita.Tracciabilita AndAlso ArrayPrelieviDaLotto IsNot Nothing AndAlso ArrayPrelieviDaLotto.Count > 0 Then

                                    ' Inserisco i prelievi
                                    For Each Prelievi As FunzioniControlloQualita.Prelievo In ArrayPrelieviDaLotto
                                        ' Each caller-supplied pick is taken from MagazzinoOrigine
                                        ' and tied to the new DDT row.
                                        ChiavePrelieviLotto = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, _
                                                                                                    ChiaveRigaDDT, False, Prelievi.ChiaveLottoPrelievo, CodiceProdotto, Prelievi.Quantita, Prelievi.DataPrelievo, MagazzinoOrigine, 0, 0, 0)
                                        'Verifico chiave eseguo inserimento prelievi
                                        If ChiavePrelieviLotto <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                    Next

                                ElseIf ParametriControlloQualita.Tracciabilita AndAlso PrelieviAutomaticiLotti Then
                                    'TRACCIABILITA ON E CASO IN CUI I PRELIEVI VENGONO CALCOLATI DAL SISTEMA...

                                    ' - se prelievo automatico leggo la giacenza per ubicazione - solo se il prodotto non è in inventariale ubicazioni
                                    If MagazzinoInfo.Ubicazioni AndAlso (MagazzinoInfo.UbicazioneDefaultTrasporto & "").Trim <> "" Then

                                        ' The greedy allocation starts from the full line
                                        ' quantity, over the default transport location's stock.
                                        Dim QtaRimasta As Decimal = Quantita
                                        Dim qui_qta As Decimal
                                        Dim ChiaveDettPrelieaUbica As Integer
                                        Dim ArrGiacUb As ArrayList = FunzioniMagazzino.RecuperaGiacenzeUbiDisponibiliProd(DBdata, DBdataTran, MagazzinoInfo.UbicazioneDefaultTrasporto, Prodotto.Codice, MagazzinoInfo.Codice)
                                        ' Each location record gives at most the remaining amount.
                                        ' For example, 6 needed with records of 5 and 4 gives
                                        ' picks of 5 and 1.
                                        For Each qui_giac As GiacenzaUbicazione In ArrGiacUb
                                            qui_qta = qui_giac.Quantita
                                            If qui_giac.Quantita > QtaRimasta Then qui_qta = QtaRimasta
                                            QtaRimasta = QtaRimasta - qui_qta

                                            ' Only positive portions produce a pick.
                                            If qui_qta > 0 Then ' inserisco il prelievo  
                                                ChiaveDettPrelieaUbica = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                                    ChiaveRigaDDT, False, qui_giac.ChiaveLotto, Prodotto.Codice, qui_qta, DataDDT, MagazzinoInfo.Codice, 0, 0, 0)
                                                'Verifico chiave eseguo inserimento prelievi
                                                If ChiaveDettPrelieaUbica <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                            End If
                                            ' Allocation stops once the quantity is fully covered.
                                            If QtaRimasta = 0 Then Exit For
                                        Next

                                        ' Any remainder becomes a single free pick with lot key 0.
                                        If QtaRimasta > 0 Then ' inserisco il prelievo  
                                            Dim ChiaveDettPrelieva As Integer = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                                    ChiaveRigaDDT, True, 0, Prodotto.Codice, QtaRimasta, DataDDT, MagazzinoInfo.Codice, 0, 0, 0)
                                            'Verifico chiave eseguo inserimento prelievi
                                            If ChiaveDettPrelieva <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                        End If

                                    Else
                                        ' When no default transport location applies, allocation
                                        ' falls back to lot stock for the whole warehouse.
                                        Dim QtaRimasta As Decimal = Quantita
                                        Dim qui_qta As Decimal

                                        ' - se prelievo automatico leggo la giacenza per lotto
                                        Dim ArrGiacLot As ArrayList = FunzioniControlloQualita.RecuperaGiacenzeLottiDisponibiliProdotto(DBdata, DBdataTran, Prodotto.Codice, MagazzinoInfo.Codice)
                                        ' Each lot gives the smaller of its available quantity and
                                        ' what remains.
                                        For Each qui_giac As GiacenzaLotto In ArrGiacLot
                                            qui_qta = qui_giac.QuantitaDisponibile
                                            If qui_giac.QuantitaDisponibile > QtaRimasta Then qui_qta = QtaRimasta
                                            QtaRimasta = QtaRimasta - qui_qta

                                            ' The lot's key identifies the source lot of the pick.
                                            If qui_qta > 0 Then ' inserisco il prelievo  
                                                Dim ChiaveDettPrelieaLotto As Integer = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                                    ChiaveRigaDDT, False, qui_giac.Chiave, Prodotto.Codice, qui_qta, DataDDT, MagazzinoInfo, 0, 0, 0)
                                                'Verifico chiave eseguo inserimento prelievi
                                                If ChiaveDettPrelieaLotto <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                            End If
                                            ' The loop ends once the remaining amount reaches 0.
                                            If QtaRimasta = 0 Then Exit For
                                        Next

                                        ' Quantity the lots cannot cover is recorded as a free
                                        ' pick.
                                        If QtaRimasta > 0 Then ' inserisco il prelievo  
                                            Dim ChiaveDettPrelieva As Integer = FunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto,
                                                                                                                    ChiaveRigaDDT, True, 0, Prodotto.Codice, QtaRimasta, DataDDT, MagazzinoInfo, 0, 0, 0)
                                            'Verifico chiave eseguo inserimento prelievi
                                            If ChiaveDettPrelieva <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                        End If

                                    End If
                                Else

                                    ' Stock movements are written here only when the product is
                                    ' not traced. A traced product without supplied picks or
                                    ' automatic picking gets no movement in this branch.
                                    If Not ParametriControlloQualita.Tracciabilita Then
                                        'MODULO LOTTI NON ATTIVO..

                                        ' provo a fare l'inserimento con comportamento causale
                                        Dim ChiaveMovimentoMagazzinoTer As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                            dbDataRead, DBdata, DBdataTran, MagazzinoInfo, CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.PrelievoPerTerzista,
                                            UnitaMisura, Quantita, 0, DataDDT, TipoElemento, CodiceElemento, ChiaveDDT,
                                            ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale, RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave, RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine,
                                            TipoOrdine.ContoLavoro, 0, 0, TipoFattura.Fattura,
                                            "", 0, CodiceCommessa & "", 0, 0,
                                            (Prodotto.VoceDiCosto & ""), 0, 0, 0, 0, "", RigaOrdineContoLavoro.Magazzino, MagazzinoInfo.UbicazioneDefaultTrasporto, RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                        If ChiaveMovimentoMagazzinoTer <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                                        ' Area and product progressives for the origin are updated
                                        ' from this movement's key.
                                        If Not FunzioniMagazzino.AggiornaCampoProgrGiacenzaMagazzinoAree(DBdata, DBdataTran, MagazzinoInfo.Codice, ChiaveMovimentoMagazzinoTer) Then Throw New Exception("er_AggiornaCampoProgrGiacenzaMagazzinoAree_" & ChiaveMovimentoMagazzinoTer)
                                        If Not FunzioniMagazzino.AggiornaCampoProgrGiacenzaProdottiMagazzino(DBdata, DBdataTran, CodiceProdotto, MagazzinoInfo.Codice, ChiaveMovimentoMagazzinoTer) Then Throw New Exception("er_AggiornaCampoProgrGiacenzaProdottiMagazzino_" & CodiceProdotto)

                                        ' The matching load of components is written to
                                        ' MagazzinoDestinazione with no location.
                                        ChiaveMovimentoMagazzinoTer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(
                                                                    dbDataRead, DBdata, DBdataTran, MagazzinoDestinazione, CodiceProdotto,
                                                                    FunzioniMagazzino.ComportamentoCausale.CaricoComponentiATerzista, UnitaMisura,
                                                                    Quantita, 0, DataDDT, TipoElemento, CodiceElemento, ChiaveDDT, ChiaveRigaDDT,
                                                                    NumeroDDT, DataDDT, TipoDDT.TrasportoVerticale, RigaOrdineContoLavoro.ChiaveOrdine, RigaOrdineContoLavoro.Chiave,
                                                                    RigaOrdineContoLavoro.NumeroOrdine, RigaOrdineContoLavoro.DataOrdine,
                                                                    TipoOrdine.ContoLavoro, 0, 0, TipoFattura.Fattura,
                                                                    "", 0, CodiceCommessa & "", 0, 0,
                                                                    (Prodotto.VoceDiCosto & ""), 0, 0, 0, 0, "", MagazzinoDestinazione, "", RigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                        If ChiaveMovimentoMagazzinoTer <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")

                                        ' Only the product progressive of the destination is
                                        ' updated after the load.
                                        If Not FunzioniMagazzino.AggiornaCampoProgrGiacenzaProdottiMagazzino(DBdata, DBdataTran, CodiceProdotto, MagazzinoDestinazione) Then Throw New Exception("er_AggiornaCampoProgrGiacenzaProdottiMagazzino_" & CodiceProdotto)
                                    End If

                                End If

                            End If

                        End If
                        ' *** FINE DISTINTA ***

                        ' *** AGGIORNAMENTO MAGAZZINO AVANZAMENTO ***

                        Dim Impegno As Boolean = (RigaOrdineContoLavoro.Chiave = 0)

                        ' nuova gestione impegnato
                        If MagazzinoOrigine <> "" Then
                            ' The origin's progressives and commitments are recalculated with the
                            ' Impegno flag, after all the movements above.
                            If Not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdTer(DBdata, DBdataTran, dbDataRead, Prodotto.Codice, MagazzinoOrigine, Impegno) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdTer_" & Prodotto.Codice)
                        End If
                        If MagazzinoDestinazione <> "" Then
                            ' The destination is recalculated the same way; an empty warehouse
                            ' code skips it.
                            If Not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdTer(DBdata, DBdataTran, dbDataRead, Prodotto.Codice, MagazzinoDestinazione, Impegno) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdTer_" & Prodotto.Codice)
                        End If

                        ' *** AGGIORNAMENTO QUANTITA PREVISTO IN CONTROLAVORO ***

                        ' nuova gestione quantita prevista  ATTENZIONE: non viene presa in considerazione per le righe obsolete!!
                        If Not Impegno Then ' solo per le righe normali
                            ' The shipped quantity is added to the bill-of-materials row of the
                            ' subcontracting order; the 0 argument leaves the helper's second
                            ' quantity unchanged.
                            If Not FunzioniOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(
                                    DBdata, DBdataTran, RigaOrdineContoLavoro, Quantita, 0) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")

                        End If

                        ' The order header's transport progress is recalculated from its rows, so
                        ' it must run after the row update above.
                        If Not FunzioniOrdiniContoLavoro.AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(DBdata, DBdataTran, Riga.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro_" & Riga.ChiaveOrdine)

                        Dim FunzioniAttrezzature As New FunzioniAttrezzature(Login)
                        ' The "TRASPORTO" event updates the external work progress for this order
                        ' and row.
                        If Not FunzioniAttrezzature.AggiornaAvanzLavEstDaDDT(DBdata, DBdataTran, ChiaveOrdineContoLavoro, ChiaveRigaOrdineContoLavoro, "TRASPORTO") Then Throw New Exception("er_AggiornaAvanzLavEstDaDDT")

                    End If

                    ' SE SONO IN UN CONTO TERZI DEVO AGGIORNARE IL RIFERIMENTO NELLA RIGA DEL MOVIMENTO E NELLA RIGA DELL'ORDINE INTERN

                    If CalcolaReferenza AndAlso Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveDDT, ChiaveRigaDDT, CodiceElemento, DataDDT) Then Throw New Exception("Er_CalcolaReferenzeRiga")
                End If ' tipo riga

                ' The header update runs for every line type, not just products. Callers adding
                ' several lines can pass False and update the header once at the end.
                If AggiornaTestata Then
                    If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT) Then Throw New Exception("er_AggiornaTestataDDTTrasporto")
                End If

                ' The new row key is returned only after every step has succeeded.
                Return ChiaveRigaDDT
            Catch ex As Exception
                ' The exception is logged with the current user. No rollback happens here, so the
                ' writes already made stay in DBdataTran.
                Utility.LogRecord(ex, Login.Utente)
                ' -1 covers every failure; which step failed can only be found from the logged
                ' exception message.
                Return -1
            End Try
        End Function
#End Region
#End Region
#End Region

End Class
