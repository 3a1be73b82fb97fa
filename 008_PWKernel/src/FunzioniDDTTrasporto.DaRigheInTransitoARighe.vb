' Moves selected in-transit transport note rows onto a transport note. Each row becomes a new note
' row with its withdrawals and notes, and is then deleted from the in-transit table. The public
' wrapper opens a write connection with a transaction and a separate read connection, calls the
' worker overload, and commits only if the worker returns True; otherwise it rolls back. When
' configured, the worker also collects lot or warehouse stock that the withdrawals drive negative
' and reports it in one notification at the end. Rows tied to subcontracting orders also get
' references, reference notes and, for some row types, an activity on the linked ticket.
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniDDTTrasporto

#Region "Aggiornamento"

    'AGGIORNAMENTO
    Public Function DaRigheInTransitoARigheDDT(ChiaveDDT As Integer,
                                               ListaChiaviRigheDDTInTransito As String,
                                               UtilizzaSegnalazioni As Boolean,
                                               PrelieviAutomaticiLotti As Boolean,
                                               ByRef ListaKTicketPerNotifiche As ArrayList
                                                 ) As Boolean

        ' Writes go through DBdata and its transaction. Lookups such as transit warehouses, stock,
        ' lot headers and supplier data go through dbDataRead, which is opened without a
        ' transaction.
        Dim DBdata As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether a transaction exists. If Open
        ' fails, there is nothing to roll back.
        Dim dbDataTran As Odbc.OdbcTransaction = Nothing
        Dim dbDataRead As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            dbDataTran = DBdata.BeginTransaction


            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' The worker logs its own exception and returns False. Throwing here sends control to
            ' the Catch, which rolls back every insert and delete made so far. The failure is
            ' therefore logged twice: once with the real error and once with this marker.
            If Not DaRigheInTransitoARigheDDT(DBdata, dbDataTran, dbDataRead,
                                              ChiaveDDT,
                                              ListaChiaviRigheDDTInTransito,
                                              UtilizzaSegnalazioni,
                                              PrelieviAutomaticiLotti,
                                              ListaKTicketPerNotifiche) Then Throw New Exception("er_DaRigheInTransitoARigheDDT")

            ' Commit happens only after the whole batch succeeds, so the transfer is
            ' all-or-nothing for the given key list.
            dbDataTran.Commit()

            DBdata.Close()
            dbDataRead.Close()

            Return True

        Catch ex As Exception
            ' The rollback undoes new note rows, notes, references, ticket activities and
            ' in-transit deletions together.
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Finally runs on both paths. The state checks skip connections already closed on the
            ' success path or never opened when Open threw.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If dbDataRead.State <> ConnectionState.Closed Then
                dbDataRead.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Registra le righe in transito sotto forma di righe DDT
    ''' </summary>
    Public Function DaRigheInTransitoARigheDDT(ByRef DBdata As Odbc.OdbcConnection,
                                               ByRef DBdataTran As Odbc.OdbcTransaction,
                                               ByRef dbDataRead As Odbc.OdbcConnection,
                                               ChiaveDDT As Integer,
                                               ListaChiaviRigheDDTInTransito As String,
                                               UtilizzaSegnalazioni As Boolean,
                                               PrelieviAutomaticiLotti As Boolean,
                                               ByRef ListaKTicketPerNotifiche As ArrayList
                                                 ) As Boolean

        ' The caller owns the connection and the transaction. On failure this method only logs and
        ' returns False, leaving the rollback to whoever began the transaction.
        Try
            ' Helper objects are built once per call and shared across all rows.
            Dim Magazzino As New FunzioniMagazzino(Me.Login)
            Dim Prodotti As New FunzioniProdotti(Me.Login)

            Dim Elementi As New FunzioniElementi(Login)

            'recupero testata ddt
            Dim TestataDDT As TestataDDTTrasporto = RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT)

            ' A header key of zero or less means the note was not found. The method aborts before
            ' touching any row.
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTTrasporto")

            'recupera parametri di configurazione gestione DDTTrasporto
            Dim Parametri = Utility.GetParameters("GestioneDDTTrasporto", "", True)

            Dim ControlloQualita As New FunzioniControlloQualita(Me.Login)

            ' Loads only the in-transit rows whose keys are in the list string, together with
            ' their notes. The rows are returned in the order they are processed below.
            Dim ListaRigheVendita = RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(DBdata,
                                                               DBdataTran,
                                                               ListaChiaviRigheDDTInTransito,
                                                               True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

            ' Holds distinct subcontracting order keys. Each order gets references and ticket work
            ' once, and the list drives the optional order signals after the loop.
            Dim ListaChiaviOrdiniContoLavoro As New ArrayList
            Dim GiacenzaLotto As New FunzioniControlloQualita.GiacenzaLotto
            Dim GiacenzaLottoNoFittizia As New FunzioniControlloQualita.GiacenzaLotto
            Dim TestataLotto As New FunzioniControlloQualita.TestataLotto
            Dim ParametriCQ As New FunzioniProdotti.ParametriControlloQualita
            Dim GiacenzaMagazzino As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
            Dim GiacenzaMagazzinoFinale As New FunzioniMagazzino.GiacenzaProdottoAMagazzino

            ' Collects negative-stock findings. The key is "product-lotKey" for lot checks or the
            ' trimmed product for warehouse checks. The value is "product;origin
            ' warehouse;internal lot;available quantity;total withdrawn;kind". A later finding
            ' with the same key overwrites an earlier one, so each entry ends with the latest
            ' running total.
            Dim htNegativi As New Hashtable
            ' Caches quality-control parameters per trimmed product code, so each product is read
            ' once per call.
            Dim htParamCQProdotto As New Hashtable
            ' Running available quantity per "lotKey-warehouse". Every withdrawal in this call is
            ' subtracted from it.
            Dim htGiacenzeLotto As New Hashtable
            ' Filled only on the first read of each lot/warehouse pair and never updated
            ' afterwards. It supplies the quantity shown in the lot report.
            Dim htGiacenzeLotto_NELOOP As New Hashtable

            ' Caches lot headers by lot key. The lot type decides whether a negative quantity is
            ' tolerated.
            Dim htTestataLotto_NELOOP As New Hashtable

            ' Running warehouse stock per "originWarehouse-product", reduced by each row's
            ' quantity.
            Dim htGiacenzeMagazzino As New Hashtable
            ' Filled only on the first read of each warehouse/product pair. It supplies the
            ' quantity shown in the warehouse report.
            Dim htGiacenzeMagazzino_FINALE As New Hashtable
            ' Quantity totals under two key shapes. "product-lotKey" holds lot withdrawals; the
            ' trimmed product alone holds row quantities for the warehouse check, summed across
            ' all origin warehouses.
            Dim htQuantitaDistintaProdotto As New Hashtable
            ' Declared outside the loop but recomputed for every row before use.
            Dim CodiceMagazzinoTransitoOrigine As String = ""

            'scorre le righe per scrivere solo quelle richieste
            For Each riga As RigaDDTInTransito In ListaRigheVendita

                'controllo lotti
                Dim md As New ArrayList
                ' Reads the lot withdrawals attached to this in-transit row in its origin
                ' warehouse. The same list is passed to the insert and then scanned by the lot
                ' check.
                md = ControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasportoInTransito, riga.Chiave, riga.MagazzinoOrigine, 0)

                'determino il magazzino di trasito della destinazione del DDT Trasporto
                CodiceMagazzinoTransitoOrigine = (If(Magazzino.RecuperaMazzinoDaElementoAssociato(dbDataRead, riga.TipoElemento, riga.CodiceElemento, riga.MagazzinoOrigine, False, Nothing).MagazzinoTransito, "")).Trim
                ' When the element linked to the row has no transit warehouse, or a blank one, the
                ' note header's destination warehouse becomes the row's destination. For example,
                ' a blank transit code on a header with destination "W2" gives "W2".
                If CodiceMagazzinoTransitoOrigine.IsEmpty Then
                    CodiceMagazzinoTransitoOrigine = TestataDDT.MagazzinoDestinazione
                End If

                Dim ChiaveRigaDDT As Integer

                'inserimento nuova riga ddt trasporto
                ChiaveRigaDDT = InserisciRigaDDTTrasporto(DBdata, DBdataTran, dbDataRead,
                                                          riga.TipoElemento,
                                                          riga.CodiceElemento,
                                                          riga.MagazzinoOrigine,
                                                          CodiceMagazzinoTransitoOrigine,
                                                          riga.Prodotto,
                                                          riga.UnitaMisura,
                                                          riga.Quantita,
                                                          TestataDDT.Chiave,
                                                          TestataDDT.NumeroDDT, TestataDDT.DataDDT,
                                                          riga.ChiaveOrdineContoLavoro,
                                                          riga.ChiaveRigaOrdineContoLavoro,
                                                          riga.ChiaveDistintaRigaOrdineContoLavoro,
                                                          riga.CodiceCommessa,
                                                          TestataDDT.Causale, "",
                                                          False,
                                                          False,
                                                          md,
                                                          riga.TipoRiga,
                                                          riga.DescProdotto,
                                                          riga.Temporanea,
                                                          PrelieviAutomaticiLotti,
                                                          False)

                ' A key of zero or less means the insert failed. The exception aborts the whole
                ' batch.
                If ChiaveRigaDDT <= 0 Then Throw New Exception("er_InserisciRigaDDTTrasporto")

                ' Stock checks run only when TIPONOTIFICANEGATIVI is present, not blank and
                ' numerically equal to 3. A non-numeric value makes CDbl throw, which fails the
                ' call.
                If Parametri.ContainsKey("TIPONOTIFICANEGATIVI") AndAlso If(Parametri("TIPONOTIFICANEGATIVI"), "").Trim <> "" AndAlso CDbl(Parametri("TIPONOTIFICANEGATIVI")) = 3 Then
                    ParametriCQ = New FunzioniProdotti.ParametriControlloQualita

                    Dim eseguiControllo As Boolean = True

                    ' Product codes are trimmed in every cache key, so codes that differ only in
                    ' surrounding spaces share one entry.
                    If htParamCQProdotto.ContainsKey(riga.Prodotto.Trim) Then
                        ParametriCQ = CType(htParamCQProdotto(riga.Prodotto.Trim), FunzioniProdotti.ParametriControlloQualita)
                    Else
                        ParametriCQ = Prodotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, riga.Prodotto.Trim)
                        htParamCQProdotto.Add(riga.Prodotto.Trim, ParametriCQ)
                    End If

                    ' Lot-level checks apply only to products flagged for traceability.
                    ' Untraceable products fall straight through to the warehouse check.
                    If ParametriCQ.Tracciabilita Then

                        For Each prel As FunzioniControlloQualita.Prelievo In md


                            ' On the first use of a lot/warehouse pair, the stock is read and
                            ' stored in both tables. Later withdrawals reuse the running value.
                            If htGiacenzeLotto.ContainsKey(prel.ChiaveTestataLotto & "-" & prel.Magazzino) Then
                                GiacenzaLotto = CType(htGiacenzeLotto(prel.ChiaveTestataLotto & "-" & prel.Magazzino), FunzioniControlloQualita.GiacenzaLotto)
                            Else
                                GiacenzaLotto = ControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(dbDataRead, prel.ChiaveTestataLotto, prel.Magazzino)
                                htGiacenzeLotto.Add(prel.ChiaveTestataLotto & "-" & prel.Magazzino, GiacenzaLotto)
                                htGiacenzeLotto_NELOOP.Add(prel.ChiaveTestataLotto & "-" & prel.Magazzino, GiacenzaLotto)
                            End If

                            If htTestataLotto_NELOOP.ContainsKey(prel.ChiaveTestataLotto) Then
                                TestataLotto = CType(htTestataLotto_NELOOP(prel.ChiaveTestataLotto), FunzioniControlloQualita.TestataLotto)
                            Else
                                TestataLotto = ControlloQualita.RecuperaTestataLotto(dbDataRead, prel.ChiaveTestataLotto)
                                ' A lot header that cannot be found aborts the batch. The lot key
                                ' is included in the error marker.
                                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & prel.ChiaveTestataLotto)
                                htTestataLotto_NELOOP.Add(prel.ChiaveTestataLotto, TestataLotto)
                            End If

                            ' Worked example: a lot with 10 available and two rows withdrawing 6
                            ' and then 7 from the same warehouse gives 4 after the first row and
                            ' -3 after the second. Only the second row is flagged.
                            GiacenzaLotto.QuantitaDisponibile = GiacenzaLotto.QuantitaDisponibile - prel.Quantita

                            ' Writes the reduced value back so the next withdrawal on the same lot
                            ' and warehouse starts from it.
                            htGiacenzeLotto(prel.ChiaveTestataLotto & "-" & prel.Magazzino) = GiacenzaLotto

                            'tiene traccia delle quantita associate a un determinato prodotto - testata lotto
                            If htQuantitaDistintaProdotto.ContainsKey(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) Then
                                ' Continuing the example, the "product-lotKey" total becomes 6 and
                                ' then 13. The report then shows 13 as the quantity withdrawn so
                                ' far.
                                htQuantitaDistintaProdotto(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) += prel.Quantita
                            Else
                                ' The first withdrawal for this product and lot opens the total.
                                htQuantitaDistintaProdotto.Add(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto, prel.Quantita)
                            End If

                            ' A withdrawal is flagged when its lot has no stock record for the
                            ' warehouse, or when the available quantity is below zero and the lot
                            ' is not fictitious. The available quantity is reduced by each
                            ' withdrawal, so several rows on the same lot add up.
                            If (GiacenzaLotto.Chiave <= 0) OrElse (GiacenzaLotto.QuantitaDisponibile < 0 AndAlso Not (TestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio)) Then

                                ' Stays 0 only if no total exists under this key, which the Add
                                ' above makes impossible here.
                                Dim QuantitaTotaleProdottoTestataLotto As Decimal = 0
                                ' The report gives the available quantity as read, before this
                                ' note's withdrawals.
                                Dim GiacenzaLottoLetta As FunzioniControlloQualita.GiacenzaLotto = CType(htGiacenzeLotto_NELOOP(prel.ChiaveTestataLotto & "-" & prel.Magazzino), FunzioniControlloQualita.GiacenzaLotto)
                                ' Reads the running total including this withdrawal, so a later
                                ' finding on the same key reports a larger figure.
                                If htQuantitaDistintaProdotto.ContainsKey(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) Then
                                    QuantitaTotaleProdottoTestataLotto = htQuantitaDistintaProdotto(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto)
                                End If

                                ' Same product and lot seen again: the entry is replaced rather
                                ' than added, leaving one notification line per product/lot.
                                If htNegativi.ContainsKey(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) Then
                                    htNegativi(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) = riga.Prodotto & ";" & riga.MagazzinoOrigine & ";" & GiacenzaLotto.LottoInterno & ";" & GiacenzaLottoLetta.QuantitaDisponibile & ";" & QuantitaTotaleProdottoTestataLotto & ";" & "giacenzalotto"
                                Else
                                    htNegativi.Add(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto, riga.Prodotto & ";" & riga.MagazzinoOrigine & ";" & GiacenzaLotto.LottoInterno & ";" & GiacenzaLottoLetta.QuantitaDisponibile & ";" & QuantitaTotaleProdottoTestataLotto & ";" & "giacenzalotto")
                                End If

                                ' Any flagged lot withdrawal on the row suppresses that row's
                                ' warehouse-level check, so the same shortage is not reported
                                ' twice.
                                eseguiControllo = False

                            End If

                        Next

                    End If

                    ' Reached for untraceable products, and for traceable ones whose lot
                    ' withdrawals all passed.
                    If eseguiControllo Then

                        ' Reset so a value from a previous row is never reused when the table
                        ' lookup below hits.
                        GiacenzaMagazzino = New FunzioniMagazzino.GiacenzaProdottoAMagazzino
                        GiacenzaMagazzinoFinale = New FunzioniMagazzino.GiacenzaProdottoAMagazzino

                        If htGiacenzeMagazzino.ContainsKey(riga.MagazzinoOrigine & "-" & riga.Prodotto.Trim) Then
                            GiacenzaMagazzino = CType(htGiacenzeMagazzino(riga.MagazzinoOrigine & "-" & riga.Prodotto.Trim), FunzioniMagazzino.GiacenzaProdottoAMagazzino)
                        Else
                            ' First use of a warehouse/product pair reads current stock and stores
                            ' it in both the running table and the first-read table.
                            GiacenzaMagazzino = Magazzino.RecuperaGiacenzaProdotto(dbDataRead, riga.MagazzinoOrigine, riga.Prodotto.Trim, Nothing, Nothing, Nothing, False)
                            htGiacenzeMagazzino.Add(riga.MagazzinoOrigine & "-" & riga.Prodotto.Trim, GiacenzaMagazzino)
                            htGiacenzeMagazzino_FINALE.Add(riga.MagazzinoOrigine & "-" & riga.Prodotto.Trim, GiacenzaMagazzino)
                        End If

                        ' Worked example: stock 5 and two rows of 3 and 4 from the same warehouse
                        ' give 2 and then -2. Only the second row creates a finding.
                        GiacenzaMagazzino.Quantita = GiacenzaMagazzino.Quantita - riga.Quantita

                        ' Fetched from the first-read table so the report carries the stock as
                        ' read rather than the running value.
                        GiacenzaMagazzinoFinale = CType(htGiacenzeMagazzino_FINALE(riga.MagazzinoOrigine & "-" & riga.Prodotto.Trim), FunzioniMagazzino.GiacenzaProdottoAMagazzino)

                        ' Stores the reduced stock for the next row with the same warehouse and
                        ' product.
                        htGiacenzeMagazzino(riga.MagazzinoOrigine & "-" & riga.Prodotto.Trim) = GiacenzaMagazzino

                        'tiene traccia delle quantita associate a un determinato prodotto
                        If htQuantitaDistintaProdotto.ContainsKey(riga.Prodotto.Trim) Then
                            ' This total is keyed by product only. Rows of the same product from
                            ' different origin warehouses add into one figure.
                            htQuantitaDistintaProdotto(riga.Prodotto.Trim) += riga.Quantita
                        Else
                            htQuantitaDistintaProdotto.Add(riga.Prodotto.Trim, riga.Quantita)
                        End If

                        ' Only a running stock below zero produces a finding. Exactly zero is
                        ' accepted.
                        If GiacenzaMagazzino.Quantita < 0 Then

                            Dim QuantitaTotaleProdotto As Decimal = 0
                            If htQuantitaDistintaProdotto.ContainsKey(riga.Prodotto.Trim) Then
                                QuantitaTotaleProdotto = htQuantitaDistintaProdotto(riga.Prodotto.Trim)
                            End If


                            ' The key is the product alone, so a finding for the same product from
                            ' another warehouse replaces the earlier one. The internal lot field
                            ' is left empty for this kind.
                            If htNegativi.ContainsKey(riga.Prodotto.Trim) Then
                                htNegativi(riga.Prodotto.Trim) = riga.Prodotto & ";" & riga.MagazzinoOrigine & ";" & "" & ";" & GiacenzaMagazzinoFinale.Quantita & ";" & QuantitaTotaleProdotto & ";" & "giacenzamagazzino"
                            Else
                                htNegativi.Add(riga.Prodotto.Trim, riga.Prodotto & ";" & riga.MagazzinoOrigine & ";" & "" & ";" & GiacenzaMagazzinoFinale.Quantita & ";" & QuantitaTotaleProdotto & ";" & "giacenzamagazzino")
                            End If

                        End If

                    End If

                End If

                'inserimento delle note
                For Each nota As FunzioniCommenti.Nota In riga.ListaNote
                    ' Each note of the in-transit row is copied to the new note row with its type
                    ' and target codes. One failing note aborts the batch.
                    If Not InserisciNotaRigaDDT(DBdata, DBdataTran,
                                            ChiaveRigaDDT,
                                            ChiaveDDT,
                                            nota.pa,
                                            nota.CampiCodice("TIPONOTA"),
                                            nota.CampiCodice("DDT"),
                                            False) Then Throw New Exception("er_InserisciNotaRigaDDT")
                Next


                'elimino riga dell'in transito solo se inserimento riga riuscito
                If Not EliminaRigaDDTTrasportoInTransito(dbDataRead, DBdata, DBdataTran, riga.Chiave) Then Throw New Exception("er_EliminaRigaDDTTrasportoInTransito")

                ' A key of zero means the row has no subcontracting order, so references and
                ' tickets are skipped.
                If riga.ChiaveOrdineContoLavoro <> 0 Then
                    ' Only the first row of each order reaches this block. Later rows of the same
                    ' order in this call get no reference, reference notes or ticket activity.
                    If Not ListaChiaviOrdiniContoLavoro.Contains(riga.ChiaveOrdineContoLavoro) Then

                        ListaChiaviOrdiniContoLavoro.Add(riga.ChiaveOrdineContoLavoro)

                        'recuperiamo l'etichetta associata alla riga per determinare la referenza da associare alla riga del DDT
                        Dim mDDTMov As New FunzioniOrdiniContoLavoro(Me.Login)


                        'recupera testata ordine conto lavoro
                        If mDDTMov.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, riga.ChiaveOrdineContoLavoro).Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & riga.ChiaveOrdineContoLavoro)
                        ' Both the order header and the order row must exist; otherwise the batch
                        ' fails. The row supplies the reference and the row type checked below.
                        Dim RigaOC = mDDTMov.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran,
                                                                           riga.ChiaveRigaOrdineContoLavoro,
                                                                           False,
                                                                           False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                        If RigaOC.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & riga.ChiaveRigaOrdineContoLavoro)

                        'recupera fornitore associato al ddt
                        'recupera anagrafica elementi
                        Dim AnagraficaFornitore = Elementi.PrelevaAnagraficaElementi(dbDataRead, TestataDDT.CodiceElemento,
                                                                                       FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                                                       False, False, False, False, False)
                        ' The supplier is the note header's element. A blank code from the lookup
                        ' means it was not found.
                        If If(AnagraficaFornitore.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataDDT.CodiceElemento)

                        'CALCOLO REFERENZA PER LA RIGA DEL DDT
                        'recupero l'etichetta

                        Dim ReferenzaRigaOrdine = mDDTMov.RecuperaReferenzaRiga(dbDataRead, RigaOC.Chiave)

                        ' Copies the code, description, labels and extra description stored on the
                        ' order row onto the new note row.
                        If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveDDT, ChiaveRigaDDT,
                                                      ReferenzaRigaOrdine.CodiceReferenza, ReferenzaRigaOrdine.DescrizioneReferenza,
                                                      ReferenzaRigaOrdine.Etichette, ReferenzaRigaOrdine.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaDDT)

                        'recupero referenza del fornitore
                        Dim ListaReferenze = Prodotti.CalcolaReferenza(DBdata, DBdataTran, riga.Prodotto, AnagraficaFornitore, FunzioniProdotti.TipoReferenza.Fornitore, TestataDDT.DataDDT)

                        ' Supplier references valid on the note date are looked up for the
                        ' product.
                        For Each Ref As FunzioniProdotti.ReferenzaProdotto In ListaReferenze
                            'CALCOLA NOTE REFERENZA PER LA RIGA DEL DDT SE SPECIFICATE
                            Dim listaNote = Prodotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, Ref.Chiave)

                            ' A Nothing list is treated as a read failure. An empty list is not.
                            If listaNote Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Ref.Chiave)

                            For Each noteRef As FunzioniProdotti.NoteReferenzaProdotto In listaNote
                                'per il tipo nota fatturazione riportiamo le note all'interno del documento del cliente
                                If noteRef.RiportaSuDDTTrasporto AndAlso Not noteRef.RiportaSuOrdineContoLavoro Then

                                    ' Only notes marked for transport notes and not for
                                    ' subcontracting orders are copied onto the new row.
                                    If Not InserisciNotaRigaDDT(DBdata, DBdataTran,
                                                                ChiaveRigaDDT, ChiaveDDT,
                                                                noteRef.Nota, noteRef.TipoNota, False, False) Then Throw New Exception("er_InserisciNotaRigaDDT_" & noteRef.Chiave)

                                End If
                            Next
                            ' Exit For limits the work to the first reference in the list. Notes
                            ' of any further references are ignored.
                            Exit For
                        Next

                        ' Ticket activity is created only for order rows of the asset or release
                        ' type.
                        If RigaOC.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Cespite OrElse RigaOC.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Disimpegno Then

                            Dim clsCespiti As New FunzioniCespiti(Me.Login)

                            'recupero attivita disponibili per l'oc
                            Dim UsaDitta As Boolean = True
                            Dim DictCespiti = Utility.GetParameters("GestioneCespiti", "", True)
                            ' Boolean.Parse accepts only "True" or "False" text, ignoring case.
                            ' Any other non-blank value throws and fails the batch.
                            If DictCespiti.ContainsKey("USADITTA") AndAlso DictCespiti("USADITTA") <> "" Then
                                UsaDitta = Boolean.Parse(DictCespiti("USADITTA"))
                            End If


                            ' Activities come from the order that owns the order row, filtered by
                            ' the subcontracting cost type.
                            Dim ListaAttivita = clsCespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, RigaOC.ChiaveOrdine, "", UsaDitta)

                            For Each Attivita As FunzioniCespiti.AttivitaOrdine In ListaAttivita
                                Dim ParamOrdini = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

                                'inseriamo l'attivita sul ticket se gestito
                                Dim ParamTicket = Utility.GetParameters("GestioneTicket", "", True)

                                ' Ticket handling reads its own USADITTA flag, separate from the
                                ' assets one. It defaults to True when missing or blank.
                                Dim usaDittaTicket As Boolean = True
                                If ParamTicket.ContainsKey("USADITTA") AndAlso ParamTicket("USADITTA") <> "" Then
                                    usaDittaTicket = Boolean.Parse(ParamTicket("USADITTA"))
                                End If

                                ' The subject language is CODLINGUAATTIVITALINK when set,
                                ' otherwise the user's language.
                                Dim codiceLinguaAttivitaLink As String = Login.Lingua
                                If ParamTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(ParamTicket("CODLINGUAATTIVITALINK"), "").Trim <> "" Then
                                    codiceLinguaAttivitaLink = ParamTicket("CODLINGUAATTIVITALINK")
                                End If

                                ' Loads the ticket application dictionary for that language from
                                ' the path under the login root. The dictionary supplies the text
                                ' used in the subject.
                                Dim Dizionario = Utility.GetDictionary(codiceLinguaAttivitaLink, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

                                'recupera dati della pratica
                                Dim pratica As FunzioniCespiti.Pratica = clsCespiti.RecuperaPratica(DBdata, DBdataTran, Attivita.ChiavePratica, UsaDitta)

                                'recupera ticket associato alla pratica
                                If pratica.ChiaveTicket > 0 Then

                                    Dim Ticket As New FunzioniTicket(Me.Login, usaDittaTicket)

                                    Dim oTicket = Ticket.RecuperaTicket(DBdata, DBdataTran, pratica.ChiaveTicket)

                                    ' A ticket referenced by the file but not found aborts the
                                    ' batch.
                                    If oTicket.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & pratica.ChiaveTicket)

                                    ' The list is shared with the caller across the whole call. A
                                    ' ticket already in it, from an earlier order or a previous
                                    ' call using the same list, gets no further activity.
                                    If Not ListaKTicketPerNotifiche.Contains(oTicket.Chiave) Then

                                        'attivita dicember creata in seguito ad associazione
                                        Dim oggetto As String = ""

                                        ' Each fragment uses the dictionary text when present,
                                        ' otherwise the key itself. For note number 45 the subject
                                        ' reads "<text1> 45 <text2> <text3> dd/MM/yyyy", where
                                        ' each text is either the translation or its key.
                                        If Dizionario.ContainsKey("creatarigainddttrasporto") Then
                                            oggetto &= Dizionario("creatarigainddttrasporto")
                                        Else
                                            oggetto &= ("creatarigainddttrasporto")
                                        End If

                                        oggetto &= " " & TestataDDT.NumeroDDT & " "

                                        If Dizionario.ContainsKey("legataallapratica") Then
                                            oggetto &= Dizionario("legataallapratica")
                                        Else
                                            oggetto &= ("legataallapratica")
                                        End If

                                        oggetto &= " "

                                        If Dizionario.ContainsKey("indata") Then
                                            oggetto &= Dizionario("indata")
                                        Else
                                            oggetto &= ("indata")
                                        End If

                                        ' The date part is today's date in day/month/year form,
                                        ' not the note date.
                                        oggetto &= " " & DateTime.Now.ToString("dd/MM/yyyy")

                                        'inserisco attivita di associazione su ticket
                                        If Ticket.InserisciAttivitaTicket(DBdata, DBdataTran, oTicket.Chiave, Login.Utente, DateTime.Now, oggetto,
                                                                                                  FunzioniTicket.TipoAttivita.DDTTrasporto, "", "", "", oTicket.StatoTicket,
                                                                                                  oTicket.StatoTicket, oTicket.Avanzamento,
                                                                                                  FunzioniTicket.Esito.NessunEsito, Dizionario,
                                                                                                  FunzioniTicket.TipoRiferimentoAttivita.BollaTrasporto, TestataDDT.Chiave, ChiaveRigaDDT, 0, oTicket.Priorita, oTicket.Priorita,
                                                                                                  FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then Throw New Exception("er_InserisciAttivitaTicket")

                                        ' Recording the key prevents a second activity on the same
                                        ' ticket within the call and tells the caller which
                                        ' tickets were touched.
                                        ListaKTicketPerNotifiche.Add(oTicket.Chiave)


                                    End If

                                End If

                            Next
                        End If

                    End If
                End If

            Next

            ' Order signals run once, after all rows, and only when at least one order was found
            ' and the caller asked for them.
            If ListaChiaviOrdiniContoLavoro.Count > 0 AndAlso UtilizzaSegnalazioni Then
                If Not DaRigheInTransitoARigheDDT_SegnalazioniOrdiniContoLavoro(ListaChiaviOrdiniContoLavoro) Then Throw New Exception("er_TrasformaDDTInTransito_SegnalazioniOrdiniContoLavoro")
            End If

            If htNegativi.Count > 0 Then
                ' All findings gathered across the rows go into a single notification together
                ' with the header and the configuration.
                If Not InserisciNotificaNegativi(dbDataRead, DBdata, DBdataTran, htNegativi, TestataDDT, Parametri) Then Throw New Exception("er_InserisciNotificaNegativi")
            End If

            ' The header is updated last, after every row has been written.
            If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT) Then Throw New Exception("er_AggiornaTestataDDTTrasporto")

            Return True

        Catch ex As Exception

            ' No rollback happens here. The caller must roll back its transaction when False is
            ' returned.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try
    End Function

#End Region

End Class
