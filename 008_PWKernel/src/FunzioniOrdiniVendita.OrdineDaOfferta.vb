' Turns a sales offer into a sales order inside one database transaction, and also wraps a
' row-level preparation-progress update in its own transaction. The public overloads own the
' connection and transaction: each commits only when the inner work succeeds and rolls back
' otherwise. The inner CreaOrdineDaOffertaVendita reads the offer header, resolves the ordering
' and billing customers, and creates the order header. It then copies the offer rows, swapping
' listed obsolete products for their substitutes and optionally merging equal adjacent rows, and
' carries over row and header notes. Last it updates header totals, computes extra charges,
' optionally updates the offer outcome, and advances the order-number counter for the year.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniPath
Imports PWKernel.FunzioniPath.Risorse
Imports PWKernel.FunzioniOfferteVendita
Imports PWKernel.FunzioniOfferteVendita.RigaOfferta
Imports PWKernel.FunzioniOfferteVendita.TestataOffertaVendita
Imports PWKernel.FunzioniOrdiniAcquisto
Imports PWKernel.FunzioniOrdiniAcquisto.RigaOrdine
Imports System.Math
Imports OfficeOpenXml
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniOrdiniVendita.RigaOrdineVendita
Imports PWKernel.FunzioniDocGes
Imports PWKernel.FunzioniStampa
Imports System.IO
Imports PWKernel.FunzioniDatiSDC.TestataFatturaSDC
Imports PWKernel.FunzioniDatiSDC.RigaFatturaSDC
Imports PWKernel.FunzioniDatiSDC.DettaglioLineeSDC
Imports PWKernel.FunzioniDatiSDC.AltriDatiGestionaliSDC
Imports PWKernel.FunzioniDatiSDC.DatiGeneraliDocumentoSDC
Imports PWKernel.FunzioniScadenzeAnagrafiche
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniMagazzino

Partial Public Class FunzioniOrdiniVendita

    '*******************************************
    '* Crea un ordine dati in input
    '* una chiave offerta
    '*
    '*******************************************
    Public Function CreaOrdineDaOffertaVendita(ByVal ChiaveOffertaVendita As Integer, _
                                               ByVal NumeroOrdine As String, _
                                               ByVal DataOrdine As Integer, _
                                               ByVal IndirizzoAlternativo As String, _
                                               ByVal CausaleVendita As String, _
                                               ByVal ModalitaPagamento As String, _
                                               ByVal Valuta As String, _
                                               ByVal DataConsegnaRichiesta As Integer, _
                                               ByVal DataConsegnaConfermata As Integer, _
                                               ByVal Vettore As String, _
                                               ByVal Vettore2 As String, _
                                               ByVal ContattoRifFatturazione As Integer, _
                                               ByVal ContattoRifSpedizione As Integer, _
                                               ByVal BancaAppoggio As String, _
                                               ByVal OrigineMerce As String, _
                                               ByVal AggiornaAvanzamentoTestataOffertaVendita As Boolean, _
                                               ByVal MemorizzaDistintaElos As Boolean, _
                                               ByVal AbilitaApprovigionamento As Boolean, _
                                               ByVal ScontoPagamento As Decimal, _
                                               ByVal BancaCliente As String, _
                                              ByVal AccorpaRigheUguali As Boolean, _
                                              ByVal DettagliRitiro As String, _
                                              ByVal DataOraSpedizione As Date, _
                                              ByVal AspettoBeni1 As String, _
                                              ByVal AspettoBeni2 As String, _
                                              ByVal ChiaveListino As Integer, _
                                              ByVal ClienteSostitutivo As String, _
                                              ByVal ProdottiObsoletiDaSost As String, _
                                              ByVal CalcolaDefaultBlocchi As Boolean, _
                                              ByVal BlkOrdInDDT As TelnoVan.TelnoVan.TipoBloccoMov, _
                                              ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        ' Writes go through this connection and the transaction opened on it below, so every
        ' insert made by the inner overload can be undone together.
        Dim dbData As OdbcConnection = New OdbcConnection()
        Dim dbDataTran As OdbcTransaction = Nothing
        ' A second connection to the same company database is used only for reads (customer master
        ' data, mega-consortium, extra-charge calculation); it takes no part in the transaction.
        Dim dbDataRead As OdbcConnection = New OdbcConnection()

        Try
            dbData.ConnectionString = Me.Login.DBAziendaString
            dbData.Open()

            ' The transaction must exist before the inner call, which receives it and never
            ' commits or rolls back on its own.
            dbDataTran = dbData.BeginTransaction()

            ' The read connection has to be open before the inner call, because the customer
            ' look-ups use it straight away.
            dbDataRead.ConnectionString = Me.Login.DBAziendaString
            dbDataRead.Open()

            ' The inner overload catches its own errors and reports failure only by returning 0,
            ' so its return value is the sole signal for choosing between commit and rollback.
            Dim ChiaveOrdine As Integer = Me.CreaOrdineDaOffertaVendita(dbData, dbDataTran, dbDataRead, ChiaveOffertaVendita, _
                                                                        NumeroOrdine, _
                                                                        DataOrdine, _
                                                                        IndirizzoAlternativo, _
                                                                        CausaleVendita, _
                                                                        ModalitaPagamento, _
                                                                        Valuta, _
                                                                        DataConsegnaRichiesta, _
                                                                        DataConsegnaConfermata, _
                                                                        Vettore, Vettore2, _
                                                                        ContattoRifFatturazione, _
                                                                        ContattoRifSpedizione, _
                                                                        BancaAppoggio, _
                                                                        OrigineMerce, _
                                                                        AggiornaAvanzamentoTestataOffertaVendita, _
                                                                        MemorizzaDistintaElos, _
                                                                        AbilitaApprovigionamento, _
                                                                        ScontoPagamento, _
                                                                        BancaCliente, _
                                                                        AccorpaRigheUguali, _
                                                                        DettagliRitiro, _
                                                                        DataOraSpedizione, _
                                                                        AspettoBeni1, _
                                                                        AspettoBeni2, _
                                                                        ChiaveListino, _
                                                                        ClienteSostitutivo, _
                                                                        ProdottiObsoletiDaSost, _
                                                                        CalcolaDefaultBlocchi, _
                                                                        BlkOrdInDDT, _
                                                                        BlkDDTInFat)

            ' Turning a zero key into an exception routes the failure into the Catch block, which
            ' rolls back everything the inner call wrote, including a header already inserted
            ' before a later step failed.
            If ChiaveOrdine <= 0 Then Throw New Exception("er_CreaOrdineDaOffertaVendita")
            ' Commit happens only after a positive key; the explicit closes that follow make the
            ' Finally checks no-ops on the success path.
            dbDataTran.Commit()
            dbData.Close()
            dbDataRead.Close()

            Return ChiaveOrdine
        Catch Ex As Exception
            ' The transaction is Nothing only if opening the connection or beginning the
            ' transaction failed, in which case there is nothing to roll back; the caller then
            ' sees 0.
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()
            Me.Utility.LogRecord(Ex, Me.Login.Utente)
            Return 0
        Finally
            ' Runs on both paths; the State checks skip connections already closed after a commit,
            ' or never opened because the connection string or Open failed.
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try

    End Function

    '********************************************
    '* Crea un ordine dati in input
    '* una chiave offerta
    '*
    '********************************************
    Public Function CreaOrdineDaOffertaVendita(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByRef dbDataRead As OdbcConnection, _
                                               ByVal ChiaveOffertaVendita As Integer, _
                                               ByVal NumeroOrdine As String, _
                                               ByVal DataOrdine As Integer, _
                                               ByVal IndirizzoAlternativo As String, _
                                               ByVal CausaleVendita As String, _
                                               ByVal ModalitaPagamento As String, _
                                               ByVal Valuta As String, _
                                               ByVal DataConsegnaRichiesta As Integer, _
                                               ByVal DataConsegnaConfermata As Integer, _
                                               ByVal Vettore As String, _
                                               ByVal Vettore2 As String, _
                                               ByVal ContattoRifFatturazione As Integer, _
                                               ByVal ContattoRifSpedizione As Integer, _
                                               ByVal BancaAppoggio As String, _
                                               ByVal OrigineMerce As String, _
                                               ByVal AggiornaAvanzamentoTestataOffertaVendita As Boolean, _
                                               ByVal MemorizzaDistintaElos As Boolean, _
                                               ByVal AbilitaApprovigionamento As Boolean, _
                                               ByVal ScontoPagamento As Decimal, _
                                               ByVal BancaCliente As String, _
                                               ByVal AccorpaRigheUguali As Boolean, _
                                               ByVal DettagliRitiro As String, _
                                               ByVal DataOraSpedizione As Date, _
                                               ByVal AspettoBeni1 As String, _
                                               ByVal AspettoBeni2 As String, _
                                               ByVal ChiaveListino As Integer, _
                                               ByVal ClienteSostitutivo As String, _
                                               ByVal ProdottiObsoletiDaSost As String, _
                                               ByVal CalcolaDefaultBlocchi As Boolean, _
                                               ByVal BlkOrdInDDT As TelnoVan.TelnoVan.TipoBloccoMov, _
                                               ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        ' Every failure below is thrown, logged in the Catch and returned as 0; there is no
        ' rollback here, so a caller passing its own transaction must roll back on a 0 result, as
        ' the public overload does.
        Try

            ' Parameters come from the GENERICHE section of GestioneOrdiniVendita; a missing key
            ' is handled below, but a present key whose text is not a valid Boolean makes
            ' Boolean.Parse throw and aborts the whole order.
            Dim parameters As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneOrdiniVendita", "GENERICHE", True)

            ' The offer description is copied as a row note by default; only a present
            ' DISABILITARIPORTANOTADESCOFFERTA equal to True turns it off (absent or False keeps
            ' it on).
            Dim b_RiportaNotaDescOfferta As Boolean = Not (parameters.ContainsKey("DISABILITARIPORTANOTADESCOFFERTA") AndAlso Boolean.Parse(parameters("DISABILITARIPORTANOTADESCOFFERTA")))

            Dim Crea_DDT_differiti_x_ordini As Boolean = False

            ' Helper objects share this instance's Login, so they work on the same company
            ' database and user as the caller.
            Dim ObjOfferte As New FunzioniOfferteVendita(Me.Login)
            Dim ObjCommessa As New FunzioniCommessa(Me.Login)
            Dim objProdotti As New FunzioniProdotti(Me.Login)

            ' The offer header is read through the transactional connection; a non-positive Chiave
            ' is taken as "offer not found" and stops the order before anything is written.
            Dim oTestataOfferta As TestataOffertaVendita = ObjOfferte.RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaVendita)
            If oTestataOfferta.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOfferteVendita_" & ChiaveOffertaVendita)

            Dim ObjElementi As New FunzioniElementi(Me.Login)

            Dim strCliente As String

            ' A non-empty ClienteSostitutivo replaces the offer's original holder as ordering
            ' customer; VB string comparison treats Nothing like "", so Nothing also falls back to
            ' the offer holder.
            strCliente = If(ClienteSostitutivo <> "", ClienteSostitutivo, oTestataOfferta.IntestatarioOriginale)

            ' Only the master record is needed, so addresses are not loaded; an empty or Nothing
            ' Codice in the result means the customer does not exist.
            Dim objcliente As AnagraficaElementi = ObjElementi.PrelevaAnagraficaElementi(dbDataRead, strCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If If(objcliente.Codice, "").Trim = "" Then Throw New Exception("er_objCliente_" & strCliente)

            'Recupero la società che si occuperà della fatturazione
            Dim objClienteFatt As AnagraficaElementi = objcliente
            ' When the customer names a different billing customer, that record is loaded and used
            ' for the billing code, consortium, association and mega-consortium on every row;
            ' otherwise the customer bills itself.
            If objcliente.Codice <> objcliente.ClienteFatturazione Then
                objClienteFatt = ObjElementi.PrelevaAnagraficaElementi(dbDataRead, objcliente.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If If(objClienteFatt.Codice, "").Trim = "" Then Throw New Exception("er_Clientefatt_" & objcliente.ClienteFatturazione)
            End If

            ' Only Nothing counts as failure here; an empty string is accepted and passed on to
            ' each order row.
            Dim CodiceMegaConsorzio As String = ObjElementi.RecuperaMegaConsorzio(dbDataRead, objClienteFatt)
            If CodiceMegaConsorzio Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & objClienteFatt.Codice)

            ' The header takes description, warehouse and delivery and shipping modes from the
            ' offer, and the rest from the arguments; it is created already approved and marked
            ' with PegasoWeb origin.
            Dim ChiaveOrdine As Integer = Me.CreaTestataOrdineVendita(DBdata, DBdataTran, dbDataRead, NumeroOrdine, DataOrdine, objcliente.Codice, IndirizzoAlternativo, Valuta, CausaleVendita, oTestataOfferta.Descrizione, ModalitaPagamento, oTestataOfferta.Magazzino, False, FunzioniOrdiniVendita.Origine.PegasoWeb, oTestataOfferta.ModalitaConsegna, oTestataOfferta.ModalitaSpedizione, "", DataConsegnaRichiesta, DataConsegnaConfermata, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione, AspettoBeni1, AspettoBeni2, Approvazione.Approvato, ChiaveListino, CalcolaDefaultBlocchi, BlkOrdInDDT, BlkDDTInFat, "")
            If ChiaveOrdine <= 0 Then Throw New Exception("er_CreaTestataOrdineVendita")

            'Aggiungo le fasce di ritiro se esistono
            If Not Me.AggiungiFasciRitiroAOrdine(dbDataRead, DBdata, DBdataTran, ChiaveOrdine, 0) Then Throw New Exception("er_AggiungiFasciRitiroAOrdine_" & ChiaveOrdine)

            'Leggo le righe delll'offerta
            Dim ListaRighe As ArrayList = Nothing

            ' The merge loop below compares each row only with the row just before it, so equal
            ' rows must arrive next to each other; in merge mode the rows are read through this
            ' ordered retrieval.
            If AccorpaRigheUguali Then
                ListaRighe = ObjOfferte.RecuperaRigheOffertaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBdata, DBdataTran, ChiaveOffertaVendita, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            Else
                ' Without merging, rows come in the offer's own order and each one becomes one
                ' order row.
                ListaRighe = ObjOfferte.RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOffertaVendita, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            End If

            ' An index loop is used instead of For Each because the row may be replaced in the
            ' list while iterating.
            For i As Integer = 0 To ListaRighe.Count - 1
                Dim RigaOfferta As RigaOfferta = ListaRighe(i)

                ' ProdottiObsoletiDaSost is a comma-separated list of product codes; only rows
                ' whose product appears in it are candidates for substitution.
                If ProdottiObsoletiDaSost.ListContains(RigaOfferta.Prodotto, ",") Then
                    'il prodotto è obsoleto cerco il prodotto sostitutivo
                    Dim CodiceSostitutivo As String = objProdotti.RecuperaProdottoSostitutivo(DBdata, DBdataTran, ListaRighe(i).Prodotto, DataOrdine)

                    ' An empty result leaves the row with its original product; the order is still
                    ' created with the obsolete code.
                    If CodiceSostitutivo.IsNotEmpty Then
                        Dim oProdottoSostituto As Prodotto = objProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceSostitutivo, False, False)

                        ' A substitute code that cannot be loaded as a product is treated as an
                        ' error, unlike a missing substitute, which is tolerated.
                        If If(oProdottoSostituto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceSostitutivo)

                        ' Only code and description change; price, discounts, unit of measure and
                        ' quantities stay those of the offer row.
                        RigaOfferta.Prodotto = If(oProdottoSostituto.Codice, "").Trim
                        RigaOfferta.DescrizioneProdotto = If(oProdottoSostituto.Descrizione, "").Trim

                        ' Writing the row back keeps the change in the list even if RigaOfferta is
                        ' a value type, where editing the local copy alone would be lost.
                        ListaRighe(i) = RigaOfferta
                    End If
                End If

            Next

            ' A row is written only when the next different row arrives (or after the loop), so
            ' this pending row can keep absorbing equal rows. It starts blank, and the Chiave > 0
            ' checks stop that blank row from ever being inserted.
            Dim OldRigaOfferta As New RigaOfferta
            ' Records whether the pending row has absorbed at least one later row; it is reset
            ' each time a new row becomes pending.
            Dim Accorpato As Boolean = False

            For Each RigaOfferta As RigaOfferta In ListaRighe
                ' The comparison runs even when merging is off, but AndAlso then makes the
                ' condition False, so every row goes to the Else branch and becomes its own order
                ' row.
                If ProdottoUgualeAlPrecedente(RigaOfferta, OldRigaOfferta) AndAlso AccorpaRigheUguali Then

                    ' Quantities and totals add up; for example two equal rows with Quantita 2 and
                    ' 3 give one order row with Quantita 5. Fields not compared by
                    ' ProdottoUgualeAlPrecedente (warehouse, unit, job order, agents) stay those
                    ' of the first row of the group.
                    OldRigaOfferta.QuantitaVendita += RigaOfferta.QuantitaVendita
                    OldRigaOfferta.Quantita += RigaOfferta.Quantita
                    OldRigaOfferta.VaTot += RigaOfferta.VaTot
                    OldRigaOfferta.VaTotVA += RigaOfferta.VaTotVA

                    ' The merged row keeps the latest requested delivery date of the group, so no
                    ' merged quantity is promised earlier than its own offer row asked.
                    If OldRigaOfferta.DataConsegnaRichiesta < RigaOfferta.DataConsegnaRichiesta Then OldRigaOfferta.DataConsegnaRichiesta = RigaOfferta.DataConsegnaRichiesta

                    Accorpato = True
                Else

                    ' Reached when the current row differs from the pending one; the pending row
                    ' is written first, and then the current row takes its place.
                    If OldRigaOfferta.Chiave > 0 Then

                        Dim DataRichiestaRiga As Integer = OldRigaOfferta.DataConsegnaRichiesta
                        ' A row date that Utility.IsDate rejects falls back to the order-level
                        ' requested delivery date.
                        If Not Me.Utility.IsDate(DataRichiestaRiga) Then DataRichiestaRiga = DataConsegnaRichiesta

                        'In details aggiungo  le righe d'ordine
                        Dim ChiaveRiga As Integer = Me.InserisciRigaOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, NumeroOrdine, DataOrdine, objcliente.Codice, _
                                                                                  objClienteFatt.Codice, DataRichiestaRiga, DataConsegnaConfermata, OldRigaOfferta.Chiave, OldRigaOfferta.ChiaveOfferta, CausaleVendita, OldRigaOfferta.Magazzino, Valuta, OldRigaOfferta.TipoProdotto, OldRigaOfferta.TipoRiga, _
                                                                                  OldRigaOfferta.Prodotto, OldRigaOfferta.UnitaMisura, OldRigaOfferta.Quantita, OldRigaOfferta.Prezzo, OldRigaOfferta.Sconto1, OldRigaOfferta.Sconto2, OldRigaOfferta.Sconto3, OldRigaOfferta.Sconto4, OldRigaOfferta.Sconto5, OldRigaOfferta.Sconto6, OldRigaOfferta.Sconto7, OldRigaOfferta.Sconto8, OldRigaOfferta.Sconto9, OldRigaOfferta.Omaggio, OldRigaOfferta.Riferimenti, OldRigaOfferta.DataRiferimenti, _
                                                                                  "", False, OldRigaOfferta.CodiceIva, "", _
                                                                                  OldRigaOfferta.Capozona, OldRigaOfferta.ProvvigioneCapozona, OldRigaOfferta.Agente, OldRigaOfferta.ProvvigioneAgente, OldRigaOfferta.Negozio, OldRigaOfferta.ProvvigioneNegozio, OldRigaOfferta.Promozione, OldRigaOfferta.DistintaBase, 0, OldRigaOfferta.Commessa, OldRigaOfferta.Omaggio, _
                                                                                  MemorizzaDistintaElos, False, AbilitaApprovigionamento, _
                                                                                  "", False, True, _
                                                                                  0, 0, OldRigaOfferta.DescrizioneProdotto, objClienteFatt.Consorzio, objClienteFatt.Associazione, _
                                                                                  objcliente.AreaManager, _
                                                                                  OldRigaOfferta.KKit, CodiceMegaConsorzio, OldRigaOfferta.UMVendita, OldRigaOfferta.QuantitaVendita, OldRigaOfferta.PrezzoVendita, True, OldRigaOfferta.ProporzionaValoreSuFatt, True, OldRigaOfferta.PrezzoNettoListino, 0D)

                        ' The row is inserted with the pending row's Chiave and ChiaveOfferta as
                        ' source references, so a merged order row points only to the first offer
                        ' row of its group.
                        If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineVendita")

                        'Inserisco eventuali note
                        If AccorpaRigheUguali Then

                            If If(oTestataOfferta.Descrizione, "").Trim <> "" AndAlso b_RiportaNotaDescOfferta Then
                                If Not Me.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, oTestataOfferta.Descrizione, TipoNota.Utente, True, True, True, True, False, True) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                        Else
                            ' Without merging, only notes of type Utente, Referenza or
                            ' RiportataDaProdotto flagged RIPORTASUORDINE are copied, with their
                            ' print flags for preparation, delivery note, invoice and production
                            ' order.
                            For Each CommentoRiga As FunzioniCommenti.Nota In OldRigaOfferta.ListaNote
                                If (CommentoRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse CommentoRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse CommentoRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto) AndAlso CBool(CommentoRiga.CampiCodice("RIPORTASUORDINE")) Then
                                    ' RIPORTASUDDT, RIPORTASUFATTURA and RIPORTASUORDINEPRODUZIONE
                                    ' go through Boolean.Parse, so a value that is not True or
                                    ' False throws and the whole order fails.
                                    If Not Me.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, CommentoRiga.pa, _
                                                                                                          CType(CommentoRiga.CampiCodice("TIPONOTA"), TipoNota), _
                                                                                                          CBool(CommentoRiga.CampiCodice("RIPORTASUORDINE")), _
                                                                                                          CBool(CommentoRiga.CampiCodice("RIPORTASUALLESTIMENTO")), _
                                                                                                          Boolean.Parse(CStr(CommentoRiga.CampiCodice("RIPORTASUDDT"))), _
                                                                                                          Boolean.Parse(CStr(CommentoRiga.CampiCodice("RIPORTASUFATTURA"))), False, _
                                                                                                          Boolean.Parse(CStr(CommentoRiga.CampiCodice("RIPORTASUORDINEPRODUZIONE")))) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                                End If
                            Next
                        End If
                    End If

                    ' The current row becomes the pending row; it will be written when a different
                    ' row arrives or after the loop ends.
                    OldRigaOfferta = RigaOfferta
                    Accorpato = False
                End If
            Next

            'Inserisco l'ultimo
            If OldRigaOfferta.Chiave > 0 Then
                ' The last pending row never meets a "different next row", so it is written here
                ' with the same date fallback as inside the loop.
                Dim DataRichiestaRiga As Integer = OldRigaOfferta.DataConsegnaRichiesta
                If Not Me.Utility.IsDate(DataRichiestaRiga) Then DataRichiestaRiga = DataConsegnaRichiesta

                'In details aggiungo  le righe d'ordine
                Dim ChiaveRiga As Integer = Me.InserisciRigaOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, NumeroOrdine, DataOrdine, objcliente.Codice, _
                                                                          objClienteFatt.Codice, DataRichiestaRiga, DataConsegnaConfermata, OldRigaOfferta.Chiave, OldRigaOfferta.ChiaveOfferta, CausaleVendita, OldRigaOfferta.Magazzino, Valuta, OldRigaOfferta.TipoProdotto, OldRigaOfferta.TipoRiga, _
                                                                          OldRigaOfferta.Prodotto, OldRigaOfferta.UnitaMisura, OldRigaOfferta.Quantita, OldRigaOfferta.Prezzo, OldRigaOfferta.Sconto1, OldRigaOfferta.Sconto2, OldRigaOfferta.Sconto3, OldRigaOfferta.Sconto4, OldRigaOfferta.Sconto5, OldRigaOfferta.Sconto6, OldRigaOfferta.Sconto7, OldRigaOfferta.Sconto8, OldRigaOfferta.Sconto9, OldRigaOfferta.Omaggio, OldRigaOfferta.Riferimenti, OldRigaOfferta.DataRiferimenti, _
                                                                          "", False, OldRigaOfferta.CodiceIva, "", _
                                                                          OldRigaOfferta.Capozona, OldRigaOfferta.ProvvigioneCapozona, OldRigaOfferta.Agente, OldRigaOfferta.ProvvigioneAgente, OldRigaOfferta.Negozio, OldRigaOfferta.ProvvigioneNegozio, OldRigaOfferta.Promozione, OldRigaOfferta.DistintaBase, 0, OldRigaOfferta.Commessa, OldRigaOfferta.Omaggio, _
                                                                          MemorizzaDistintaElos, False, AbilitaApprovigionamento, _
                                                                          "", False, True, _
                                                                          0, 0, OldRigaOfferta.DescrizioneProdotto, objClienteFatt.Consorzio, objClienteFatt.Associazione, _
                                                                          objcliente.AreaManager, _
                                                                  OldRigaOfferta.KKit, CodiceMegaConsorzio, OldRigaOfferta.UMVendita, OldRigaOfferta.QuantitaVendita, OldRigaOfferta.PrezzoVendita, True, OldRigaOfferta.ProporzionaValoreSuFatt, True, OldRigaOfferta.PrezzoNettoListino, 0D)

                ' Accorpato can only be True when AccorpaRigheUguali is True, so this note choice
                ' matches the one made inside the loop for the other rows.
                If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineVendita")

                'Inserisco eventuali note
                If Accorpato OrElse AccorpaRigheUguali Then

                    If If(oTestataOfferta.Descrizione, "").Trim <> "" AndAlso b_RiportaNotaDescOfferta Then
                        If Not Me.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, oTestataOfferta.Descrizione, TipoNota.Utente, True, True, True, True, False, True) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                    End If
                Else
                    For Each CommentoRiga As FunzioniCommenti.Nota In OldRigaOfferta.ListaNote
                        If (CommentoRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse CommentoRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse CommentoRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto) AndAlso CBool(CommentoRiga.CampiCodice("RIPORTASUORDINE")) Then

                            If Not Me.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, CommentoRiga.pa, _
                                                                                                  CType(CommentoRiga.CampiCodice("TIPONOTA"), TipoNota), _
                                                                                                  CBool(CommentoRiga.CampiCodice("RIPORTASUORDINE")), _
                                                                                                  CBool(CommentoRiga.CampiCodice("RIPORTASUALLESTIMENTO")), _
                                                                                                  Boolean.Parse(CStr(CommentoRiga.CampiCodice("RIPORTASUDDT"))), _
                                                                                                  Boolean.Parse(CStr(CommentoRiga.CampiCodice("RIPORTASUFATTURA"))), False, _
                                                                                                  Boolean.Parse(CStr(CommentoRiga.CampiCodice("RIPORTASUORDINEPRODUZIONE")))) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                        End If
                    Next
                End If
            End If

            'Leggo le note della testata offerta (modo diverso dal proprio per capire il tipo nota)
            Dim ListaNote As ArrayList = ObjOfferte.RecuperaNoteTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaVendita, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)

            ' Header notes are read with all note kinds included, so their TIPONOTA can decide
            ' which ones still have to be copied here.
            For Each CommentoTestata As FunzioniCommenti.Nota In ListaNote

                ' Causale-derived and Commerciale notes are skipped here, so they are not added to
                ' the order a second time.
                If CommentoTestata.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale OrElse CommentoTestata.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then
                    'Trattata in creazione testata 
                Else
                    Dim Offerta As Boolean = False

                    ' An empty OFFERTA field is read as False; any other value must parse as a
                    ' Boolean or the order fails.
                    If CommentoTestata.CampiCodice("OFFERTA") <> "" Then Offerta = Boolean.Parse(CStr(CommentoTestata.CampiCodice("OFFERTA")))

                    ' The note text goes through Utility.ValidateString before being stored, and
                    ' keeps the offer note's POSIZIONE and TIPONOTA.
                    If Not Me.InserisciNotaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, Utility.ValidateString(CommentoTestata.pa, TelnoVan.TelnoVan.MatchType.FromStartOfString), CommentoTestata.CampiCodice("POSIZIONE"), Offerta, _
                                                        "", 0, CType(CommentoTestata.CampiCodice("TIPONOTA"), TipoNota), 0, False, False, False, False, False, False) Then Throw New Exception("Er_InserisciNotaTestataOrdineVendita")
                End If
            Next

            'Aggiorno le colonne di testata
            If Not Me.AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) Then Throw New Exception("er_AggiornaTestataDDTVendita_k_" & ChiaveOrdine)

            'Calcolo le spese aggiuntive
            If Me.CalcolaSpeseAggAuto(DBdata, DBdataTran, dbDataRead, ChiaveOrdine) < 0 Then Throw New Exception("er_CalcolaSpeseAggAuto_" & ChiaveOrdine)

            'Aggiorna l'avanzamento testata dell'offerta se richiesto
            If AggiornaAvanzamentoTestataOffertaVendita Then
                ' Runs only on request and inside the same transaction, so a later failure also
                ' undoes the offer outcome update.
                If Not ObjOfferte.AggiornaEsitoOffertaVendita(DBdata, DBdataTran, ChiaveOffertaVendita) Then Throw New Exception("er_AggiornaAvanzamentoOrdineTestataOffertaVendita_k_" & ChiaveOffertaVendita)
            End If

            'Setto il progressivo del documento
            Dim ObjAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            ' The sales causale is needed to pick the numbering configuration; an unknown causale
            ' aborts the order even though the header and rows are already written, and the
            ' caller's rollback removes them.
            Dim oCausaleVendita As FunzioniAnagrafiche.CausaleVendita = ObjAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)

            If If(oCausaleVendita.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)

            Dim objFunzioniPW As New FunzioniPegasoWeb(Me.Login)
            ' The configuration lookup returns a keyed collection whose first value is taken as
            ' the list of ORDVEN numbering configurations for this causale.
            Dim ListaConfigurazioni As ArrayList = CType(objFunzioniPW.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, oCausaleVendita.TipoCausale, oCausaleVendita.Codice).Values(0), ArrayList)

            ' An empty list means no numbering rule matches the causale, and that is treated as an
            ' error.
            If ListaConfigurazioni.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDVEN")

            ' The year is the first four characters of DataOrdine as text; for example 12345678
            ' gives "1234". A value with fewer than four digits makes Substring throw, so the
            ' order fails.
            If Not Me.SettaContatoreNumeroOrdineVendita(DBdata, DBdataTran, NumeroOrdine, DataOrdine.ToString.Substring(0, 4), ListaConfigurazioni) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")


            ' A positive key reaches the caller only after every step, including the counter
            ' update, has succeeded.
            Return ChiaveOrdine
        Catch Ex As Exception
            ' Errors are logged with the current user and turned into 0; the caller decides
            ' whether to roll back.
            Me.Utility.LogRecord(Ex, Me.Login.Utente)
            Return 0
        End Try

    End Function

    '*************************************************
    '* Controlla se la riga dell'offerta ha tutti i dati
    '* uguali alla riga precedente. Se sono uguali
    '* non crea una riga ordine di vendita
    '********************************************
    Private Function ProdottoUgualeAlPrecedente(ByVal RigaOfferta As RigaOfferta, ByVal OldRigaOfferta As RigaOfferta) As Boolean
        ' Rows match only when product, price, VAT code, ScontoNC, the nine discounts, row type
        ' and free-goods flag are all equal; an exception during the comparison counts as
        ' "different", so rows are simply not merged.
        Try
            ' Against the blank starting row this is normally False, so the first offer row
            ' becomes the pending row rather than being merged.
            If RigaOfferta.Prodotto <> OldRigaOfferta.Prodotto Then Return False
            If RigaOfferta.Prezzo <> OldRigaOfferta.Prezzo Then Return False
            If RigaOfferta.CodiceIva <> OldRigaOfferta.CodiceIva Then Return False
            If RigaOfferta.ScontoNC <> OldRigaOfferta.ScontoNC Then Return False
            If RigaOfferta.Sconto1 <> OldRigaOfferta.Sconto1 Then Return False
            If RigaOfferta.Sconto2 <> OldRigaOfferta.Sconto2 Then Return False
            If RigaOfferta.Sconto3 <> OldRigaOfferta.Sconto3 Then Return False
            If RigaOfferta.Sconto4 <> OldRigaOfferta.Sconto4 Then Return False
            If RigaOfferta.Sconto5 <> OldRigaOfferta.Sconto5 Then Return False
            If RigaOfferta.Sconto6 <> OldRigaOfferta.Sconto6 Then Return False
            If RigaOfferta.Sconto7 <> OldRigaOfferta.Sconto7 Then Return False
            If RigaOfferta.Sconto8 <> OldRigaOfferta.Sconto8 Then Return False
            If RigaOfferta.Sconto9 <> OldRigaOfferta.Sconto9 Then Return False

            ' Rows of different types are never merged, even with the same product and price.
            If RigaOfferta.TipoRiga <> OldRigaOfferta.TipoRiga Then Return False

            ' A free-goods row and a paid row of the same product stay separate order rows.
            If RigaOfferta.Omaggio <> OldRigaOfferta.Omaggio Then Return False

            Return True
        Catch Ex As Exception
            Me.Utility.LogRecord(Ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    '*********************************************************
    '* Richiama la funzione che imposta lo stato allestimento 
    '* terminato della riga di ordine ed esegue l'eventuale 
    '* aggiornamento a cascata sulla testata ordine di 
    '* vendita.
    '*************************************************************
    Public Function aggAvanzAllestRigaOrdVen(ByVal kRigaOrdVen As Integer, ByVal aggAvanzAllestOrdVen As Boolean) As Boolean

        ' This connection and its transaction are the ones the row update runs in; the inner
        ' overload receives them and does not commit.
        Dim dbData As OdbcConnection = New OdbcConnection()
        Dim dbDataTran As OdbcTransaction = Nothing

        Try
            dbData.ConnectionString = Me.Login.DBAziendaString
            dbData.Open()

            dbDataTran = dbData.BeginTransaction()

            ' The inner overload signals failure with False, which is turned into an exception so
            ' that the Catch rolls back both the row update and any cascaded header update.
            If Not Me.aggAvanzAllestRigaOrdVen(dbData, dbDataTran, kRigaOrdVen, aggAvanzAllestOrdVen) Then Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & kRigaOrdVen)

            ' Nothing is committed unless the inner call returned True.
            dbDataTran.Commit()
            dbData.Close()

            Return True

        Catch ex As Exception
            ' The transaction is Nothing only if opening the connection or beginning the
            ' transaction failed, so there is then nothing to roll back.
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        Finally
            ' Closes the connection on the failure path; on success it was already closed after
            ' the commit.
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try

    End Function

End Class
