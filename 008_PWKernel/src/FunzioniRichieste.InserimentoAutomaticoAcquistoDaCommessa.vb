' Turns a comma-separated list of job-order detail keys and a table of requested quantities into
' requests, and then into order rows. The rows are either contract-work rows in transit or rows of
' an existing purchase order. Each public method walks the keys in order and inserts one request
' per key at once, buffering the request with its detail. Whenever the product code changes, and
' once more at the end, it hands the buffer and the summed quantity to a private helper, which
' inserts one order row, links every buffered request to it and writes two notes per request. All
' work shares the caller's connection and transaction, except the purchase entry point that takes
' no connection, which opens its own and commits or rolls back. Every failure is raised as an
' exception with an "er_" message, logged and turned into a False return, so rollback is up to
' whoever owns the transaction.
Imports System.data.odbc
Imports Microsoft.VisualBasic


Partial Public Class FunzioniRichieste

#Region "Funzioni private"
    ''' <summary>
    ''' Builds contract-work rows in transit for supplier CodiceElemento from the job-order details
    ''' listed in ChiaviDettagliRighe, with no order header. HashQuantitaRichieste maps each detail
    ''' key, as an Integer, to the quantity requested. Grouping works on adjacent keys only: keys 12
    ''' (product A, qty 2), 15 (A, 3) and 20 (B, 1) give a row for A with 5 and a row for B with 1,
    ''' but 12 (A), 20 (B), 15 (A) give three rows. Runs inside the caller's transaction and never
    ''' commits or rolls it back.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa( _
                    ByRef DBdata As OdbcConnection, _
                    ByRef DBdataTran As OdbcTransaction, _
                   ChiaviDettagliRighe As String, _
                   TipoElemento As String, _
                   CodiceElemento As String, _
                   Valuta As String, _
                   DataConsegnaRichiesta As Integer, _
                   Riferimenti As String, _
                   DataRiferimenti As Integer, _
                   HashQuantitaRichieste As Hashtable) As Boolean
        Try
            Dim FunzioniCommessa As New FunzioniCommessa(Login)
            ' State of the group being built: the product, unit and job order of the last detail
            ' added, and the running total of quantities. An empty CodiceProdotto means no group
            ' is open yet.
            Dim CodiceProdotto As String = ""
            Dim UnitaMisura As String = ""
            Dim Quantita As Double = 0
            Dim CodiceCommessa As String = ""

            ' Buffer of the current group. Each entry is a two-item ArrayList with the Richiesta
            ' at index 0 and its DettaglioRigaCommessa at index 1, which is the layout the helper
            ' reads back.
            Dim ArrayIntestatServizio As New ArrayList

            ' A Nothing list is treated as empty. Splitting "12, 15,,20" yields "12", " 15", ""
            ' and "20": the blank piece is skipped below, and Integer.Parse accepts the spaces
            ' around " 15". A non-numeric piece makes Integer.Parse throw, which ends the whole
            ' call with False.
            For Each ChiaveDettaglio In If(ChiaviDettagliRighe, "").ToString.Trim.Split(",")
                If If(ChiaveDettaglio, "").Trim <> "" Then
                    Dim _ChiaveDettaglio As Integer = Integer.Parse(ChiaveDettaglio)
                    ' Keys missing from the table, or with a quantity of zero or less, are skipped
                    ' silently. The lookup uses the Integer key, so a table keyed by strings
                    ' matches nothing.
                    If HashQuantitaRichieste.ContainsKey(_ChiaveDettaglio) AndAlso HashQuantitaRichieste(_ChiaveDettaglio) > 0 Then
                        Dim DettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, _ChiaveDettaglio)
                        ' A non-positive key on the returned detail is how a missing job-order
                        ' detail is recognised.
                        If DettaglioRigaCommessa.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaDettaglioRigaCommessa")
                        End If

                        ' The product differs from the open group, so that group is flushed as one
                        ' row before this detail starts a new one. On the first detail
                        ' CodiceProdotto is empty and nothing is flushed.
                        If CodiceProdotto <> DettaglioRigaCommessa.Prodotto AndAlso CodiceProdotto <> "" Then
                            If Not InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa_InserisciRigaOrdineContoLavotoInTransito( _
                                    DBdata, _
                                    DBdataTran, _
                                    TipoElemento, _
                                    CodiceElemento, _
                                    Valuta, _
                                    DataConsegnaRichiesta, _
                                   CodiceProdotto, _
                                   UnitaMisura, _
                                   Quantita, _
                                   Riferimenti, _
                                   DataRiferimenti, _
                                   CodiceCommessa, _
                                   ArrayIntestatServizio) Then
                                Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa_InserisciRigaOrdineContoLavotoInTransito")
                            End If
                            ' Only the quantity and the buffer need resetting, because product,
                            ' unit and job order are overwritten a few lines below. A fresh
                            ' ArrayList is created rather than cleared, so the list just handed to
                            ' the helper is left as it was.
                            Quantita = 0
                            ArrayIntestatServizio = New ArrayList
                        End If

                        Dim _quantita As Double = HashQuantitaRichieste(_ChiaveDettaglio)

                        ' The request is stored before any order row exists; the helper links it
                        ' to the row later. If a later flush fails, these requests stay in the
                        ' transaction until the caller rolls back.
                        Dim ChiaveRichiesta As Integer = InserisciRichiestaDaCommessa( _
                             DBdata, _
                            DBdataTran, _
                            DettaglioRigaCommessa.Prodotto, _
                            DettaglioRigaCommessa.UnitaMisura, _
                            _quantita, _
                            DettaglioRigaCommessa.Chiave, _
                            DettaglioRigaCommessa.CodiceCommessa, _
                            "")


                        ' A non-positive key means the request was not stored.
                        If ChiaveRichiesta <= 0 Then
                            Throw New Exception("er_InserisciRichiestaDaCommessa")
                        End If

                        Dim Richiesta As Richiesta
                        Richiesta = New Richiesta()
                        Richiesta.Chiave = ChiaveRichiesta
                        Richiesta.Prodotto = DettaglioRigaCommessa.Prodotto
                        Richiesta.UnitaMisura = DettaglioRigaCommessa.UnitaMisura
                        Richiesta.Quantita = _quantita
                        Richiesta.ChiaveDettaglioRigaCommessa = _ChiaveDettaglio
                        Richiesta.CodiceCommessa = DettaglioRigaCommessa.CodiceCommessa
                        Richiesta.UtenteCreazione = Login.Utente

                        Dim intestatServizio As New ArrayList
                        intestatServizio.Add(Richiesta)
                        intestatServizio.Add(DettaglioRigaCommessa)


                        ArrayIntestatServizio.Add(intestatServizio)

                        ' The group takes its unit and job order from its last detail. Details of
                        ' one product from different job orders therefore merge into a row
                        ' carrying only the last job-order code, while each request keeps its own.
                        CodiceProdotto = DettaglioRigaCommessa.Prodotto
                        UnitaMisura = DettaglioRigaCommessa.UnitaMisura
                        Quantita = Quantita + _quantita
                        CodiceCommessa = DettaglioRigaCommessa.CodiceCommessa

                    End If
                End If
            Next

            ' Flushes the last open group. When no key is usable nothing is inserted, and the
            ' method still returns True.
            If CodiceProdotto <> "" Then

                If Not InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa_InserisciRigaOrdineContoLavotoInTransito( _
                                   DBdata, _
                                   DBdataTran, _
                                   TipoElemento, _
                                   CodiceElemento, _
                                   Valuta, _
                                   DataConsegnaRichiesta, _
                                  CodiceProdotto, _
                                  UnitaMisura, _
                                  Quantita, _
                                  Riferimenti, _
                                   DataRiferimenti, _
                                  CodiceCommessa, _
                                  ArrayIntestatServizio) Then
                    Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa_InserisciRigaOrdineContoLavotoInTransito")


                End If
            End If

            Return True
        Catch ex As Exception
            ' Errors from this method and from the helper end here. The transaction is left open,
            ' so the caller must roll it back when False comes back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts a single contract-work row in transit for the summed Quantita of one product, then
    ''' links each buffered request to it. Supporting data is gathered and checked before anything
    ''' is written: product, supplier, supplier-specific description, warehouse, VAT code, default
    ''' purchase causal and debit account. The row carries zero prices and discounts with a
    ''' confirmed price state.
    ''' </summary>
    Private Function InserimentoAutomaticoRichiesteRigheOrdiniContoLavoroInTransitoDaCommessa_InserisciRigaOrdineContoLavotoInTransito( _
                   ByRef DBdata As OdbcConnection, _
                   ByRef DBdataTran As OdbcTransaction, _
                  TipoElemento As String, _
                  CodiceElemento As String, _
                  Valuta As String, _
                  DataConsegnaRichiesta As Integer, _
                  CodiceProdotto As String, _
                  UnitaMisura As String, _
                  Quantita As Double, _
                  Riferimenti As String, _
                  DataRiferimenti As Integer, _
                   CodiceCommessa As String, _
                   ArrayRichiestePerRigaOrdine As ArrayList) As Boolean
        Try
            Dim FunzioniOC As New FunzioniOrdiniContoLavoro(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniCommessa As New FunzioniCommessa(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim FunzioniListini As New FunzioniListini(Login)

            'recupero dati x riga d'ordine contolavoro in transito
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto( _
                                       DBdata, _
                                       DBdataTran, _
                                      CodiceProdotto, _
                                      False, _
                                      False)
            ' A blank product code on the result signals that the product was not found.
            If If(Prodotto.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            Dim AnagraficaFornitore As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If AnagraficaFornitore _
                .Codice = "" Then
                Throw New Exception("Er_PrelevaAnagraficaElementi_" & CodiceElemento)
            End If

            Dim DescrizioneProdotto As String = FunzioniProdotti.RecuperaDescrizioneProdotto(DBdata, DBdataTran, Prodotto, AnagraficaFornitore, FunzioniProdotti.TipoDesc.CicloPassivo)
            ' RecuperaDescrizioneProdotto and RecuperaMagazzinoPerRigaOrdineAcqTer report failure
            ' through the sentinel strings compared here, not through an exception.
            If DescrizioneProdotto = "er_description" Then
                Throw New Exception("er_RecuperaDescrizioneProdotto_" & Prodotto.Codice & "_" & AnagraficaFornitore.Codice & "CicloPAssivo_Generica")
            End If


            ' On this path the warehouse comes from the product alone, since there is no order
            ' header to take it from.
            Dim MagazzinoRigaDDT As String = FunzioniMagazzino.RecuperaMagazzinoPerRigaOrdineAcqTer(Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto)
            If MagazzinoRigaDDT = "er_recuperamaga" Then
                Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")
            End If
            ' The VAT code is not checked: a Nothing code becomes an empty string and is passed on
            ' as is.
            Dim CodIVA As String = If(FunzioniListini.RecuperaAssoggettamentoIva( _
                                              DBdata, _
                                              DBdataTran, _
                                              CodiceElemento, _
                                              CodiceProdotto, _
                                              "", _
                                              0, _
                                              False, _
                                              FunzioniAnagrafiche.TipoCausale.Acquisto) _
                                              .Codice, "").Trim

            ' The default causal is chosen from the supplier's nation for contract-work orders,
            ' and the account calculation that follows needs it.
            Dim CausaleRigaDDT As String = FunzioniAnagrafiche.RecuperaCausaleAcquistoDefault(DBdata, DBdataTran, AnagraficaFornitore.Nazione, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, FunzioniAnagrafiche.UtilizzaCespite.NonImpostato, Nothing)
            If If(CausaleRigaDDT, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquistoDefault_" & AnagraficaFornitore.Nazione)
            End If

            ' Starts empty and goes to CalcolaContiCont together with product, warehouse and
            ' causal. It is then given to the row insert as the debit account.
            Dim ContoDareProdotto As String = ""
            If Not FunzioniPW.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, "", ContoDareProdotto, "", Prodotto.Codice, MagazzinoRigaDDT, CausaleRigaDDT, False, False, AnagraficaFornitore.Codice) Then
                Throw New Exception("er_CalcolaContiCont")
            End If

            ' The product's default external-production supply for this supplier provides only the
            ' production line of the row; a Nothing line becomes an empty string.
            Dim ApprovvigionamentoDefault As FunzioniProdotti.ApprovigionamentoProdotto = _
                FunzioniProdotti.RecuperaApprovigionamentoProdotto( _
                    DBdata, _
                    DBdataTran, _
                    Prodotto.Codice, _
                    FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, _
                    CodiceElemento)
            Dim ChiaveRigaOrdineContoLavorpInTransito As Integer
            ChiaveRigaOrdineContoLavorpInTransito = FunzioniOC.InserisciRigaOrdineContoLavoroInTransito( _
                DBdata, _
                DBdataTran, _
                CodiceElemento, _
                DataConsegnaRichiesta, _
                0, _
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
                Valuta, _
                Riferimenti, _
                DataRiferimenti, _
                CodiceCommessa, _
                False, _
                Prodotto.VoceDiCosto, 0, If(ApprovvigionamentoDefault.LineaProduzione, "").Trim, 0, 0, "", _
                FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente, False, True, True, True, _
                "", DescrizioneProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, MagazzinoRigaDDT, "", 0, CodIVA, ContoDareProdotto)
            ' A non-positive key means the row was not created.
            If ChiaveRigaOrdineContoLavorpInTransito <= 0 Then
                Throw New Exception("er_InserisciRigaOrdineContoLavoroInTransito")
            End If
            Dim Richiesta As Richiesta
            Richiesta = New Richiesta
            Dim DettaglioRigaCommessa As New FunzioniCommessa.DettaglioRigaCommessa
            ' Each request is linked with its own quantity rather than the group total, so the
            ' linked quantities add up to the row's Quantita. The order key is 0 because this
            ' contract-work row has no header.
            For Each ElementoRichieste As ArrayList In ArrayRichiestePerRigaOrdine
                Richiesta = ElementoRichieste(0)
                DettaglioRigaCommessa = ElementoRichieste(1)

                If Not InserisciRichiesteRigheOrdiniLegami( _
                       DBdata, _
                       DBdataTran, _
                       Richiesta.Chiave, _
                       0, _
                       TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, _
                       ChiaveRigaOrdineContoLavorpInTransito, _
                       Richiesta.Quantita, _
                       "", _
                       DataConsegnaRichiesta, _
                       0, _
                       TelnoVan.TelnoVan.TipoDDT.Carico, _
                       0, _
                       0, _
                       TelnoVan.TelnoVan.TipoFattura.Carico, _
                       0) Then
                    Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                End If

                ' Every request adds two notes to the same row: first the detail's full code, then
                ' a sentence with the quantity, the user and today's date. N2 and the date pattern
                ' follow the current culture, so 3 prints as 3.00 or 3,00 and the slashes become
                ' the local date separator.
                Dim Nota As String = DettaglioRigaCommessa.CodiceCompleto

                FunzioniOC.InserisciNotaRigaInTransito(DBdata, _
                                       DBdataTran, _
                                       ChiaveRigaOrdineContoLavorpInTransito, _
                                       Nota, _
                                       FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica1, _
                                       False)
                Nota = "Richiesta di " & Richiesta.Quantita.ToString("N2") & _
                                                  " pezzi fatta da " & _
                                                  Login.DescrizioneUtente & _
                                                  " il " & _
                                              Date.Now.ToString("dd/MM/yyyy") & _
                                              " per il componente " & _
                                                   DettaglioRigaCommessa.CodiceCompleto
                FunzioniOC.InserisciNotaRigaInTransito(DBdata, _
                 DBdataTran, _
                 ChiaveRigaOrdineContoLavorpInTransito, _
                 Nota, _
                FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica2, _
                 False)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entry point that owns its transaction. It opens a connection on the company database from
    ''' Login, begins a transaction, runs the overload that takes a connection, and commits only if
    ''' that returns True. On any failure it rolls back, logs and returns False, and Finally closes
    ''' the connection if it is still open.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa( _
                                      ChiaviDettagliRighe As String, _
                                  ChiaveOrdine As Integer, _
                                  AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                      HashQuantitaRichieste As Hashtable) As Boolean

        Dim Dbdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            Dbdata.ConnectionString = Login.DBAziendaString
            Dbdata.Open()
            DBdataTran = Dbdata.BeginTransaction()
            If Not InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa( _
                                     Dbdata, _
                            DBdataTran, _
                            ChiaviDettagliRighe, _
                        ChiaveOrdine, _
                        AbilitaInsAutoNoteDettagliProdotto, _
                      HashQuantitaRichieste) Then
                ' The overload logs its own error and returns False rather than throwing, so this
                ' throw is what routes control to the rollback. The failure is therefore logged
                ' twice.
                Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa")
            End If
            DBdataTran.Commit()
            Dbdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection or beginning the transaction
            ' failed, and then there is nothing to roll back.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' After a commit the connection is already closed, so this covers the failure paths.
            If Dbdata.State <> ConnectionState.Closed Then
                Dbdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds rows to the existing purchase order ChiaveOrdine, grouping adjacent keys of the same
    ''' product exactly like the contract-work method, and finally refreshes the order header. Works
    ''' inside the caller's transaction and leaves commit or rollback to it.
    ''' </summary>
    Public Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa( _
                           ByRef DBdata As OdbcConnection, _
                            ByRef DBdataTran As OdbcTransaction, _
                                  ChiaviDettagliRighe As String, _
                                  ChiaveOrdine As Integer, _
                                  AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                      HashQuantitaRichieste As Hashtable) As Boolean
        Try
            Dim FunzioniCommessa As New FunzioniCommessa(Login)
            Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            ' The header is loaded first because the helper takes supplier, causal, warehouse,
            ' currency, VAT exemption and delivery date from it.
            Dim Ordine As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = FunzioniOrdiniAcquisto.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            If Ordine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)
            End If

            Dim CodiceProdotto As String = ""
            Dim UnitaMisura As String = ""
            Dim Quantita As Double = 0
            Dim CodiceCommessa As String = ""

            Dim ArrayIntestatServizio As New ArrayList

            For Each ChiaveDettaglio In If(ChiaviDettagliRighe, "").ToString.Trim.Split(",")
                If If(ChiaveDettaglio, "").Trim <> "" Then
                    Dim _ChiaveDettaglio As Integer = Integer.Parse(ChiaveDettaglio)
                    If HashQuantitaRichieste.ContainsKey(_ChiaveDettaglio) AndAlso HashQuantitaRichieste(_ChiaveDettaglio) > 0 Then
                        Dim DettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, _ChiaveDettaglio)
                        If DettaglioRigaCommessa.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & _ChiaveDettaglio)
                        End If

                        ' Same flush rule as the contract-work path, using the purchase helper and
                        ' the loaded header.
                        If CodiceProdotto <> DettaglioRigaCommessa.Prodotto AndAlso CodiceProdotto <> "" Then
                            If Not InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa_InserisciRigaOrdineAcquisto( _
                                   DBdata, _
                                    DBdataTran, _
                                    Ordine, _
                                    CodiceProdotto, _
                                   UnitaMisura, _
                                   Quantita, _
                                   CodiceCommessa, ArrayIntestatServizio, AbilitaInsAutoNoteDettagliProdotto) Then
                                Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa_InserisciRigaOrdineAcquisto")
                            End If
                            Quantita = 0
                            ArrayIntestatServizio = New ArrayList
                        End If

                        Dim _quantita As Double = HashQuantitaRichieste(_ChiaveDettaglio)


                        Dim ChiaveRichiesta As Integer = InserisciRichiestaDaCommessa( _
                             DBdata, _
                            DBdataTran, _
                            DettaglioRigaCommessa.Prodotto, _
                            DettaglioRigaCommessa.UnitaMisura, _
                            _quantita, _
                            DettaglioRigaCommessa.Chiave, _
                            DettaglioRigaCommessa.CodiceCommessa, _
                            "")
                        If ChiaveRichiesta <= 0 Then
                            Throw New Exception("er_InserisciRichiestaDaCommessa")
                        End If

                        Dim Richiesta As Richiesta
                        Richiesta = New Richiesta()
                        Richiesta.Chiave = ChiaveRichiesta
                        Richiesta.Prodotto = DettaglioRigaCommessa.Prodotto
                        Richiesta.UnitaMisura = DettaglioRigaCommessa.UnitaMisura
                        Richiesta.Quantita = _quantita
                        Richiesta.ChiaveDettaglioRigaCommessa = _ChiaveDettaglio
                        Richiesta.CodiceCommessa = DettaglioRigaCommessa.CodiceCommessa
                        Richiesta.UtenteCreazione = Login.Utente

                        Dim intestatServizio As New ArrayList
                        intestatServizio.Add(Richiesta)
                        intestatServizio.Add(DettaglioRigaCommessa)


                        ArrayIntestatServizio.Add(intestatServizio)

                        CodiceProdotto = DettaglioRigaCommessa.Prodotto
                        UnitaMisura = DettaglioRigaCommessa.UnitaMisura
                        Quantita = Quantita + _quantita
                        CodiceCommessa = DettaglioRigaCommessa.CodiceCommessa


                    End If
                End If
            Next


            If CodiceProdotto <> "" Then

                If Not InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa_InserisciRigaOrdineAcquisto( _
                                   DBdata, _
                                    DBdataTran, _
                                    Ordine, _
                                    CodiceProdotto, _
                                   UnitaMisura, _
                                   Quantita, _
                                   CodiceCommessa, ArrayIntestatServizio, AbilitaInsAutoNoteDettagliProdotto) Then
                    Throw New Exception("er_InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa_InserisciRigaOrdineAcquisto")
                End If


            End If

            ' The header is refreshed after all rows, even when no key produced a row. A failure
            ' here also turns the whole call into False.
            If Not FunzioniOrdiniAcquisto.AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, True, True) Then
                Throw New Exception("er_AggiornaTestataOrdineAcquisto")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function




    ''' <summary>
    ''' Inserts one purchase order row for the summed Quantita of one product under the given
    ''' header, then links each buffered request to it and adds two notes per request. Unlike the
    ''' contract-work helper, supplier, causal, currency and delivery date come from the header. The
    ''' price comes from the supplier price list when a bracket is found.
    ''' </summary>
    Private Function InserimentoAutomaticoRichiesteRigheOrdiniAcquistoDaCommessa_InserisciRigaOrdineAcquisto( _
                  ByRef DBdata As OdbcConnection, _
                  ByRef DBdataTran As OdbcTransaction, _
                 Ordine As FunzioniOrdiniAcquisto.TestataOrdineAcquisto, _
                 CodiceProdotto As String, _
                 UnitaMisura As String, _
                 Quantita As Double, _
                  CodiceCommessa As String, _
      ArrayRichiestePerRigaOrdine As ArrayList, _
      AbilitaInsAutoNoteDettagliProdotto As Boolean) As Boolean
        Try
            Dim FunzioniOA As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniListini As New FunzioniListini(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniCommessa As New FunzioniCommessa(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            ' The DDT line is the company parameter LINEAACQUISTODEFAULT when it is present and
            ' not blank, and empty otherwise. Appending an empty string turns a Nothing value into
            ' "" before Trim. The same line is used for the row and for each request link.
            Dim LineaRigaDDT As String = ""
            If Login.ParametriAziendali.ContainsKey("LINEAACQUISTODEFAULT") AndAlso (Login.ParametriAziendali("LINEAACQUISTODEFAULT") & "").trim <> "" Then
                LineaRigaDDT = Login.ParametriAziendali("LINEAACQUISTODEFAULT")
            End If
            'recupero dati x riga d'ordine

            Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto( _
                                      DBdata, _
                                     DBdataTran, _
                                       CodiceProdotto, _
                                       False, _
                                       False)
            If If(Prodotto.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto")
            End If
            Dim AnagraficaFornitore As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Ordine.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If AnagraficaFornitore _
                .Codice = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Ordine.Fornitore)
            End If

            Dim DescrizioneProdotto As String = FunzioniProdotti.RecuperaDescrizioneProdotto(DBdata, DBdataTran, Prodotto, AnagraficaFornitore, FunzioniProdotti.TipoDesc.CicloPassivo)
            If DescrizioneProdotto = "er_description" Then
                Throw New Exception("er_RecuperaDescrizioneProdotto_" & Prodotto.Codice & "_PAssivo_richiesta")
            End If


            ' The header's warehouse wins. Only when it is empty is one derived from the product,
            ' with the same sentinel check as the contract-work path.
            Dim MagazzinoRigaDDT As String = ""
            If Ordine.Magazzino <> "" Then
                MagazzinoRigaDDT = Ordine.Magazzino
            Else
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                MagazzinoRigaDDT = FunzioniMagazzino.RecuperaMagazzinoPerRigaOrdineAcqTer(Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto)
                If MagazzinoRigaDDT = "er_recuperamaga" Then
                    Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")
                End If
            End If


            Dim ContoDareProdotto As String = ""
            ' The account is computed with the order's own causal rather than a default causal.
            If Not FunzioniPW.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, "", ContoDareProdotto, "", Prodotto.Codice, MagazzinoRigaDDT, Ordine.Causale, False, False, AnagraficaFornitore.Codice) Then
                Throw New Exception("er_CalcolaContiCont")
            End If


            Dim FunzioniListiniIva As New FunzioniListini(Login)
            ' The VAT code takes the order's VAT exemption into account. As on the contract-work
            ' path, an empty code is accepted.
            Dim AssoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = FunzioniListiniIva.RecuperaAssoggettamentoIva(DBdata, DBdataTran, Ordine.Fornitore, CodiceProdotto, "", Ordine.EsenzioneIVA, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
            Dim CodIva As String = If(AssoggettamentoFiscale.Codice, "").Trim
            Dim ChiaveRigaOrdine As Integer = 0
            ' The price bracket is looked up for today's date as a yyyyMMdd integer and for the
            ' group total. Keys for 2 and 3 pieces of one product are therefore priced as a single
            ' quantity of 5.
            Dim Scaglione As FunzioniListini.Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, CodiceProdotto, Integer.Parse(Date.Now.ToString("yyyyMMdd")), Quantita, Ordine.Valuta, "FORNITORE", TelnoVan.TelnoVan.TipoOrdine.Acquisto, Ordine.Fornitore, "", False, MagazzinoRigaDDT, "", 0)

            ' With a bracket, the row gets its unit price and nine discounts and is marked as
            ' price not confirmed. Without one, the row is inserted at zero price with zero
            ' discounts and marked as confirmed.
            If Scaglione.Chiave > 0 Then
                ChiaveRigaOrdine = FunzioniOA.InserisciRigaOrdineAcquisto( _
                   DBdata, _
                     DBdataTran, _
                                             Ordine.Chiave, _
                                             Ordine.NumeroOrdine, _
                                             Ordine.DataOrdine, _
                                              Ordine.Fornitore, _
                                              Ordine.Causale, _
                                                Ordine.DataConsegnaRichiesta, _
                                                Ordine.DataConsegnaRichiesta, _
                                                Date.Now.ToString("yyyyMMdd"), _
                                                Prodotto.Codice, _
                                                MagazzinoRigaDDT, _
                                                UnitaMisura, _
                                               Quantita, _
                                                Ordine.Valuta, Scaglione.PrezzoUnitario, _
                                                Scaglione.Sconto1, Scaglione.Sconto2, Scaglione.Sconto3, _
                                                Scaglione.ScontoCateProd1, Scaglione.ScontoCateProd2, Scaglione.ScontoCateProd3, _
                                                Scaglione.ScontoIncondizionato1, Scaglione.ScontoIncondizionato2, Scaglione.ScontoIncondizionato3, _
                               TelnoVan.TelnoVan.StatoConfermaPrezzo.NonConfermato, _
                               "", 0, CodiceCommessa, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, Prodotto.VoceDiCosto, LineaRigaDDT, "", _
                               FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, True, True, 0, 0, _
                               DescrizioneProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, CodIva, ContoDareProdotto, 0)
                If ChiaveRigaOrdine <= 0 Then
                    Throw New Exception("er_InserisciRigaOrdineAcquisto")
                End If
            Else
                ChiaveRigaOrdine = FunzioniOA.InserisciRigaOrdineAcquisto( _
                   DBdata, _
                     DBdataTran, _
                                             Ordine.Chiave, _
                                             Ordine.NumeroOrdine, _
                                             Ordine.DataOrdine, _
                                              Ordine.Fornitore, _
                                              Ordine.Causale, _
                                                Ordine.DataConsegnaRichiesta, _
                                                Ordine.DataConsegnaRichiesta, _
                                                Date.Now.ToString("yyyyMMdd"), _
                                                Prodotto.Codice, _
                                                MagazzinoRigaDDT, _
                                                UnitaMisura, _
                                               Quantita, _
                                                Ordine.Valuta, 0, _
                                                0, 0, 0, _
                                                0, 0, 0, _
                                                0, 0, 0, _
                               TelnoVan.TelnoVan.StatoConfermaPrezzo.Confermato, _
                               "", 0, CodiceCommessa, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, Prodotto.VoceDiCosto, LineaRigaDDT, "", _
                              FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, True, True, 0, 0, _
                              DescrizioneProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, CodIva, ContoDareProdotto, 0)
                If ChiaveRigaOrdine <= 0 Then
                    Throw New Exception("er_InserisciRigaOrdineAcquisto")
                End If
            End If


            Dim Richiesta As Richiesta
            Richiesta = New Richiesta
            Dim DettaglioRigaCommessa As New FunzioniCommessa.DettaglioRigaCommessa
            For Each ElementoRichieste As ArrayList In ArrayRichiestePerRigaOrdine
                Richiesta = ElementoRichieste(0)
                DettaglioRigaCommessa = ElementoRichieste(1)

                ' Each request is linked to this row and this order with its own quantity, and
                ' with the same DDT line as the row.
                If Not InserisciRichiesteRigheOrdiniLegami( _
                       DBdata, _
                       DBdataTran, _
                       Richiesta.Chiave, _
                       Ordine.Chiave, _
                       TelnoVan.TelnoVan.TipoOrdine.Acquisto, _
                       ChiaveRigaOrdine, _
                       Richiesta.Quantita, _
                       LineaRigaDDT, _
                       Ordine.DataConsegnaRichiesta, _
                       0, _
                       TelnoVan.TelnoVan.TipoDDT.Carico, _
                       0, _
                       0, _
                       TelnoVan.TelnoVan.TipoFattura.Carico, _
                       0) Then
                    Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                End If


                Dim Nota As String = DettaglioRigaCommessa.CodiceCompleto

                ' Unlike the contract-work path, each note insert is checked here, and a failure
                ' aborts the call with False.
                If Not FunzioniOA.InserisciNotaRigaOrdine(DBdata, _
                                       DBdataTran, _
                                       ChiaveRigaOrdine, _
                                       Ordine.Chiave, _
                                       Nota, _
                                       FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1, _
                                       False, False) Then
                    Throw New Exception("er_InserisciNotaRigaInTransito")
                End If

                Nota = "Richiesta di " & Richiesta.Quantita.ToString("N2") & _
                                                  " pezzi fatta da " & _
                                                  Login.DescrizioneUtente & _
                                                  " il " & _
                                              Date.Now.ToString("dd/MM/yyyy") & _
                                              " per il componente " & DettaglioRigaCommessa.CodiceCompleto

                If Not FunzioniOA.InserisciNotaRigaOrdine(DBdata, _
                 DBdataTran, _
                 ChiaveRigaOrdine, _
                  Ordine.Chiave, _
                 Nota, _
                FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2, _
                 False, False) Then
                    Throw New Exception("er_InserisciNotaRigaInTransito")
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
End Class
