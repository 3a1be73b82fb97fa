' Creates purchase requests from job-order (commessa) detail rows and from open sales-order rows,
' and ties each request to a new order row: a subcontract row, a production row or an in-transit
' purchase row. Each public entry point comes as a pair. One overload opens its own ODBC
' connections, starts a transaction, calls the overload that takes connections, and then commits
' or rolls back. The other overload writes inside a transaction the caller owns. Failures deeper
' down are thrown as exceptions carrying string codes, caught in the same method, logged through
' Utility.LogRecord and returned as False, so whoever owns the transaction must roll it back.
' Login supplies the company connection string and the user written into logs and notes.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniRichieste

    ''' <summary>
    ''' Transactional entry point for the subcontract path. ChiaviDettagliRighe is a comma-separated
    ''' list of commessa detail keys. HashQuantitaRichieste maps each detail key to the quantity to
    ''' request for it. The result is True only after the commit has succeeded.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa(ByVal ChiaviDettagliRighe As String, _
                                                                                   ByVal ChiaveOrdine As Integer, _
                                                                                   ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                                                                                   ByVal HashQuantitaRichieste As Hashtable) As Boolean

        ' DBdata carries the transaction and every write. DBdataRead is a second connection to the
        ' same company database, opened without a transaction, and the inner method uses it for
        ' product, supplier and VAT lookups.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts before any insert, so every request, order row, link and note
            ' from this call is committed or discarded as one unit.
            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Me.Login.DBAziendaString
            DBdataRead.Open()

            ' The inner overload reports failure by returning False instead of throwing, so the
            ' False result is turned into an exception here to send control to the Catch block,
            ' where the rollback happens.
            If Not Me.InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa(DBdataRead, DBdata, DBdataTran, ChiaviDettagliRighe, ChiaveOrdine, AbilitaInsAutoNoteDettagliProdotto, HashQuantitaRichieste) Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa")

            ' The commit has to come before Close. After it, the Finally block finds both
            ' connections already closed and does nothing.
            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()
            Return True

        Catch ex As Exception

            ' DBdataTran is still Nothing only when Open or BeginTransaction failed, and in that
            ' case nothing has been written that would need undoing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False

        Finally
            ' ConnectionState.Closed is 0 and Open is 1, so CInt of the state converts to True for
            ' any state except Closed. Close therefore runs only for a connection the Try block
            ' left open.
            If CInt(DBdata.State) Then DBdata.Close()
            If CInt(DBdataRead.State) Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside a transaction the caller owns and never commits or rolls back itself. A False
    ''' result means some requests or rows may already have been written through DBdataTran, so the
    ''' caller has to roll back. Details are grouped by product, and each group becomes one
    ''' subcontract order row.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaviDettagliRighe As String, ByVal ChiaveOrdine As Integer, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal HashQuantitaRichieste As Hashtable) As Boolean

        Try

            Dim FunzComm As New FunzioniCommessa(Me.Login)
            Dim FunzOrdContoLav As New FunzioniOrdiniContoLavoro(Me.Login)

            ' The order header is read through the transactional connection. A Chiave of zero or
            ' less means no header was found, and the whole call stops before anything is
            ' inserted.
            Dim OrdineTestata As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = FunzOrdContoLav.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            If OrdineTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)

            ' These four variables describe the group being built: the product, unit and commessa
            ' of the detail added most recently, and the running sum of requested quantities. An
            ' empty CodiceProdottoCorrente means no group is open yet.
            Dim CodiceProdottoCorrente As String = ""
            Dim UnitaMisuraCorrente As String = ""
            Dim QuantitaCorrente As Double = 0
            Dim CodiceCommessaCorrente As String = ""

            ' Each element is a two-item ArrayList that holds the Richiesta at index 0 and its
            ' DettaglioRigaCommessa at index 1. The helper reads the items back by those
            ' positions, so their order must not change.
            Dim ArrayRichiestePerRigaOrdine As New ArrayList

            ' Appending "" turns Nothing into an empty string before Trim and Split. For example,
            ' "12, 15,,20" splits into "12", " 15", "" and "20".
            For Each RigaDettaglio As String In (ChiaviDettagliRighe & "").ToString.Trim.Split(",")

                ' Skips the empty tokens left by doubled, leading or trailing commas.
                If (RigaDettaglio & "").Trim = "" Then Continue For

                ' Integer.Parse accepts surrounding spaces, so " 15" gives 15. A non-numeric token
                ' throws, which aborts the whole method through the Catch block.
                Dim ChiaveRigaDettaglio As Integer = Integer.Parse(RigaDettaglio)

                ' The lookup uses the parsed Integer, so the table must store its keys as Integer
                ' values, because a boxed key of another numeric type never equals a boxed
                ' Integer. A detail that is missing from the table, or whose quantity is zero or
                ' less, gets no request and does not join any group.
                If Not HashQuantitaRichieste.ContainsKey(ChiaveRigaDettaglio) Then Continue For
                If Not HashQuantitaRichieste(ChiaveRigaDettaglio) > 0 Then Continue For

                ' A detail that cannot be found aborts the whole batch instead of being skipped,
                ' so no partial set of requests is kept.
                Dim DettaglioOrdineCommessa As FunzioniCommessa.DettaglioRigaCommessa = FunzComm.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveRigaDettaglio)
                If DettaglioOrdineCommessa.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveRigaDettaglio)

                ' Grouping only compares each detail with the one before it. Details with products
                ' X, X, Y, X give three order rows: X holding two requests, then Y, then X holding
                ' one. The first detail that passes the filters never triggers a flush, because no
                ' product is stored yet.
                If CodiceProdottoCorrente <> DettaglioOrdineCommessa.Prodotto AndAlso _
                    CodiceProdottoCorrente <> "" Then

                    ' The flush writes one order row for the accumulated quantity and links every
                    ' request collected for that group to it.
                    If Not InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa_InserisciRigaOrdineContoLavoto(DBdataRead, _
                                                                                                                        DBdata, _
                                                                                                                        DBdataTran, _
                                                                                                                        OrdineTestata, _
                                                                                                                        CodiceProdottoCorrente, _
                                                                                                                        UnitaMisuraCorrente, _
                                                                                                                        QuantitaCorrente, _
                                                                                                                        CodiceCommessaCorrente, _
                                                                                                                        ArrayRichiestePerRigaOrdine, _
                                                                                                                        AbilitaInsAutoNoteDettagliProdotto) Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa_InserisciRigaOrdineContoLavoto")

                    ' Clears the sum and request list for the new group. Product, unit and
                    ' commessa are overwritten further down by the current detail.
                    QuantitaCorrente = 0
                    ArrayRichiestePerRigaOrdine = New ArrayList

                End If

                ' The requested quantity comes from the table, not from the detail's own Quantita,
                ' so a detail can be requested only in part.
                Dim QuantitaRichiesta As Double = HashQuantitaRichieste(ChiaveRigaDettaglio)

                ' Each detail gets its own request, inserted before its order row exists. The key
                ' is kept in RichiestaItem so the helper can link it once the group is flushed.
                Dim ChiaveRichiesta As Integer = InserisciRichiestaDaCommessa(DBdata, DBdataTran, DettaglioOrdineCommessa.Prodotto, DettaglioOrdineCommessa.UnitaMisura, QuantitaRichiesta, DettaglioOrdineCommessa.Chiave, DettaglioOrdineCommessa.CodiceCommessa, "")
                If ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiestaDaCommessa")

                ' This in-memory copy mirrors the request just inserted. The helper reads its
                ' Chiave and Quantita when it creates the link.
                Dim RichiestaItem As New FunzioniRichieste.Richiesta
                RichiestaItem.Chiave = ChiaveRichiesta
                RichiestaItem.Prodotto = DettaglioOrdineCommessa.Prodotto
                RichiestaItem.UnitaMisura = DettaglioOrdineCommessa.UnitaMisura
                RichiestaItem.Quantita = QuantitaRichiesta
                RichiestaItem.ChiaveDettaglioRigaCommessa = ChiaveRigaDettaglio
                RichiestaItem.CodiceCommessa = DettaglioOrdineCommessa.CodiceCommessa
                RichiestaItem.UtenteCreazione = Me.Login.Utente

                Dim ItemRichiestaDettaglio As New ArrayList
                ItemRichiestaDettaglio.Add(RichiestaItem)
                ItemRichiestaDettaglio.Add(DettaglioOrdineCommessa)

                ArrayRichiestePerRigaOrdine.Add(ItemRichiestaDettaglio)

                ' The group takes its unit and commessa from the last detail added, while the
                ' decision to group depends on the product alone. Consecutive details of the same
                ' product with different commesse therefore share one row under the commessa of
                ' the last one. For example, quantities 2 and 3 of the same product give
                ' QuantitaCorrente 5 and a single row of 5.
                CodiceProdottoCorrente = DettaglioOrdineCommessa.Prodotto
                UnitaMisuraCorrente = DettaglioOrdineCommessa.UnitaMisura
                QuantitaCorrente += QuantitaRichiesta
                CodiceCommessaCorrente = DettaglioOrdineCommessa.CodiceCommessa

            Next

            ' Flushes the final group. If no detail passed the filters, the product is still
            ' empty, no row is written, and only the header update below runs.
            If CodiceProdottoCorrente <> "" Then

                If Not InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa_InserisciRigaOrdineContoLavoto(DBdataRead, _
                                                                                                                     DBdata, _
                                                                                                                     DBdataTran, _
                                                                                                                     OrdineTestata, _
                                                                                                                     CodiceProdottoCorrente, _
                                                                                                                     UnitaMisuraCorrente, _
                                                                                                                     QuantitaCorrente, _
                                                                                                                     CodiceCommessaCorrente, _
                                                                                                                     ArrayRichiestePerRigaOrdine, _
                                                                                                                     AbilitaInsAutoNoteDettagliProdotto) Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa_InserisciRigaOrdineContoLavoto")

            End If

            'Aggiornamneto avanzamento e trasporto nella testata contoterzi
            If Not FunzOrdContoLav.AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(DBdata, DBdataTran, OrdineTestata.Chiave) Then Throw New Exception("er_AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro_" & OrdineTestata.Chiave)

            ' Reached only after every group has been written and the header's progress and
            ' transport data have been updated.
            Return True


        Catch ex As Exception
            ' Logs the error with the current user and returns False. Undoing the writes is left
            ' to the caller.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one subcontract order row for a group. It resolves the product, supplier,
    ''' description, warehouse, account and VAT code, inserts the row, links each collected request
    ''' to it, adds notes, and for commessa rows inserts a bill of materials. The caller passes a
    ''' Quantita equal to the sum of the request quantities in ArrayRichiestePerRigaOrdine.
    ''' </summary>
    Private Function InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroDaCommessa_InserisciRigaOrdineContoLavoto(ByRef DBdataRead As OdbcConnection, _
                                                                                                                   ByRef DBdata As OdbcConnection, _
                                                                                                                   ByRef DBdataTran As OdbcTransaction, _
                                                                                                                   ByVal Ordine As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro, _
                                                                                                                   ByVal CodiceProdotto As String, _
                                                                                                                   ByVal UnitaMisura As String, _
                                                                                                                   ByVal Quantita As Double, _
                                                                                                                   ByVal CodiceCommessa As String, _
                                                                                                                   ByVal ArrayRichiestePerRigaOrdine As ArrayList, _
                                                                                                                   ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean) As Boolean

        Try

            Dim FunzOrdCLavoro As New FunzioniOrdiniContoLavoro(Me.Login)
            Dim FunzProdotti As New FunzioniProdotti(Me.Login)
            Dim FunzComm As New FunzioniCommessa(Me.Login)
            Dim FunzPW As New FunzioniPegasoWeb(Me.Login)
            Dim FunzElementi As New FunzioniElementi(Me.Login)

            ' The product is read through DBdataRead, outside the transaction. An empty Codice
            ' means it was not found.
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(DBdataRead, CodiceProdotto, False, False)
            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)

            Dim ChiaveRigaOrdineContoLavoro As Integer = 0

            'Riga Conto lavoro

            Dim Fornitore As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBdataRead, Ordine.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' The supplier comes from the order header and is loaded without addresses. An empty
            ' Codice aborts the row.
            If Fornitore.Codice = "" Then Throw New Exception("Er_PrelevaAnagraficaElementi_" & Ordine.Fornitore)

            ' Gets the product description for the passive cycle as seen by this supplier. The
            ' function returns "er_description" when it cannot produce one.
            Dim DescrizioneProdotto As String = FunzProdotti.RecuperaDescrizioneProdotto(DBdataRead, Prodotto, Fornitore, FunzioniProdotti.TipoDesc.CicloPassivo)
            If DescrizioneProdotto = "er_description" Then Throw New Exception("er_RecuperaDescrizioneProdotto_" & Prodotto.Codice & "_" & Fornitore.Codice & "_Passivo_generica")

            Dim Magazzino As String = ""
            Dim Località As String = ""

            ' A warehouse set on the order header takes precedence. Otherwise one is derived from
            ' the product for subcontract purchase rows, and "er_recuperamaga" marks that this
            ' failed.
            If Ordine.Magazzino <> "" Then
                Magazzino = Ordine.Magazzino
            Else
                Dim FunzMag As New FunzioniMagazzino(Me.Login)
                Magazzino = FunzMag.RecuperaMagazzinoPerRigaOrdineAcqTer(Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.AcquistoTerzisti)
                If Magazzino = "er_recuperamaga" Then Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")
            End If

            Dim ContoFinanziario As String = ""
            ' Runs on the transactional connection with the purchase cause and the order's
            ' causale. The new row uses whatever ContoFinanziario holds after this call.
            If Not FunzPW.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRigaCicloAttivo.AcquistoTerzisti, "", ContoFinanziario, "", Prodotto.Codice, Magazzino, Ordine.Causale, False, False, Fornitore.Codice) Then Throw New Exception("er_CalcolaContiCont")

            'Cerco assoggettamento iva da anagrafica
            Dim Listini As New FunzioniListini(Me.Login)
            ' The VAT liability code is looked up from the supplier, the product and the order's
            ' exemption. When no code is found, AssogIva becomes an empty string and is still
            ' passed to the row.
            Dim RigaIva As FunzioniAnagrafiche.AssoggettamentoFiscale = Listini.RecuperaAssoggettamentoIva(DBdataRead, Ordine.Fornitore, CodiceProdotto, "", Ordine.EsenzioneIVA, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
            Dim AssogIva As String = (RigaIva.Codice & "").Trim

            ' The two insert calls are identical except for the Boolean argument just before
            ' AbilitaInsAutoNoteDettagliProdotto, which is False when a commessa code is present
            ' and True when it is empty. Both calls set every price and discount argument to zero,
            ' mark the price Confermato, and use today's date as an eight-digit yyyyMMdd string.
            If CodiceCommessa <> "" Then
                ChiaveRigaOrdineContoLavoro = FunzOrdCLavoro.InserisciRigaOrdineContoLavoro(DBdataRead, _
                                                                                            DBdata, _
                                                                                            DBdataTran, _
                                                                                            Ordine, _
                                                                                            "", _
                                                                                            Ordine.DataConsegnaRichiesta, _
                                                                                            Ordine.DataConsegnaConfermata, _
                                                                                            System.DateTime.Now.ToString("yyyyMMdd"), _
                                                                                            CodiceProdotto, _
                                                                                            UnitaMisura, _
                                                                                            Quantita, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            0, _
                                                                                            TelnoVan.TelnoVan.StatoConfermaPrezzo.Confermato, _
                                                                                            "", _
                                                                                            0, _
                                                                                            CodiceCommessa, _
                                                                                            False, _
                                                                                            Prodotto.VoceDiCosto, _
                                                                                            "", _
                                                                                            0, _
                                                                                            0, _
                                                                                            "", _
                                                                                            FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente, _
                                                                                            False, _
                                                                                            True, _
                                                                                            False, _
                                                                                            AbilitaInsAutoNoteDettagliProdotto, _
                                                                                            True, _
                                                                                            False, _
                                                                                            False, _
                                                                                            "", _
                                                                                            DescrizioneProdotto, _
                                                                                            TelnoVan.TelnoVan.TipoRigaCicloAttivo.AcquistoTerzisti, _
                                                                                            Magazzino, _
                                                                                            0, _
                                                                                            0, _
                                                                                            AssogIva, _
                                                                                            ContoFinanziario, _
                                                                                            True)


            Else

                ChiaveRigaOrdineContoLavoro = FunzOrdCLavoro.InserisciRigaOrdineContoLavoro(DBdataRead, _
                                                                                                        DBdata, _
                                                                                                        DBdataTran, _
                                                                                                        Ordine, _
                                                                                                        "", _
                                                                                                        Ordine.DataConsegnaRichiesta, _
                                                                                                        Ordine.DataConsegnaConfermata, _
                                                                                                        System.DateTime.Now.ToString("yyyyMMdd"), _
                                                                                                        CodiceProdotto, _
                                                                                                        UnitaMisura, _
                                                                                                        Quantita, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        TelnoVan.TelnoVan.StatoConfermaPrezzo.Confermato, _
                                                                                                        "", _
                                                                                                        0, _
                                                                                                        CodiceCommessa, _
                                                                                                        False, _
                                                                                                        Prodotto.VoceDiCosto, _
                                                                                                        "", _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        "", _
                                                                                                        FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente, _
                                                                                                        False, _
                                                                                                        True, _
                                                                                                        True, _
                                                                                                        AbilitaInsAutoNoteDettagliProdotto, _
                                                                                                        True, _
                                                                                                        False, _
                                                                                                        False, _
                                                                                                        "", _
                                                                                                        DescrizioneProdotto, _
                                                                                                        TelnoVan.TelnoVan.TipoRigaCicloAttivo.AcquistoTerzisti, _
                                                                                                        Magazzino, _
                                                                                                        0, _
                                                                                                        0, _
                                                                                                        AssogIva, ContoFinanziario, True)
            End If


            ' A key of zero or less means the row insert failed, and nothing is linked to it.
            If ChiaveRigaOrdineContoLavoro <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoro")

            ' Runs on the transactional connection, so it sees the row inserted just above.
            Dim SommaNettoRigaOrdineCL As Double = FunzOrdCLavoro.CalcolaPrezzoScontatoRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdineContoLavoro)


            ' Declared once and overwritten for each element of the list.
            Dim RichiestaItem As New FunzioniRichieste.Richiesta
            Dim DettaglioOrdine As New FunzioniCommessa.DettaglioRigaCommessa

            For Each ArrayRichiestaDettaglio As ArrayList In ArrayRichiestePerRigaOrdine

                RichiestaItem = ArrayRichiestaDettaglio(0)
                ' Each request is linked to the new row with its own quantity, so the quantities
                ' of all links on a row add up to the row's Quantita. An element whose items are
                ' in the wrong order fails on these conversions and aborts through the Catch
                ' block.
                DettaglioOrdine = ArrayRichiestaDettaglio(1)

                'Inserimento legami richiesta - riga ordine di conto lavoro
                If Not InserisciRichiesteRigheOrdiniLegami(DBdata, _
                                                           DBdataTran, _
                                                           RichiestaItem.Chiave, _
                                                           Ordine.Chiave, _
                                                           TelnoVan.TelnoVan.TipoOrdine.AcquistoTerzista, _
                                                           ChiaveRigaOrdineContoLavoro, _
                                                           RichiestaItem.Quantita, _
                                                           "", _
                                                           Ordine.DataConsegnaRichiesta, _
                                                           0, _
                                                           TelnoVan.TelnoVan.TipoDDT.Vendita, _
                                                           0, _
                                                           0, _
                                                           TelnoVan.TelnoVan.TipoFattura.Vendita, 0) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")

                ' Every request adds two notes to the same row: an Automatica1 note holding the
                ' component's full code, then an Automatica2 note with a descriptive text.
                Dim NotaRigaOrdine As String

                'Inserisce la nota che indica il lcomponente
                NotaRigaOrdine = DettaglioOrdine.CodiceCompleto
                ' A row built from several requests collects two notes per request, written in the
                ' order the requests were added.
                If Not FunzOrdCLavoro.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdineContoLavoro, Ordine.Chiave, NotaRigaOrdine, FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica1, False, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")

                'Inseriamo una nota automatica sulla riga ordine per indicare la qta richiesta che poi sara evasa'
                NotaRigaOrdine = "Richiesta di " & RichiestaItem.Quantita.ToString("N2") & " pezzi fatta da " & Me.Login.DescrizioneUtente & " il " & System.DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & DettaglioOrdine.CodiceCompleto
                ' The text formats the quantity with N2 under the current culture, and adds the
                ' user's description from Login and today's date in dd/MM/yyyy.
                If Not FunzOrdCLavoro.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdineContoLavoro, Ordine.Chiave, NotaRigaOrdine, FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica2, False, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")

            Next


            'Inserisce la distinta in commessa con i prodotti di acquisto in commessa 

            If CodiceCommessa <> "" Then

                ' A bill of materials is inserted only for rows with a commessa and only when the
                ' order type is not Manutenzione.
                If Not Ordine.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then

                    Dim MovimentiDiScarico As Boolean = False

                    ' Only Lavorazione orders ask for discharge movements. Other types that are
                    ' not Manutenzione get the bill of materials without them.
                    If Ordine.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Lavorazione Then
                        MovimentiDiScarico = True
                    End If

                    ' Passes the order's own warehouse, not the Magazzino resolved above, so an
                    ' order with no warehouse passes an empty string here.
                    If Not FunzOrdCLavoro.InserisciDistintaRigaOrdineContoLavoro(DBdataRead, _
                                                                                 DBdata, _
                                                                                 DBdataTran, _
                                                                                 Ordine.Chiave, _
                                                                                 ChiaveRigaOrdineContoLavoro, _
                                                                                 CodiceProdotto, _
                                                                                 UnitaMisura, _
                                                                                 Quantita, _
                                                                                 CodiceCommessa, _
                                                                                 Ordine.Magazzino, _
                                                                                 "", _
                                                                                 Ordine.DataConsegnaRichiesta, _
                                                                                 MovimentiDiScarico) Then Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")

                End If

            End If

            ' Success means the row, every link, both notes per request and any bill of materials
            ' were all written.
            Return True
        Catch ex As Exception

            ' Logs the error and returns False. The caller's transaction still holds any writes
            ' made before the failure, so the caller must roll back.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point for the production path. There is no quantity table here, so every
    ''' listed detail is requested in full.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniProduzioneDaCommessa(ByVal ChiaviDettagliRighe As String, _
                                                                                  ByVal ChiaveOrdine As Integer) As Boolean

        ' Same two-connection layout as the subcontract entry point: writes go through the
        ' transaction, and the second connection handles lookups.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Me.Login.DBAziendaString
            DBdataRead.Open()

            ' Turns a False result into an exception so that the Catch block rolls back.
            If Not Me.InserimentoAutomaticoRichiesteRigheOrdiniProduzioneDaCommessa(DBdataRead, DBdata, DBdataTran, ChiaviDettagliRighe, ChiaveOrdine) Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniProduzioneDaCommessa")

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()
            Return True

        Catch ex As Exception

            ' A Nothing transaction means the connection never opened, so there is nothing to
            ' undo.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally

            ' Closes only connections the Try block left in a state other than Closed.
            If CInt(DBdata.State) Then DBdata.Close()
            If CInt(DBdataRead.State) Then DBdataRead.Close()

        End Try
    End Function

    ''' <summary>
    ''' Inside the caller's transaction, creates one request and one production order row for each
    ''' detail, with no grouping. ChiaveOrdine is not used to create the rows and only appears in
    ''' the links between requests and rows.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniProduzioneDaCommessa(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaviDettagliRighe As String, ByVal ChiaveOrdine As Integer) As Boolean

        Try

            Dim FunzComm As New FunzioniCommessa(Me.Login)
            Dim FunzOrdP As New FunzioniOrdiniProduzione(Me.Login)
            Dim FunzMaga As New FunzioniMagazzino(Me.Login)

            ' The default warehouse is read once before the loop, and every production row uses
            ' its code.
            Dim MagazzinoPrincipale As FunzioniMagazzino.Magazzino = FunzMaga.RecuperaInformazioniMazzinoDefault(DBdataRead)

            ' Splits the key list exactly as the subcontract path does. Here the tokens go to the
            ' lookup as strings and are not checked against a quantity table.
            For Each RigaDettaglio As String In (ChiaviDettagliRighe & "").ToString.Trim.Split(",")

                If (RigaDettaglio & "").Trim = "" Then Continue For

                Dim DettaglioOrdineCommessa As FunzioniCommessa.DettaglioRigaCommessa = FunzComm.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, RigaDettaglio)
                If DettaglioOrdineCommessa.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa")

                ' Requests the detail's full Quantita, whatever its value.
                Dim ChiaveRichiesta As Integer = InserisciRichiestaDaCommessa(DBdata, DBdataTran, DettaglioOrdineCommessa.Prodotto, DettaglioOrdineCommessa.UnitaMisura, DettaglioOrdineCommessa.Quantita, DettaglioOrdineCommessa.Chiave, DettaglioOrdineCommessa.CodiceCommessa, "")
                If ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiestaDaCommessa")

                ' The date goes in as an integer, the eight-digit yyyyMMdd string converted with
                ' CInt. The row takes the default warehouse and the detail's commessa.
                Dim ChiaveRigaOrdineProd As Integer = FunzOrdP.InserisciRigaOrdineProduzione(DBdataRead, DBdata, DBdataTran, DettaglioOrdineCommessa.Prodotto, CInt(System.DateTime.Now.ToString("yyyyMMdd")), MagazzinoPrincipale.Codice, DettaglioOrdineCommessa.Quantita, "", "", 0, 0, 0, DettaglioOrdineCommessa.CodiceCommessa, "", FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Utente, False, True, False, True, False, 0, True)
                If ChiaveRigaOrdineProd <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")

                'Inserimento legami richiesta - riga ordine di produzione
                If Not InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ChiaveRichiesta, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.Produzione, ChiaveRigaOrdineProd, DettaglioOrdineCommessa.Quantita, "", 0, 0, TelnoVan.TelnoVan.TipoDDT.Vendita, 0, 0, TelnoVan.TelnoVan.TipoFattura.Vendita, 0) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")


                ' This variable first holds the component's full code for the Automatica1 note,
                ' then is reused for the text of the Automatica2 note.
                Dim CodProdottoComponente As String = DettaglioOrdineCommessa.CodiceCompleto

                Dim IdNotaRigaOrd As Integer = FunzOrdP.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdineProd, CodProdottoComponente, FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Automatica1, False)
                ' The note function returns the new note's id, and zero or less means failure.
                If IdNotaRigaOrd <= 0 Then Throw New Exception("er_InserisciNotaRigaOrdine")

                ' Reset so that the check below tests only the second insert's result.
                IdNotaRigaOrd = 0
                CodProdottoComponente = "Richiesta di " & DettaglioOrdineCommessa.Quantita.ToString("N2") & " pezzi fatta da " & Me.Login.DescrizioneUtente & " il " & System.DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & DettaglioOrdineCommessa.CodiceCompleto
                IdNotaRigaOrd = FunzOrdP.InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdineProd, CodProdottoComponente, FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Automatica2, False)
                If IdNotaRigaOrd <= 0 Then Throw New Exception("er_InserisciNotaRigaOrdine")


            Next

            ' Every detail now has a request, a production row, a link and two notes.
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point for in-transit purchases driven by sales demand. QuantitaTotale of
    ''' the product is spread over open sales order rows, and any surplus goes on a row with no
    ''' requests. The other parameters pass through unchanged.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaVendita(ByVal TipoElemento As String, _
                                                                                         ByVal CodiceElemento As String, _
                                                                                         ByVal Valuta As String, _
                                                                                         ByVal DataConsegnaRichiesta As Integer, _
                                                                                         ByVal Riferimenti As String, _
                                                                                         ByVal DataRiferimenti As Integer, _
                                                                                         ByVal CodiceProdotto As String, _
                                                                                         ByVal UnitaMisura As String, _
                                                                                         ByVal QuantitaTotale As Decimal, _
                                                                                         ByVal SommaLeRighiesteInUnaRigaOrdine As Boolean) As Boolean

        ' Only one connection is used, so every read and write in this path goes through the
        ' transaction.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result from the inner overload becomes an exception so that the Catch block
            ' rolls back.
            If Not Me.InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaVendita(DBdata, DBdataTran, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, Riferimenti, DataRiferimenti, CodiceProdotto, UnitaMisura, QuantitaTotale, SommaLeRighiesteInUnaRigaOrdine) Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaVendita")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' DBdataTran is Nothing only when opening the connection or starting the transaction
            ' failed.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False

        Finally
            ' Closes the connection only if the Try block left it open.
            If CInt(DBdata.State) Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inside the caller's transaction, assigns QuantitaTotale to sales order rows in the order
    ''' RecuperaRigheOrdineVendita_DaCodiceProdotto returns them, creates requests for the assigned
    ''' amounts, and sends any surplus to a separate in-transit row.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaVendita(ByRef DBdata As OdbcConnection, _
                                                                                         ByRef DBdataTran As OdbcTransaction, _
                                                                                         ByVal TipoElemento As String, _
                                                                                         ByVal CodiceElemento As String, _
                                                                                         ByVal Valuta As String, _
                                                                                         ByVal DataConsegnaRichiesta As Integer, _
                                                                                         ByVal Riferimenti As String, _
                                                                                         ByVal DataRiferimenti As Integer, _
                                                                                         ByVal CodiceProdotto As String, _
                                                                                         ByVal UnitaMisura As String, _
                                                                                         ByVal QuantitaTotale As Decimal, _
                                                                                         ByVal SommaLeRighiesteInUnaRigaOrdine As Boolean) As Boolean

        Try

            Dim FunzOrdV As New FunzioniOrdiniVendita(Me.Login)

            Dim ArrayRigheOrdiniVenditaDasoddisfare As ArrayList = FunzOrdV.RecuperaRigheOrdineVendita_DaCodiceProdotto(DBdata, DBdataTran, CodiceProdotto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, True)

            ' Counts down as each sales row takes its share.
            Dim QuantitaDaAssegnareOrdini As Decimal = QuantitaTotale

            ' Keys are sales-row Chiave values and values are Decimal quantities. Hashtable.Add
            ' throws on a duplicate key, so a row listed twice aborts the method.
            Dim HashTableOrdiniDaSoddisfareRigheOrdine_QuantitaAcquistare As New Hashtable

            For Each RigaOrdineVendita As FunzioniOrdiniVendita.RigaOrdine In ArrayRigheOrdiniVenditaDasoddisfare

                ' Once the total is used up, the loop stops and later rows are not added to the
                ' table.
                If QuantitaDaAssegnareOrdini <= 0 Then Exit For

                Dim QuantitaDaAcquistarePerRigaOrdineInTransito As Decimal = 0
                ' Outstanding demand is ordered minus prepared minus shipped. A negative result is
                ' raised to zero, so 10 - 4 - 7 gives 0, not -1.
                Dim QuantitaAncoraDaSoddisfare_CalcolatoPerRigaOrdine As Decimal = RigaOrdineVendita.Quantita - RigaOrdineVendita.QuantitaAllestimento - RigaOrdineVendita.QuantitaBollettazione
                If QuantitaAncoraDaSoddisfare_CalcolatoPerRigaOrdine < 0 Then QuantitaAncoraDaSoddisfare_CalcolatoPerRigaOrdine = 0

                ' Assigns the smaller of the remaining total and the outstanding demand. With a
                ' total of 10 and rows with 4, 0 and 8 outstanding, the assignments are 4, 0 and
                ' 6, which leaves 0.
                If QuantitaDaAssegnareOrdini > QuantitaAncoraDaSoddisfare_CalcolatoPerRigaOrdine Then QuantitaDaAcquistarePerRigaOrdineInTransito = QuantitaAncoraDaSoddisfare_CalcolatoPerRigaOrdine Else QuantitaDaAcquistarePerRigaOrdineInTransito = QuantitaDaAssegnareOrdini

                ' Rows with no outstanding demand are still added, with a quantity of zero, as
                ' long as the loop is still running.
                HashTableOrdiniDaSoddisfareRigheOrdine_QuantitaAcquistare.Add(RigaOrdineVendita.Chiave, QuantitaDaAcquistarePerRigaOrdineInTransito)

                QuantitaDaAssegnareOrdini -= QuantitaDaAcquistarePerRigaOrdineInTransito

            Next

            ' Requests are created only if at least one sales row made it into the table.
            If HashTableOrdiniDaSoddisfareRigheOrdine_QuantitaAcquistare.Count > 0 Then

                If Not Me.InserimentoAutomaticoRichiestaRigaOrdineAcquistoInTransitoDaVendita(DBdata, DBdataTran, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, Riferimenti, DataRiferimenti, CodiceProdotto, UnitaMisura, HashTableOrdiniDaSoddisfareRigheOrdine_QuantitaAcquistare, SommaLeRighiesteInUnaRigaOrdine) Then Throw New Exception("er_InserimentoAutomaticoRichiestaRigaOrdineAcquistoInTransitoDaVendita")

            End If

            ' Surplus beyond all open demand gets its own in-transit row with an empty request
            ' list. For example, a total of 10 against one row with 3 outstanding assigns 3 there
            ' and puts 7 on this row.
            If QuantitaDaAssegnareOrdini > 0 Then
                If Not Me.InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaVendita_InserisciRigaOrdineAcquistoInTransito(DBdata, DBdataTran, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, CodiceProdotto, UnitaMisura, QuantitaDaAssegnareOrdini, Riferimenti, DataRiferimenti, New ArrayList) Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaVendita_InserisciRigaOrdineAcquistoInTransito")
            End If

            ' A QuantitaTotale of zero or less creates nothing and still returns True.
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Transactional entry point for the request-creation step on its own. HashQuantitaRichieste
    ''' has the same shape the allocation loop above builds: sales-row keys mapped to quantities.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiestaRigaOrdineAcquistoInTransitoDaVendita(ByVal TipoElemento As String, _
                                                                                         ByVal CodiceElemento As String, _
                                                                                         ByVal Valuta As String, _
                                                                                         ByVal DataConsegnaRichiesta As Integer, _
                                                                                         ByVal Riferimenti As String, _
                                                                                         ByVal DataRiferimenti As Integer, _
                                                                                         ByVal CodiceProdotto As String, _
                                                                                         ByVal UnitaMisura As String, _
                                                                                         ByVal HashQuantitaRichieste As Hashtable, _
                                                                                         ByVal SommaLeRighiesteInUnaRigaOrdine As Boolean) As Boolean

        ' A single connection carries the transaction for every read and write.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result from the connection-taking overload is turned into an exception so
            ' the Catch block rolls back.
            If Not Me.InserimentoAutomaticoRichiestaRigaOrdineAcquistoInTransitoDaVendita(DBdata, DBdataTran, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, Riferimenti, DataRiferimenti, CodiceProdotto, UnitaMisura, HashQuantitaRichieste, SommaLeRighiesteInUnaRigaOrdine) Then Throw New Exception("er_InserimentoAutomaticoRichiestaRigaOrdineAcquistoInTransitoDaVendita")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception

            ' Rolls back only if the transaction was started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False

        Finally

            ' Closes the connection only when it is in a state other than Closed.
            If CInt(DBdata.State) Then DBdata.Close()

        End Try
    End Function

End Class
