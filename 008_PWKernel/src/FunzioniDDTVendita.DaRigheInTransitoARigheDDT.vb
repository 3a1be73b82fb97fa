' Moves a batch of RigaDDTInTransito rows onto an existing DDT header inside the caller's
' transaction. Each row is inserted as a DDT row together with its withdrawals, imballi and notes,
' then removed through EliminaRigaDDTVenditaInTransito. While inserting, it keeps lot and
' warehouse stock in in-memory hashtables, so later rows in the batch see the quantities of
' earlier ones, and it gathers negative-stock entries for a single notification. After the loop it
' repoints the packing lists and labels of the allestimento headers it touched, updates
' allestimento and order progress, copies header notes, optionally rebuilds the DDT header and
' sends notifications. Every failure is raised internally, logged and returned as False, and
' nothing here commits or rolls back DBdataTran.
Imports System.Web
Imports Ionic.Zip
Imports TelnoVan

Partial Public Class FunzioniDDTVendita


    ''' <summary>
    ''' Returns True only when every step succeeded. dbDataRead is used for lookups such as
    ''' anagrafica and stock levels, and DBdata with DBdataTran is used for every write and for
    ''' reads that must see rows written earlier in the same transaction. The Boolean flags either
    ''' pass through to the insert and header routines or switch on optional phases near the end.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheDDT(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef dbDataRead As Odbc.OdbcConnection, ByVal DDT As FunzioniDDTVendita.TestataDDTVendita, ByVal RigheDDTVenditaInTransito As ArrayList, ByVal AggiornaTestataDDT As Boolean, ByVal ComportamentoKitElos As Boolean, ByVal MemorizzaDistintaElos As Boolean, ByVal InserisciNoteElemento As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Boolean
        Try
            ' Every helper is built with the same Login, and Login.Utente is also the user the
            ' catch block logs against.
            Dim fproc As New FunzioniMagazzino(Login)
            Dim fAll As New FunzioniAllestimentiVendita(Login)
            Dim fPkList As New FunzioniPackingList(Login)
            Dim fEle As New FunzioniElementi(Login)
            Dim fcq As New FunzioniControlloQualita(Login)
            Dim feti As New FunzioniEtichette(Login)
            Dim oPlib As New FunzioniProdotti(Login)

            Dim anaCliFatt As FunzioniElementi.AnagraficaElementi
            Dim anaInte As FunzioniElementi.AnagraficaElementi

            Dim megaConsorzio As String

            ' The record loaded for DDT.IntestatarioOriginale must have a non-blank Codice.
            ' Appending "" makes a Nothing code count as blank, so an unknown holder stops the
            ' method before any row is written.
            anaCliFatt = fEle.PrelevaAnagraficaElementi(dbDataRead, DDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (anaCliFatt.Codice & "").Trim() = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            Else
                anaInte = anaCliFatt
                ' When the holder names a different ClienteFatturazione, anaInte is replaced by
                ' that record. Consorzio and Associazione on each DDT row therefore come from
                ' anaInte, while AreaManager always comes from anaCliFatt.
                If anaCliFatt.Codice <> anaCliFatt.ClienteFatturazione Then
                    anaInte = fEle.PrelevaAnagraficaElementi(dbDataRead, anaCliFatt.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    If (anaInte.Codice & "").Trim() = "" Then
                        Throw New Exception("er_Clientefatt_" & anaCliFatt.ClienteFatturazione)
                    End If
                End If
            End If

            ' recupero il mega consorzio
            megaConsorzio = fEle.RecuperaMegaConsorzio(dbDataRead, anaInte)
            ' Only Nothing counts as a failure here; any string returned, blank or not, is passed
            ' on to every inserted row.
            If megaConsorzio Is Nothing Then
                Throw New Exception("er_RecuperaMegaConsorzio_" & anaInte.Codice)
            End If

            ' hAssoRigheAll maps an allestimento row key to the new DDT row key, which is needed
            ' later to repoint packing-list rows and labels. ArrChiaviAll and ArrChiaviOrdini
            ' collect distinct allestimento and order header keys for the post-loop phases.
            Dim hAssoRigheAll As New Hashtable
            Dim ArrChiaviAll As New ArrayList
            Dim ArrChiaviOrdini As New ArrayList

            Dim arrPrel As ArrayList = Nothing
            Dim arrImballi As ArrayList = Nothing
            Dim ImballoRigaDDT As FunzioniDDTVendita.ImballoRigaDDTInTransito = Nothing

            Dim rigaallest As FunzioniAllestimentiVendita.RigaAllestimento
            Dim chiaveRigaDDT As Integer
            Dim sqlStringCKImb As String = ""
            Dim cmdCKImb As Odbc.OdbcCommand = Nothing
            Dim CKImb As String = ""
            Dim ChiaveImballoRiga As Integer
            Dim arrRigheDDT As New ArrayList

            Dim GiacLotto As FunzioniControlloQualita.GiacenzaLotto
            Dim GlInterno As FunzioniControlloQualita.GiacenzaLotto
            Dim TestataLotto As FunzioniControlloQualita.TestataLotto
            Dim ParamCLib As New FunzioniProdotti.ParametriControlloQualita
            Dim GiacProdotto As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
            Dim GiacMagActual As New FunzioniMagazzino.GiacenzaProdottoAMagazzino


            ' parameri poem
            Dim Parameters As Dictionary(Of String, String) = Utility.GetParameters("GestioneDDTVendita", "", True)

            ' These hashtables act as a per-call simulation of stock. Each lot, product or
            ' warehouse figure is read from the database once, stored here, and then decremented
            ' in memory for each row, so the negative check on a row includes all earlier rows of
            ' the same batch. ghostNegative collects one entry per negative product or product-lot
            ' pair for InserisciNotificaNegativi.
            Dim ghostNegative As New Hashtable
            Dim ghostProduct As New Hashtable
            Dim ghostGiacLotto As New Hashtable
            Dim ghostGiacLottoAgg As New Hashtable
            Dim ghostLottoTestate As New Hashtable
            Dim ghostGiacProdottoMag As New Hashtable
            Dim ghostGiacProdottoMagAgg As New Hashtable
            Dim ghostQta As New Hashtable


            ' Rows are processed in list order, and that order drives both the ghost stock totals
            ' and the sequence of imballo keys assigned.
            For Each riga As RigaDDTInTransito In RigheDDTVenditaInTransito

                ' The withdrawals are read through the transaction before the insert and handed to
                ' InserisciRigaDDTVendita. The same list is then walked again by the lot check
                ' below.
                arrPrel = fcq.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVenditaInTransito, riga.Chiave, riga.Magazzino, 0)

                ' islto la riga
                chiaveRigaDDT = InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran, DDT.Chiave, DDT.NumeroDDT, DDT.DataDDT, riga.ChiaveRigaOrdine, riga.ChiaveOrdine, DDT.Causale, riga.Magazzino, riga.CodiceIntestatario, riga.ClienteFatturazione, riga.Valuta, riga.DataConsegnaRichiesta, riga.TipoProdotto, riga.TipoRiga, riga.Prodotto, riga.UnitaMisura, riga.Quantita, riga.Prezzo, riga.Sconto1, riga.Sconto2, riga.Sconto3, riga.Sconto4, riga.Sconto5, riga.Sconto6, riga.Sconto7, riga.Sconto8, riga.Sconto9, riga.ScontoNC, riga.Riferimenti, riga.DataRiferimenti, riga.CodiceIva, riga.Peso, riga.Colli, riga.Capozona, riga.ProvvigioneCapozona, riga.Agente, riga.ProvvigioneAgente, riga.Negozio, riga.ProvvigioneNegozio, "", True, riga.Promozione, riga.DistintaBase, riga.Coupon, riga.Omaggio, False, False, ComportamentoKitElos, MemorizzaDistintaElos, False, arrPrel, False, riga.DescrizioneProdotto, anaInte.Consorzio, anaInte.Associazione, anaCliFatt.AreaManager, False, PrelieviAutomaticiLotti, 0, megaConsorzio, riga.Commessa, riga.UMVendita, riga.QuantitaVendita, riga.PrezzoVendita, False)
                ' A non-positive key means the insert failed. The key is reused for the row's
                ' imballi and notes and for the allestimento mapping.
                If chiaveRigaDDT <= 0 Then
                    Throw New Exception("er_InserisciRigaDDTVendita")
                End If

                ' ***************************************** gestione giacenza 
                If riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale AndAlso Parameters.ContainsKey("TIPONOTIFICANEGATIVI") AndAlso (Parameters("TIPONOTIFICANEGATIVI") & "").Trim <> "" AndAlso Parameters("TIPONOTIFICANEGATIVI") = 3 Then
                    ' secondo lotti
                    ' se abilita la notifica negativi su lotti 
                    ' diffalco prima quello del lotto altrimenti 
                    ' il comportamento e il precedente 
                    ParamCLib = New FunzioniProdotti.ParametriControlloQualita

                    ' Becomes True only when at least one withdrawal of this row hits a negative
                    ' lot. In that case the warehouse-level check below is skipped for this row.
                    Dim foundProduct As Boolean = False

                    ' Boolean.Parse accepts only true or false text. Any other value throws, which
                    ' ends the whole method with False.
                    If Parameters.ContainsKey("ABILITANOTIFICANEGATIVI_LOTTI") AndAlso Boolean.Parse(Parameters("ABILITANOTIFICANEGATIVI_LOTTI")) Then

                        ' Quality-control parameters are cached per trimmed product code, so a
                        ' product repeated on several rows is looked up only once.
                        If ghostProduct.ContainsKey(riga.Prodotto.Trim) Then
                            ParamCLib = DirectCast(ghostProduct(riga.Prodotto.Trim), FunzioniProdotti.ParametriControlloQualita)
                        Else
                            ' controllo che sia a lotti
                            ParamCLib = oPlib.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, riga.Prodotto.Trim)
                            ghostProduct.Add(riga.Prodotto.Trim, ParamCLib)
                        End If

                        If ParamCLib.Tracciabilita Then
                            For Each prel As FunzioniControlloQualita.Prelievo In arrPrel
                                ' Lot stock is keyed as lot header key, a dash, then warehouse.
                                ' For example, lot 40 in warehouse MAG1 becomes "40-MAG1", so the
                                ' same lot in two warehouses is tracked separately.
                                If ghostGiacLotto.ContainsKey(prel.ChiaveTestataLotto & "-" & prel.Magazzino) Then
                                    GiacLotto = DirectCast(ghostGiacLotto(prel.ChiaveTestataLotto & "-" & prel.Magazzino), FunzioniControlloQualita.GiacenzaLotto)
                                Else
                                    GiacLotto = fcq.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(dbDataRead, prel.ChiaveTestataLotto, prel.Magazzino)
                                    ghostGiacLotto.Add(prel.ChiaveTestataLotto & "-" & prel.Magazzino, GiacLotto)
                                    ' ghostGiacLottoAgg is filled only on this first load and is
                                    ' never reassigned in this method. GlInterno reads from it to
                                    ' report the lot figure in the notification entry.
                                    ghostGiacLottoAgg.Add(prel.ChiaveTestataLotto & "-" & prel.Magazzino, GiacLotto)
                                End If

                                If ghostLottoTestate.ContainsKey(prel.ChiaveTestataLotto) Then
                                    TestataLotto = DirectCast(ghostLottoTestate(prel.ChiaveTestataLotto), FunzioniControlloQualita.TestataLotto)
                                Else
                                    ' la carico per verificare le caratteristiche della testata
                                    TestataLotto = fcq.RecuperaTestataLotto(dbDataRead, prel.ChiaveTestataLotto)
                                    ' A lot header that cannot be found stops the whole
                                    ' conversion, not just this row.
                                    If TestataLotto.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataLotto_" & prel.ChiaveTestataLotto)
                                    End If
                                    ghostLottoTestate.Add(prel.ChiaveTestataLotto, TestataLotto)
                                End If

                                ' This lookup always finds an entry, because the branch above
                                ' guarantees ghostGiacLottoAgg was filled for this key.
                                GlInterno = DirectCast(ghostGiacLottoAgg(prel.ChiaveTestataLotto & "-" & prel.Magazzino), FunzioniControlloQualita.GiacenzaLotto)

                                ' Running availability for the lot. For example, with 10 available
                                ' and withdrawals of 6 and then 7 from two rows, the figure goes
                                ' to 4 and then to -3, and the second row is flagged.
                                GiacLotto.QuantitaDisponibile = GiacLotto.QuantitaDisponibile - prel.Quantita
                                ghostGiacLotto(prel.ChiaveTestataLotto & "-" & prel.Magazzino) = GiacLotto

                                ' A lot counts as negative when it has no stock record or its
                                ' availability, less each withdrawal, is below zero. Fictitious
                                ' lots are exempt from the availability test.
                                If GiacLotto.Chiave <= 0 OrElse (GiacLotto.QuantitaDisponibile < 0 AndAlso TestataLotto.TipoLotto <> FunzioniControlloQualita.TipoLotto.Fittizio) Then
                                    ' Negative lots are keyed by trimmed product, a dash and lot
                                    ' header key. Several rows or withdrawals hitting the same
                                    ' pair therefore merge into one entry instead of several.
                                    If ghostNegative.ContainsKey(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) Then
                                        ' Field 4 holds the accumulated quantity. For example, if
                                        ' the entry already holds 5 and this withdrawal takes 3,
                                        ' field 4 becomes 8. The first entry for a key stores that
                                        ' withdrawal's quantity.
                                        Dim oldQuantita As Decimal = Decimal.Parse(ghostNegative(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto).split(";")(4))
                                        ' Entry layout separated by semicolons: product,
                                        ' warehouse, internal lot, lot availability from
                                        ' ghostGiacLottoAgg, accumulated withdrawn quantity, and
                                        ' the source tag giacenzalotto. InserisciNotificaNegativi
                                        ' receives these strings as they are.
                                        ghostNegative(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) = riga.Prodotto & ";" & riga.Magazzino & ";" & GiacLotto.LottoInterno & ";" & GlInterno.QuantitaDisponibile & ";" & (prel.Quantita + oldQuantita) & ";giacenzalotto"
                                    Else
                                        ghostNegative.Add(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto, riga.Prodotto & ";" & riga.Magazzino & ";" & GiacLotto.LottoInterno & ";" & GlInterno.QuantitaDisponibile & ";" & prel.Quantita & ";giacenzalotto")
                                    End If
                                    ' Marks the row as already reported at lot level, so it gets
                                    ' no warehouse-level entry.
                                    foundProduct = True
                                End If

                                ghostGiacLotto(prel.ChiaveTestataLotto & "-" & prel.Magazzino) = GiacLotto

                                ' The counter adds the row's full Quantita for each of its
                                ' withdrawals on this product-lot key, not the withdrawal
                                ' quantity.
                                If ghostQta.ContainsKey((riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto)) Then
                                    ghostQta(riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto) += riga.Quantita
                                Else
                                    ghostQta.Add((riga.Prodotto.Trim & "-" & prel.ChiaveTestataLotto), riga.Quantita)
                                End If

                            Next

                        End If

                    End If

                    ' Reached for all Normale rows whose lots did not go negative. That includes
                    ' rows without lot tracking and cases where lot notification is disabled.
                    If Not foundProduct Then
                        GiacProdotto = New FunzioniMagazzino.GiacenzaProdottoAMagazzino
                        GiacMagActual = New FunzioniMagazzino.GiacenzaProdottoAMagazzino

                        ' Warehouse stock is keyed as warehouse, a dash, then trimmed product.
                        ' Like the lot cache, the Agg copy is written only at first load.
                        If ghostGiacProdottoMag.ContainsKey(riga.Magazzino & "-" & riga.Prodotto.Trim) Then
                            GiacProdotto = DirectCast(ghostGiacProdottoMag(riga.Magazzino & "-" & riga.Prodotto.Trim), FunzioniMagazzino.GiacenzaProdottoAMagazzino)
                        Else
                            ' recupero la giacenza del prodotto
                            GiacProdotto = fproc.RecuperaGiacenzaProdotto(dbDataRead, riga.Magazzino, riga.Prodotto.Trim(), Nothing, Nothing, Nothing, False)
                            ghostGiacProdottoMag.Add(riga.Magazzino & "-" & riga.Prodotto.Trim, GiacProdotto)
                            ghostGiacProdottoMagAgg.Add(riga.Magazzino & "-" & riga.Prodotto.Trim, GiacProdotto)
                        End If

                        ' The running warehouse figure drops by each row's quantity. For example,
                        ' 7 on hand and two rows of 4 and 6 give 3 and then -3.
                        GiacProdotto.Quantita = GiacProdotto.Quantita - riga.Quantita
                        GiacMagActual = DirectCast(ghostGiacProdottoMagAgg(riga.Magazzino & "-" & riga.Prodotto.Trim), FunzioniMagazzino.GiacenzaProdottoAMagazzino)

                        ghostGiacProdottoMag(riga.Magazzino & "-" & riga.Prodotto.Trim) = GiacProdotto

                        ' The total per trimmed product adds up across all warehouses and rows
                        ' that reach this branch. This total becomes field 4 of the
                        ' warehouse-level entry.
                        If ghostQta.ContainsKey(riga.Prodotto.Trim()) Then
                            ghostQta(riga.Prodotto.Trim()) += riga.Quantita
                        Else
                            ghostQta.Add(riga.Prodotto.Trim(), riga.Quantita)
                        End If

                        ' With the example above, the second row creates or overwrites the
                        ' product's entry. Field 3 is taken from ghostGiacProdottoMagAgg and field
                        ' 4 is 10, the sum of both rows.
                        If GiacProdotto.Quantita < 0 Then

                            Dim qtagiac As Decimal = 0

                            If ghostQta.ContainsKey(riga.Prodotto.Trim()) Then
                                qtagiac = ghostQta(riga.Prodotto.Trim())
                            End If

                            If ghostNegative.ContainsKey(riga.Prodotto.Trim()) Then
                                ' The key is the product alone, so a later negative row replaces
                                ' the whole string rather than adding to it. That row's warehouse
                                ' is the one reported.
                                ghostNegative(riga.Prodotto.Trim()) = riga.Prodotto & ";" & riga.Magazzino & ";;" & GiacMagActual.Quantita & ";" & qtagiac & ";giacenzamagazzino"
                            Else
                                ghostNegative.Add(riga.Prodotto.Trim(), riga.Prodotto & ";" & riga.Magazzino & ";;" & GiacMagActual.Quantita & ";" & qtagiac & ";giacenzamagazzino")
                            End If

                        End If

                    End If

                    ' ***************************************** 

                End If

                ' inserisco l'imballo della riga
                Dim ChiaveImballoCorrente As Integer = 0
                ' conttesta is the imballo header number passed to InserisciImballoRigaDDT. It
                ' restarts at 1 for each row and is recomputed only when the imballo key changes.
                Dim conttesta As Integer = 1

                ' inserisco l'imballo della riga
                arrImballi = RecuperaImballiRigaDDTInTransito(DBdata, DBdataTran, riga.Chiave)
                ' Imballi are read inside the transaction, before the row is deleted below,
                ' because they are fetched by that row's key.
                For Each ImballoRigaDDT In arrImballi
                    ' gestisco l'impostazione dell'imballo per ogni testata
                    If ChiaveImballoCorrente <> ImballoRigaDDT.ChiaveImballo Then
                        sqlStringCKImb = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ddtven_rows_imb"
                        cmdCKImb = New Odbc.OdbcCommand(sqlStringCKImb, DBdata, DBdataTran)

                        ' The MAX query runs on DBdata within DBdataTran. On an empty table it
                        ' returns no value, which the concatenation turns into "", so conttesta
                        ' keeps its current value (1 at the start of each row).
                        CKImb = cmdCKImb.ExecuteScalar() & ""

                        If CKImb.Trim() <> "" Then
                            conttesta = Integer.Parse(CKImb) + 1
                        End If
                    End If

                    'inserisco l'imballo alla riga in transito
                    ChiaveImballoRiga = InserisciImballoRigaDDT(dbDataRead, DBdata, DBdataTran, chiaveRigaDDT, DDT.Chiave, conttesta, ImballoRigaDDT.CodiceGruppoImballi, ImballoRigaDDT.CodiceComponente, ImballoRigaDDT.QuantitaImballi, ImballoRigaDDT.CapacitaImballo, ImballoRigaDDT.QuantitaAssegnata, ImballoRigaDDT.ScaricoComponente, ImballoRigaDDT.MultiploArrotondamento, ImballoRigaDDT.TipoComponente, DDT.NumeroDDT, DDT.DataDDT, DDT.IntestatarioOriginale)
                    ' A non-positive key from the insert aborts the whole batch.
                    If ChiaveImballoRiga <= 0 Then
                        Throw New Exception("er_InserisciImballoRigaDDT")
                    End If

                    ChiaveImballoCorrente = ImballoRigaDDT.ChiaveImballo
                Next

                ' inserisco le note della riga
                For Each nota As FunzioniCommenti.Nota In riga.ListaNote
                    ' Each note keeps its own TIPONOTA, RIPORTASUDDT and RIPORTASUFATTURA codes on
                    ' the new DDT row.
                    If Not InserisciNotaRigaDDT(DBdata, DBdataTran, chiaveRigaDDT, DDT.Chiave, nota.pa, nota.CampiCodice("TIPONOTA"), nota.CampiCodice("RIPORTASUDDT"), nota.CampiCodice("RIPORTASUFATTURA")) Then
                        Throw New Exception("er_InserisciNotaRigaDDT")
                    End If
                Next

                ' elimino la riga in transito perchè è passata in ddt
                If Not EliminaRigaDDTVenditaInTransito(dbDataRead, DBdata, DBdataTran, riga.Chiave) Then
                    ' Deleting happens only after the row, its imballi and its notes exist on the
                    ' DDT, all within the same transaction.
                    Throw New Exception("er_EliminaRigaDDTVenditaInTransito")
                End If


                ' Only Normale rows linked to an allestimento row release stock. The allestimento
                ' row is re-read, and its quantity is taken off the InAllestimento stock on its
                ' own warehouse and product, dated with the DDT date. For example, a quantity of
                ' 12 posts -12.
                If riga.ChiaveRigaAllestimento > 0 AndAlso riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                    rigaallest = fAll.RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, riga.ChiaveRigaAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If rigaallest.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & riga.ChiaveRigaAllestimento)
                    End If

                    ' scarico la giacenza in allestimento
                    If Not fproc.AggiornaGiacenzaProdotto(DBdata, DBdataTran, rigaallest.Magazzino, rigaallest.Prodotto, rigaallest.Quantita * -1, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, True, DDT.DataDDT) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto_DakRigaAll_" & rigaallest.Chiave)
                    End If
                End If


                ' salvo l'accoppiamento tra chiave riga allestimento e chiave riga DDT Vendita
                If riga.ChiaveRigaAllestimento > 0 Then
                    ' Hashtable.Add throws on a duplicate key, so two input rows pointing to the
                    ' same allestimento row make the whole call return False.
                    hAssoRigheAll.Add(riga.ChiaveRigaAllestimento, chiaveRigaDDT)
                End If

                ' lista di donde tirare fuori, alla fine , i clienti consegna , le note e le date di consegna che andranno a tabelle
                If riga.ChiaveAllestimento > 0 AndAlso Not ArrChiaviAll.Contains(riga.ChiaveAllestimento) Then
                    ' ArrayList.Contains keeps each allestimento header key once, so the
                    ' per-header work below runs once per header.
                    ArrChiaviAll.Add(riga.ChiaveAllestimento)
                End If

                ' chiavi ordini
                If riga.ChiaveOrdine > 0 AndAlso Not ArrChiaviOrdini.Contains(riga.ChiaveOrdine) Then
                    ' Order header keys are likewise kept unique, so each order's header progress
                    ' and notes are handled once.
                    ArrChiaviOrdini.Add(riga.ChiaveOrdine)
                End If

                ' chiavi ordini passati da allestimento
                If riga.ChiaveAllestimento > 0 AndAlso riga.ChiaveOrdine > 0 AndAlso Not arrRigheDDT.Contains(riga.ChiaveOrdine) Then
                    ' Despite its name, arrRigheDDT holds order keys reached through an
                    ' allestimento. It is used only to filter order notes below.
                    arrRigheDDT.Add(riga.ChiaveOrdine)
                End If
            Next


            ' recupero e aggiorno la testata della distinta di carico
            Dim strTemp2 As String = ""
            Dim testataPkList As FunzioniPackingList.TestataPackingList = Nothing
            Dim righeTestataPkList As ArrayList = Nothing
            Dim rigaPkList As FunzioniPackingList.RigaPackingList
            Dim ralle As String
            Dim etichetteTestata As ArrayList = Nothing
            Dim etichetta As FunzioniEtichette.Etichetta

            ' ralle is a String, so each collected key is converted to text here. That is also the
            ' form in which it is joined into strTemp2 and used in error messages.
            For Each ralle In ArrChiaviAll
                ' aggiorno la distinta di carico solo se il DDT va a riferimento 

                testataPkList = fPkList.RecuperaPackingListDaChiaveAllestimento(DBdata, DBdataTran, ralle)
                ' An allestimento without a packing list skips straight to the labels step.
                If testataPkList.Chiave > 0 Then
                    righeTestataPkList = fPkList.RecuperaRighePackingList(DBdata, DBdataTran, testataPkList.Chiave, "")
                    For Each rigaPkList In righeTestataPkList
                        ' aggiorno le righe
                        chiaveRigaDDT = hAssoRigheAll(rigaPkList.ChiaveRigaAllestimento)
                        ' The new DDT row key comes from hAssoRigheAll. A packing-list row whose
                        ' allestimento row was not in this batch gets no match, so Nothing, which
                        ' is stored here as 0.
                        If Not fPkList.ModificaRiferimentiRigaPackingList(DBdata, DBdataTran, rigaPkList.Chiave, 0, 0, TelnoVan.TelnoVan.TipoDDT.VenditaTestata, DDT.Chiave, chiaveRigaDDT) Then
                            Throw New Exception("er_ModificaRiferimentiRigaPackingListDaAllestimentoADDT")
                        End If
                    Next

                    ' The packing-list header is repointed to this DDT's key, number and date once
                    ' all its rows are done.
                    If Not fPkList.ModificaRiferimentiTestataPackingList(DBdata, DBdataTran, testataPkList.Chiave, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.VenditaTestata, DDT.Chiave, DDT.NumeroDDT, DDT.DataDDT) Then
                        Throw New Exception("er_ModificaRiferimentiTestataPackingListDaAllestimentoADDT")
                    End If

                End If


                ' aggiorno la tabella delle etichette
                etichetteTestata = feti.RecuperaEtichette_DaTestataRiferimento(FunzioniEtichette.TipoRiferimento.AllestimentiVendita, ralle)
                ' Labels attached to the allestimento are moved to the DDTVendita reference type,
                ' using the same row mapping as the packing list.
                For Each etichetta In etichetteTestata
                    ' aggiorno le righe
                    chiaveRigaDDT = hAssoRigheAll(etichetta.ChiaveRigaRiferimento)

                    ' modifico i riferimenti 
                    If Not feti.ModificaRiferimentiEtichetta(DBdata, DBdataTran, etichetta.Chiave, FunzioniEtichette.TipoRiferimento.DDTVendita, chiaveRigaDDT, DDT.Chiave) Then
                        Throw New Exception("er_ModificaRiferimentiEtichetta")
                    End If

                Next

                ' aggiorno l'avanzamento della testata dell'allestimento di vendita
                If Not fAll.AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(dbDataRead, DBdata, DBdataTran, ralle, DDT.Chiave, DDT.DataDDT, False) Then
                    ' Progress is updated once per allestimento header, after its packing list and
                    ' labels now point to the DDT.
                    Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita_KALL_" & ralle & "_KDDT_" & DDT.Chiave)
                End If

                ' Builds a comma list of allestimento keys. For example, 101 and 105 give
                ' "101,105" after the trailing comma is trimmed below.
                strTemp2 &= ralle & ","
            Next

            ' Only the final comma is removed. An empty batch of allestimenti leaves strTemp2 as
            ' "".
            If strTemp2.Length > 0 AndAlso strTemp2.EndsWith(",") Then
                strTemp2 = strTemp2.TrimEnd(",")
            End If


            ' aggiorno l'avanzamento delle righe degli ordini
            Dim fOV As New FunzioniOrdiniVendita(Login)
            ' A second pass over all input rows updates the order-row progress. It runs after
            ' every row has been inserted, so the progress counts all of this batch.
            For Each rigadtrans As RigaDDTInTransito In RigheDDTVenditaInTransito
                If rigadtrans.ChiaveRigaOrdine > 0 Then
                    If Not fOV.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, rigadtrans.ChiaveRigaOrdine, False) Then
                        Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & rigadtrans.ChiaveRigaOrdine)
                    End If
                End If
            Next

            ' aggiorno la testata dell'ordine
            Dim strTemp3 As String = ""
            ' Each order header is updated once. strTemp3 collects the same keys as a comma list,
            ' in the same way as strTemp2.
            If ArrChiaviOrdini.Count > 0 Then
                For Each rordine As Integer In ArrChiaviOrdini
                    strTemp3 &= rordine & ","
                    If Not fOV.AggiornaAvanzamentoBollettazioneTestataOrdineVendita(DBdata, DBdataTran, rordine) Then
                        Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita")
                    End If
                Next
            End If

            If strTemp3.Length > 0 AndAlso strTemp3.EndsWith(",") Then
                strTemp3 = strTemp3.TrimEnd(",")
            End If


            ' The two comma lists, orders and then allestimenti, are passed to
            ' InserisciNoteTestataDaElemento together with the DDT holder.
            If InserisciNoteElemento Then
                ' inserire note nelle note
                If Not Me.InserisciNoteTestataDaElemento(DBdata, DBdataTran, DDT.Chiave, DDT.IntestatarioOriginale, strTemp3, strTemp2) Then
                    Throw New Exception("er_InserisciNoteTestataDaElemento_" & DDT.IntestatarioOriginale)
                End If
            End If

            ' recupero e riporto le note sulla testata allestimento
            Dim NoteTestataal As ArrayList = Nothing
            ' A Nothing result, unlike an empty list, is treated as a failure for that
            ' allestimento header.
            For Each kall As Object In ArrChiaviAll
                NoteTestataal = fAll.RecuperaNoteTestataAllestimentoVendita(DBdata, DBdataTran, kall, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                If NoteTestataal Is Nothing Then
                    Throw New Exception("er_RecuperaNoteTestataOrdineVendita_" & kall)
                End If
                For Each nota As FunzioniCommenti.Nota In NoteTestataal
                    ' Only notes whose RIPORTADDTVEN code is true are copied to the DDT header.
                    ' Their other flags are passed through unchanged.
                    If nota.CampiCodice("RIPORTADDTVEN") Then
                        If Not Me.InserisciNotaTestataDDTVendita(DBdata, DBdataTran, DDT.Chiave, nota.pa, nota.CampiCodice("POSIZIONE"), nota.CampiCodice("RIPORTADDTVEN"), nota.CampiCodice("ARGOMENTONOTA"), nota.CampiCodice("DATASCADENZA"), nota.CampiCodice("TIPONOTA"), nota.Chiave, nota.CampiCodice("RIPORTAPKLIST"), nota.CampiCodice("RIPORTAFATVEN"), nota.CampiCodice("RIPORTADOCTRA")) Then
                            Throw New Exception("er_InserisciNotaTestataAllestimentoVendita_" & DDT.Chiave)
                        End If
                    End If
                Next

            Next

            ' recupero e riporto le note sullo ordine
            Dim NoteTestata As ArrayList = Nothing
            ' Order notes are read in Html mode, while allestimento notes above are read in
            ' TextBox mode.
            For Each kord As Object In ArrChiaviOrdini
                NoteTestata = fOV.RecuperaNoteTestataOrdineVendita(DBdata, DBdataTran, kord, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
                If NoteTestata Is Nothing Then
                    Throw New Exception("er_RecuperaNoteTestataOrdineVendita_" & kord)
                End If

                For Each nota As FunzioniCommenti.Nota In NoteTestata
                    ' Flagged notes of an order that did not come through an allestimento are
                    ' always copied. For an order reached through an allestimento, notes flagged
                    ' RIPORTAALLVEN are skipped and the rest are copied.
                    If nota.CampiCodice("RIPORTADDTVEN") AndAlso (Not arrRigheDDT.Contains(kord) OrElse Not nota.CampiCodice("RIPORTAALLVEN")) Then
                        If Not Me.InserisciNotaTestataDDTVendita(DBdata, DBdataTran, DDT.Chiave, nota.pa, nota.CampiCodice("POSIZIONE"), nota.CampiCodice("RIPORTADDTVEN"), nota.CampiCodice("ARGOMENTONOTA"), nota.CampiCodice("DATASCADENZA"), nota.CampiCodice("TIPONOTA"), nota.Chiave, nota.CampiCodice("RIPORTAPKLIST"), nota.CampiCodice("RIPORTAFATVEN"), nota.CampiCodice("RIPORTADOCTRA")) Then
                            Throw New Exception("er_InserisciNotaTestataAllestimentoVendita_" & DDT.Chiave)
                        End If
                    End If
                Next

            Next

            ' The header is rebuilt after all rows, imballi and notes exist.
            ' RicalcolaAutoPesiColli is passed through to that rebuild.
            If AggiornaTestataDDT Then
                ' ricostruisco gli aspetti fisici della testata
                If Not AggiornaTestataDDTVendita(DBdata, DBdataTran, DDT.Chiave, RicalcolaAutoPesiColli, False) Then
                    Throw New Exception("er_AggiornaTestataDDTVendita")
                End If
            End If

            ' gestione delle notifiche
            If ghostNegative.Count > 0 Then
                ' All negative-stock entries gathered across the batch go out in one call,
                ' together with the DDT and the same parameters.
                If Not InserisciNotificaNegativi(dbDataRead, DBdata, DBdataTran, ghostNegative, DDT, Parameters) Then
                    Throw New Exception("er_InserisciNotificaNegativi")
                End If
            End If


            If ArrChiaviOrdini.Count > 0 Then
                ' Runs only when the batch touched at least one order and the parameter parses as
                ' true. A non-boolean value throws and makes the method return False.
                If Parameters.ContainsKey("INVIANOTIFICAEVASIONIPARZIALI") AndAlso Boolean.Parse(Parameters("INVIANOTIFICAEVASIONIPARZIALI")) Then
                    If Not InserisciNotificaEvasioniParziali(dbDataRead, DBdata, DBdataTran, ArrChiaviOrdini, DDT, Parameters) Then
                        Throw New Exception("er_InserisciNotificaEvasioniParziali")
                    End If
                End If
            End If
            ' Reached only when no step threw.
            DaRigheInTranstitoARigheDDT = True

        Catch ex As Exception
            ' Every failure, including the er_ messages raised above, ends here. The method does
            ' not commit or roll back DBdataTran, so rows already written stay in the caller's
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            DaRigheInTranstitoARigheDDT = False
        End Try
    End Function


End Class
