' Creates, checks and removes the links between material requests and purchase or subcontract
' order rows, whether the row sits on an order or is still in transit. Insertion walks a
' comma-separated list of commessa detail keys and creates one request per detail. Each run of
' consecutive details for the same product becomes one in-transit purchase row, and every request
' in the run is linked and annotated on that row. Deleting a link reverses its progress and strips
' the notes carried over from product or element. The overloads without a connection open their
' own and delegate to the overload that takes one; every error is logged and returned as False or
' -1.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniRichieste


#Region "Funzioni di Elimina"

    ''' <summary>
    ''' Removes the single link row in dt_rich_leg that matches request, row, order and order type.
    ''' It then reverses the progress contribution and deletes the automatic notes on the row. A
    ''' nonzero ChiaveOrdine selects the confirmed-order path and zero selects the in-transit path.
    ''' Nothing is committed or rolled back here, so the caller's transaction owns all partial work
    ''' when False comes back.
    ''' </summary>
    Public Function EliminaRichiestaRigaOrdineLegame(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal VecchiaCompetenza As Double, Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean
        Try

            Dim CampiKey As New Collections.Specialized.StringCollection()
            CampiKey.Add("CHIAVERICHIESTA=" & ChiaveRichiesta)
            CampiKey.Add("CHIAVERIGAORDINE=" & ChiaveRigaOrdine)
            CampiKey.Add("CHIAVEORDINE=" & ChiaveOrdine)
            ' Order type maps to its one-letter code, with Nessuno mapping to an empty quoted
            ' literal. A value outside these four cases adds no TIPOORDINE condition, so the
            ' delete key gets wider.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Nessuno ' opzione non prevista
                    CampiKey.Add("TIPOORDINE=''")
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    CampiKey.Add("TIPOORDINE='A'")
                Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    CampiKey.Add("TIPOORDINE='C'")
                Case TelnoVan.TelnoVan.TipoOrdine.Produzione
                    CampiKey.Add("TIPOORDINE='P'")
            End Select

            ' Exactly one deleted row is accepted. Zero, when the link is already gone, or more
            ' than one, when the key matches duplicates, both raise and make the method return
            ' False.
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_rich_leg", CampiKey, True) <> 1 Then
                Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
            End If

            ' Links created by the in-transit insertion below carry ChiaveOrdine 0, so they are
            ' removed through the Else branch.
            If ChiaveOrdine <> 0 Then
                ' aggiorna il valore avanzamento
                If AggiornaQtaCommesse Then
                    ' The old competence is passed negated so the progress is lowered by what this
                    ' link had added. For example, VecchiaCompetenza 5 is sent as -5.
                    If Me.AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta(DBdata, DBdataTran, ChiaveRichiesta, -VecchiaCompetenza, TipoOrdine, ChiaveOrdine, ChiaveRigaOrdine) = False Then
                        Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta")
                    End If
                End If

                ' elimina le note che ci riporta al prodotto
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                        Dim F As New FunzioniOrdiniAcquisto(Me.Login)
                        ' Only notes whose TIPONOTA is RiportataDaProdotto or RiportataDaElemento
                        ' are deleted, so notes of any other type stay on the row.
                        Dim ArrayNote As ArrayList = F.RecuperaNoteRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If ArrayNote.Count > 0 Then
                            For Each ItemNota As FunzioniCommenti.Nota In ArrayNote
                                If ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto OrElse ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaElemento Then
                                    ' The first failed note deletion aborts the loop. Notes
                                    ' already deleted remain deleted until the caller rolls back.
                                    If F.EliminaNotaRigaOrdine(DBdata, DBdataTran, CInt(ItemNota.Chiave), False) = False Then
                                        Throw New Exception("er_EliminaNotaRigaOrdine")
                                    End If
                                End If
                            Next
                        End If
                    ' Same note cleanup as the purchase case, using the subcontract order helper.
                    ' For Produzione or Nessuno, no notes are touched.
                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                        Dim F As New FunzioniOrdiniContoLavoro(Me.Login)
                        Dim ArrayNote As ArrayList = F.RecuperaNoteRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If ArrayNote.Count > 0 Then
                            For Each ItemNota As FunzioniCommenti.Nota In ArrayNote
                                If ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto OrElse ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaElemento Then
                                    If F.EliminaNotaRigaOrdine(DBdata, DBdataTran, CInt(ItemNota.Chiave), False) = False Then
                                        Throw New Exception("er_EliminaNotaRigaOrdine")
                                    End If
                                End If
                            Next
                        End If
                End Select

            Else

                ' aggiorna il valore avanzamento
                If AggiornaQtaCommesse Then
                    ' The in-transit progress update is keyed by request and row instead of by
                    ' order, and again receives the negated old competence.
                    If Me.AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta(DBdata, DBdataTran, ChiaveRichiesta, ChiaveRigaOrdine, -VecchiaCompetenza, TipoOrdine) = False Then
                        Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta")
                    End If
                End If

                ' elimina le note che ci riporta al prodotto
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                        Dim F As New FunzioniOrdiniAcquisto(Me.Login)
                        ' In-transit rows keep their notes apart from ordered rows, so they are
                        ' read with PrelevaNoteRigaInTransito and removed with
                        ' EliminaNotaRigaInTransito.
                        Dim ArrayNote As ArrayList = F.PrelevaNoteRigaInTransito(DBdata, DBdataTran, ChiaveRigaOrdine, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If ArrayNote.Count > 0 Then
                            For Each ItemNota As FunzioniCommenti.Nota In ArrayNote
                                If ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto OrElse ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaElemento Then
                                    If F.EliminaNotaRigaInTransito(DBdata, DBdataTran, CInt(ItemNota.Chiave)) = False Then
                                        Throw New Exception("er_EliminaNotaRigaInTransito")
                                    End If
                                End If
                            Next
                        End If
                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                        Dim F As New FunzioniOrdiniContoLavoro(Me.Login)
                        Dim ArrayNote As ArrayList = F.PrelevaNoteRigaInTransito(DBdata, DBdataTran, ChiaveRigaOrdine, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If ArrayNote.Count > 0 Then
                            For Each ItemNota As FunzioniCommenti.Nota In ArrayNote
                                If ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto OrElse ItemNota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaElemento Then
                                    If F.EliminaNotaRigaInTransito(DBdata, DBdataTran, CInt(ItemNota.Chiave)) = False Then
                                        Throw New Exception("er_EliminaNotaRigaInTransito")
                                    End If
                                End If
                            Next
                        End If
                End Select

            End If

            Return True
        Catch ex As Exception
            ' The failure is logged under the current user and swallowed. The boolean result is
            ' the only signal the caller gets to roll back.
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Funzioni di Inserimento"

    ''' <summary>
    ''' Runs the coverage check on its own connection without a transaction, since it only reads. It
    ''' returns the key of the first fully covered detail, 0 when none is covered, and -1 on any
    ''' error.
    ''' </summary>
    Public Function ControllaInserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa(ByVal ChiaviDettagliRighe As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim Chiave As Integer = Me.ControllaInserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa(DBdata, ChiaviDettagliRighe)

            DBdata.Close()

            Return Chiave

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        Finally
            ' Closes the connection on the error path, for example when the inner call throws
            ' after Open has succeeded.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function ControllaInserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaviDettagliRighe As String) As Integer
        Try

            Dim F As New FunzioniCommessa(Me.Login)
            ' Concatenating with "" turns Nothing into an empty string, and empty entries are
            ' skipped. For example, "12,,15," checks only 12 and 15.
            Dim Prodotti() As String = (ChiaviDettagliRighe & "").ToString.Trim.Split(",")
            For Each Prodotto As String In Prodotti
                If (Prodotto & "").Trim = "" Then Continue For
                ' A non-numeric entry makes CInt throw, which ends the whole check with -1.
                Dim DettaglioRiga As FunzioniCommessa.DettaglioRigaCommessa = F.RecuperaDettaglioRigaCommessa(DBdata, CInt(Prodotto))
                If DettaglioRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa")
                ' A detail counts as covered when its quantity is no more than the sum of the
                ' commessa, purchase, subcontract, in-transit and processing quantities. For
                ' example, Quantita 10 against 4 in commessa and 3 in each purchase column gives a
                ' sum of 10, and since 10 <= 10 the key is returned at once.
                If DettaglioRiga.Quantita <= DettaglioRiga.QuantitaInCommessa + DettaglioRiga.QuantitaInOrdineAcquisto + DettaglioRiga.QuantitaInOrdineAcquistoInTransito + DettaglioRiga.QuantitaInOrdineContoLavoro + DettaglioRiga.QuantitaInOrdineContoLavoroInTransito + DettaglioRiga.QuantitaInLavorazione Then Return CInt(Prodotto)
            Next

            ' Reaching here means every listed detail still has quantity left to supply.
            Return 0

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wraps the whole batch in one transaction and commits only when the inner overload returns
    ''' True. Any failure rolls everything back, so no request, row or link from the batch survives
    ''' a partial run.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa(ByVal ChiaviDettagliRighe As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal HashQuantitaRichieste As Hashtable) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Me.InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa(DBdata, DBdataTran, ChiaviDettagliRighe, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, Riferimenti, DataRiferimenti, HashQuantitaRichieste) = False Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                ' The transaction is Nothing when Open or BeginTransaction failed, so rollback is
                ' attempted only when one exists.
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Groups details by product only while they arrive consecutively. Keys for products A, A, B
    ''' give two rows: A with the sum of both quantities, then B. The order A, B, A gives three
    ''' rows. A group is flushed when the product changes, and the last group after the loop.
    ''' Returns True with nothing written when no detail has a positive quantity.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaviDettagliRighe As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal HashQuantitaRichieste As Hashtable) As Boolean
        Try

            Dim F As New FunzioniCommessa(Me.Login)
            Dim ProdottoStampa As String = ""
            Dim UnitaMisuraStampa As String = ""
            Dim QtaStampa As Double = 0
            Dim CodiceCommessaStampa As String = ""
            Dim ArrayRichiestePerRigaOrdine As New ArrayList

            Dim ElencoProdotti() As String = (ChiaviDettagliRighe & "").ToString.Trim.Split(",")
            For Each Prodotto As String In ElencoProdotti
                If (Prodotto & "").Trim = "" Then Continue For
                ' Integer.Parse throws on a non-numeric entry, which makes the method return
                ' False.
                Dim ChiaveDettaglio As Integer = Integer.Parse(Prodotto) ' chiave del dettaglio della commessa
                ' The hashtable must be keyed by Integer values, because a String key "12" never
                ' equals the boxed Integer 12. Details that are missing or whose quantity is not
                ' greater than zero are skipped without creating a request.
                If Not HashQuantitaRichieste.ContainsKey(ChiaveDettaglio) OrElse Not (HashQuantitaRichieste(ChiaveDettaglio) > 0) Then Continue For
                Dim DettaglioRiga As FunzioniCommessa.DettaglioRigaCommessa = F.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveDettaglio)
                If DettaglioRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa")

                ' inserisce la richiesta sul sistema
                If ProdottoStampa <> DettaglioRiga.Prodotto AndAlso ProdottoStampa <> "" Then
                    ' inserisce la riga dell'ordine
                    If Me.InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa_InserisciRigaOrdineAcquistoInTransito(DBdata, DBdataTran, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, ProdottoStampa, UnitaMisuraStampa, QtaStampa, Riferimenti, DataRiferimenti, CodiceCommessaStampa, ArrayRichiestePerRigaOrdine) = False Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa_InserisciRigaOrdineAcquistoInTransito")
                    ' After flushing the previous group, the running quantity and request list
                    ' start over. The product, unit and commessa trackers are overwritten just
                    ' below.
                    QtaStampa = 0
                    ArrayRichiestePerRigaOrdine = New ArrayList
                End If

                Dim Quantita As Double = HashQuantitaRichieste.Item(ChiaveDettaglio)
                ' Every accepted detail becomes its own request carrying the quantity asked for,
                ' even when several requests later share one order row.
                Dim ChiaveRichiesta As Integer = Me.InserisciRichiestaDaCommessa(DBdata, DBdataTran, DettaglioRiga.Prodotto, DettaglioRiga.UnitaMisura, Quantita, DettaglioRiga.Chiave, DettaglioRiga.CodiceCommessa, "")
                If ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiestaDaCommessa")

                ' memorizza le informazioni della richiesta
                Dim DatiRichiesta As New Richiesta
                DatiRichiesta.Chiave = ChiaveRichiesta
                DatiRichiesta.Prodotto = DettaglioRiga.Prodotto
                DatiRichiesta.UnitaMisura = DettaglioRiga.UnitaMisura
                DatiRichiesta.Quantita = Quantita
                DatiRichiesta.ChiaveDettaglioRigaCommessa = ChiaveDettaglio
                DatiRichiesta.CodiceCommessa = DettaglioRiga.CodiceCommessa
                DatiRichiesta.UtenteCreazione = Me.Login.Utente

                ' Each work item is a two-element list: index 0 holds the Richiesta and index 1
                ' the commessa detail. The row-insert helper reads them back by those positions.
                Dim TS As New ArrayList
                TS.Add(DatiRichiesta)
                TS.Add(DettaglioRiga)
                ArrayRichiestePerRigaOrdine.Add(TS)

                ' aggiona le variabili per la gestione della riga ordine
                ProdottoStampa = DettaglioRiga.Prodotto
                ' Unit of measure and commessa code are overwritten on every detail, so a grouped
                ' row takes them from the last detail of its run.
                UnitaMisuraStampa = DettaglioRiga.UnitaMisura
                QtaStampa = QtaStampa + Quantita
                CodiceCommessaStampa = DettaglioRiga.CodiceCommessa
            Next

            ' controlla per l'ultima riga ordine da includere
            If ProdottoStampa <> "" Then
                ' inserisce la riga dell'ordine
                If Me.InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa_InserisciRigaOrdineAcquistoInTransito(DBdata, DBdataTran, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, ProdottoStampa, UnitaMisuraStampa, QtaStampa, Riferimenti, DataRiferimenti, CodiceCommessaStampa, ArrayRichiestePerRigaOrdine) = False Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa_InserisciRigaOrdineAcquistoInTransito")
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one in-transit purchase row for the group's total quantity from product, supplier
    ''' element, description, warehouse, purchase causal and accounts. It then links every request
    ''' of the group to that row and adds two notes per request. The order matters, because the
    ''' warehouse and causal feed the account calculation and the price-band lookup.
    ''' </summary>
    Private Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoInTransitoDaCommessa_InserisciRigaOrdineAcquistoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal CodiceProdotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceCommessa As String, ByVal ArrayRichiestePerRigaOrdine As ArrayList) As Boolean
        Try

            Dim F As New FunzioniOrdiniAcquisto(Me.Login)
            Dim Listini As New FunzioniListini(Me.Login)
            Dim Prodotto As New FunzioniProdotti(Me.Login)
            Dim Commessa As New FunzioniCommessa(Me.Login)
            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim Anagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim Elementi As New FunzioniElementi(Me.Login)
            Dim Magazzino As New FunzioniMagazzino(Me.Login)

            Dim LineaAcquisto As String = ""
            ' The purchase line comes from the company parameter LINEAACQUISTODEFAULT when it is
            ' present and not blank, and is otherwise left empty. It is used both on the row and
            ' on each link.
            If Me.Login.ParametriAziendali.ContainsKey("LINEAACQUISTODEFAULT") AndAlso (Me.Login.ParametriAziendali("LINEAACQUISTODEFAULT") & "").trim <> "" Then LineaAcquisto = Me.Login.ParametriAziendali("LINEAACQUISTODEFAULT")

            ' legge il prodotto
            Dim DatiProdotto As FunzioniProdotti.Prodotto = Prodotto.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' A blank product code is the sign that the product could not be read.
            If (DatiProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            ' legge l'elemento
            Dim DatiElemento As FunzioniElementi.AnagraficaElementi = Elementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' The element is read without addresses and with every optional flag off, only to
            ' obtain its code, country and description data.
            If DatiElemento.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ' calcola le informazioni dell'ordine
            Dim DescrizioneProdotto As String = Prodotto.RecuperaDescrizioneProdotto(DBdata, DBdataTran, DatiProdotto, DatiElemento, FunzioniProdotti.TipoDesc.CicloPassivo)
            ' The error text carries product and element codes so the missing passive-cycle
            ' description can be traced in the log.
            If DescrizioneProdotto = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & DatiProdotto.Codice & "_" & DatiElemento.Codice & "_Passivo_generica")

            Dim MagazzinoPerRiga As String = Magazzino.RecuperaMagazzinoPerRigaOrdineAcqTer(DatiProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Materiale)
            ' "er_recuperamaga" is the failure sentinel returned by the warehouse lookup.
            If MagazzinoPerRiga = "er_recuperamaga" Then Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")

            Dim CausaleAcquisto As String = Anagrafiche.RecuperaCausaleAcquistoDefault(DBdata, DBdataTran, DatiElemento.Nazione, TelnoVan.TelnoVan.TipoOrdine.Acquisto, FunzioniAnagrafiche.UtilizzaCespite.NonImpostato, Nothing)
            ' The default purchase causal depends on the element's country, and a blank result
            ' aborts with that country in the message.
            If (CausaleAcquisto & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquistoDefault_" & DatiElemento.Nazione)

            ' calcola i conti
            Dim ContoBusinessLine As String = ""
            ' ContoBusinessLine is passed to the account calculation, and the value it holds
            ' afterwards goes into the row insertion.
            If PegasoWeb.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Materiale, "", ContoBusinessLine, "", DatiProdotto.Codice, MagazzinoPerRiga, CausaleAcquisto, False, False, DatiElemento.Codice) = False Then Throw New Exception("er_CalcolaContiCont")

            ' inserisce la riga ordine
            Dim ChiaveRigaOrdine As Integer = 0
            ' The price band is looked up for today's date as a yyyyMMdd integer and for the
            ' group's total quantity as Decimal. Grouping several requests therefore can select a
            ' different quantity band than each request alone.
            Dim Scaglione As FunzioniListini.Scaglione = Listini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, CodiceProdotto, Integer.Parse(Date.Now.ToString("yyyyMMdd")), CDec(Quantita), Valuta, TipoElemento, TelnoVan.TelnoVan.TipoOrdine.Acquisto, CodiceElemento, "", False, MagazzinoPerRiga, "", 0)
            Dim AssoggettamentoIvaProdotto As FunzioniAnagrafiche.AssoggettamentoFiscale = Listini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, CodiceElemento, CodiceProdotto, "", 0, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
            ' The VAT code is trimmed, with Nothing becoming an empty string.
            Dim CodiceAssoggettamentoIvaProdotto As String = (AssoggettamentoIvaProdotto.Codice & "").Trim

            ' With a band, price and discounts come from it and the state is DaConfermare. Without
            ' one, price and discounts are zero and the state is SenzaPrezzo.
            If Scaglione.Chiave > 0 Then
                ' non prelevo lo sconto standard di prodotto
                ChiaveRigaOrdine = F.InserisciRigaOrdineAcquistoInTransito(DBdata, DBdataTran, CodiceElemento, DataConsegnaRichiesta, 0, CodiceProdotto, UnitaMisura, CDec(Quantita), Scaglione.PrezzoUnitario, Scaglione.Sconto1, Scaglione.Sconto2, Scaglione.Sconto3, Scaglione.ScontoCateProd1, Scaglione.ScontoCateProd2, Scaglione.ScontoCateProd3, Scaglione.ScontoIncondizionato1, Scaglione.ScontoIncondizionato2, Scaglione.ScontoIncondizionato3, StatoConfermaPrezzo.DaConfermare, Valuta, Riferimenti, DataRiferimenti, CodiceCommessa, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, DatiProdotto.VoceDiCosto, 0, LineaAcquisto, "", FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente, False, True, True, True, True, DescrizioneProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Materiale, MagazzinoPerRiga, CodiceAssoggettamentoIvaProdotto, ContoBusinessLine, 0)
                ' A non-positive row key means the insertion failed, and the requests already
                ' created are left unlinked until the caller rolls back.
                If ChiaveRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquistoInTransito")
            Else
                ChiaveRigaOrdine = F.InserisciRigaOrdineAcquistoInTransito(DBdata, DBdataTran, CodiceElemento, DataConsegnaRichiesta, 0, CodiceProdotto, UnitaMisura, CDec(Quantita), CDec(0), CDec(0), CDec(0), CDec(0), CDec(0), CDec(0), CDec(0), CDec(0), CDec(0), CDec(0), StatoConfermaPrezzo.SenzaPrezzo, Valuta, Riferimenti, DataRiferimenti, CodiceCommessa, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, DatiProdotto.VoceDiCosto, 0, LineaAcquisto, "", FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente, False, True, True, True, True, DescrizioneProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Materiale, MagazzinoPerRiga, CodiceAssoggettamentoIvaProdotto, ContoBusinessLine, 0)
                If ChiaveRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquistoInTransito")
            End If

            ' colleghiamo le richieste con la nuova riga dell'ordine d'acquisto
            For Each ItemLavoro As ArrayList In ArrayRichiestePerRigaOrdine
                ' Unpacks the pair stored by the caller: the request first, then the commessa
                ' detail.
                Dim DatiRichiesta As Richiesta = CType(ItemLavoro(0), Richiesta)
                Dim DatiRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = CType(ItemLavoro(1), FunzioniCommessa.DettaglioRigaCommessa)

                ' collega la richiesta all'ordine
                Dim RichiesteOrdine As New FunzioniRichieste(Me.Login)
                ' Each link records the request's own quantity, not the group total. Order key 0
                ' marks it as an in-transit link, the form EliminaRichiestaRigaOrdineLegame
                ' removes through its ChiaveOrdine = 0 branch.
                If RichiesteOrdine.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, DatiRichiesta.Chiave, 0, TelnoVan.TelnoVan.TipoOrdine.Acquisto, ChiaveRigaOrdine, DatiRichiesta.Quantita, LineaAcquisto, DataConsegnaRichiesta, 0, TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, TelnoVan.TelnoVan.TipoFattura.Nessuno, 0) = False Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")

                ' inserisce la nota sulla riga dell'ordine
                Dim DescrizioneNota As String = DatiRigaCommessa.CodiceCompleto
                ' The first automatic note holds the component's full code. With the second note
                ' below, a row grouping three requests ends up with six automatic notes.
                If F.InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaOrdine, DescrizioneNota, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1, False) = False Then Throw New Exception("er_InserisciNotaRigaInTransito")

                ' N2 and the date follow the current culture's formatting. For example, a quantity
                ' of 2.5 prints with two decimals and the culture's decimal separator.
                DescrizioneNota = "Richiesta di " & DatiRichiesta.Quantita.ToString("N2") & " pezzi fatta da " & Me.Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy") & " per il componente " & DatiRigaCommessa.CodiceCompleto
                If F.InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaOrdine, DescrizioneNota, FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2, False) = False Then Throw New Exception("er_InserisciNotaRigaInTransito")

            Next

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection and transaction handling as the purchase wrapper above, delegating to the
    ''' connection-taking subcontract overload of the same name and rolling back on any failure.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa(ByVal ChiaviDettagliRighe As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal HashQuantitaRichieste As Hashtable) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Me.InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa(DBdata, DBdataTran, ChiaviDettagliRighe, TipoElemento, CodiceElemento, Valuta, DataConsegnaRichiesta, Riferimenti, DataRiferimenti, HashQuantitaRichieste) = False Then Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa")

            ' The commit happens only after the inner overload has returned True, so a False
            ' result never reaches it.
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
