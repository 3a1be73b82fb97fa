' Moves "in transit" fitting rows into real rows of a sales fitting header, inside a connection
' and transaction supplied by the caller. For each transit row it inserts the real row and reads
' back that row's packaging components. It adds up the quantities of components whose product type
' matches the configured packaging type, then deletes the transit row. After the loop it
' recomputes the header, optionally sets the shipping date to the earliest valid order-line
' shipping date, and inserts one weight/volume/pallet record per packaging product. A second
' method runs the header update in its own connection and transaction.
Imports TelnoVan

Partial Public Class FunzioniAllestimentiVendita

#Region "Funzioni righe in transito"

    ''' <summary>
    ''' Returns True only if every step succeeds. Any failure throws inside the method and is
    ''' logged, and the method then returns False. It never commits or rolls back, so the caller
    ''' owns the transaction and must roll it back on False. DBdataRead serves the customer lookup,
    ''' the product lookups and the weight conversion. DBdata with DBdataTran serves all reads and
    ''' writes of fitting rows, header and order lines. ModalitaNoOrd is passed on both when the
    ''' transit rows are read and when they are deleted.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheAllestimento(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                         ChiaveAllestimento As Integer, ListaChiaviRigheAllInTransito As String,
                                                         AggiornaTestataAllestimento As Boolean, AggiornaAvenazamentoTestataOrdine As Boolean, ModalitaNoOrd As Boolean) As Boolean
        Try
            Dim objFunzioniProdotti As New FunzioniProdotti(Me.Login)
            Dim objFunzioniPackingList As New FunzioniPackingList(Me.Login)
            Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Me.Login)

            ' Reads the fitting module's parameters. CALCOLA_AUTO_DATA_SPED turns on automatic
            ' shipping date calculation. A missing key or a value Boolean.TryParse rejects gives
            ' False: " true " trims and parses to True, while "1" fails and stays False.
            Dim Parametro As Dictionary(Of String, String) = Utility.GetParameters("GestioneAllestimentiVendita", "", True)
            Dim CalcolaDataSpedAuto As Boolean = If(Parametro.ContainsKey("CALCOLA_AUTO_DATA_SPED") AndAlso Boolean.TryParse(Parametro("CALCOLA_AUTO_DATA_SPED").Trim(), CalcolaDataSpedAuto), CalcolaDataSpedAuto, False)

            ' The header is read through the caller's transaction, so it reflects uncommitted
            ' changes made earlier in the same transaction.
            Dim DatiTestata As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)

            ' A non-positive key means the header was not found. The whole move stops before any
            ' row is touched.
            If DatiTestata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)
            End If

            ' Date.MaxValue marks that no order-line shipping date has been found yet. The loop
            ' keeps the smallest date seen, and the value is written only if it moved away from
            ' this marker.
            Dim DataMassimaSpedizione As Date = Date.MaxValue

            Dim objFunzioniElementi As New FunzioniElementi(Me.Login)
            ' The header's customer is read with every optional part turned off. Its only use here
            ' is to require a non-blank code; a blank code aborts the method.
            Dim objCliente As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, DatiTestata.Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (objCliente.Codice & "").Trim = "" Then
                Throw New Exception("er_objCliente_" & DatiTestata.Intestatario)
            End If

            ' ''''''''''''''''''''''''''''''''''''''''''''''''' Parametri '''''''''''''''''''''''''''''''''''''''''''''''''
            '**** Tipo INterno del prodotto relativo alla riga INtestatario di imballaggio
            Dim TipoProdImballoDaRigaImballo As String = "IM"
            ' The default "IM" is replaced only when the company parameter exists and is non-blank
            ' after trimming. The stored value is kept untrimmed, but the comparison further down
            ' trims both sides.
            If Me.Login.ParametriAziendali.ContainsKey("TIPOPRODOTTIIMBALLO") Then
                If (Me.Login.ParametriAziendali("TIPOPRODOTTIIMBALLO") & "").trim() <> "" Then
                    TipoProdImballoDaRigaImballo = Me.Login.ParametriAziendali("TIPOPRODOTTIIMBALLO")
                End If
            End If
            ' ''''''''''''''''''''''''''''''''''''''''''''''''' Parametri '''''''''''''''''''''''''''''''''''''''''''''''''

            '#### Variabili
            Dim dctProdottiImballoUsatiConPesoVolume As New Dictionary(Of String, FunzioniProdotti.Prodotto)
            ' Both dictionaries are keyed by the trimmed component code and live across all
            ' transit rows. The first caches product records so each code is read once. The second
            ' sums packaging quantities, so a box used by several rows yields a single total.
            Dim dctQtaProdottiImballoUsatiConPesoVolume As New Dictionary(Of String, Decimal)
            Dim ListaImballiRigaAll As ArrayList = Nothing
            Dim objImballoAll As New ImballoRigaAllestimento()
            Dim objProdottoPeso As New FunzioniProdotti.Prodotto()
            '#### Variabili

            Dim ListaRigheInTransito As ArrayList = RecuperaRigheAllestimentoInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheAllInTransito, ModalitaNoOrd)
            ' Each transit row is fully handled (insert, packaging tally, delete) before the next
            ' one. A failure part way leaves earlier rows already moved within the caller's
            ' transaction.
            For Each RigaAllInTransito As RigaAllestimentoInTransito In ListaRigheInTransito

                ' Delivery date choice: a positive date on the transit row wins. A zero falls back
                ' to the header's date when that is positive. Any other case stays 0. For example,
                ' a row with 0 under a header with a positive date takes the header's value, while
                ' a negative row value keeps 0.
                Dim DataConsegna As Integer = 0
                If RigaAllInTransito.DataConsegnaRichiesta > 0 Then
                    DataConsegna = RigaAllInTransito.DataConsegnaRichiesta
                ElseIf RigaAllInTransito.DataConsegnaRichiesta = 0 AndAlso DatiTestata.DataConsegna > 0 Then
                    DataConsegna = DatiTestata.DataConsegna
                End If

                ' The shipping date is gathered only when the parameter is on and the transit row
                ' points to both an order and an order line with positive keys.
                If CalcolaDataSpedAuto Then
                    If RigaAllInTransito.ChiaveOrdine > 0 AndAlso RigaAllInTransito.ChiaveRigaOrdine > 0 Then
                        Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine = objFunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, RigaAllInTransito.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        ' A negative key from the order-line lookup is treated as not found and
                        ' aborts the whole move.
                        If RigaOrdine.Chiave < 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineVendita_" & RigaAllInTransito.ChiaveRigaOrdine)
                        End If
                        ' DataShipping is held as a yyyyMMdd string. Lines whose value
                        ' Utility.IsDate rejects are ignored. If a parsed date is earlier than the
                        ' current minimum, it replaces that minimum.
                        If Utility.IsDate(RigaOrdine.DataSpedizione) Then
                            If DataMassimaSpedizione > Date.ParseExact(RigaOrdine.DataSpedizione, "yyyyMMdd", Nothing) Then
                                DataMassimaSpedizione = Date.ParseExact(RigaOrdine.DataSpedizione, "yyyyMMdd", Nothing)
                            End If
                        End If
                    End If
                End If

                '##### Inserisco effettivamente la riga di allestimento vera e propria
                Dim KRigaAllestimento As Integer = InserisciRigaAllestimento(DBdata, DBdataTran, DatiTestata.Chiave, DatiTestata.NumeroAllestimento, DatiTestata.DataAllestimento,
                                                                                                          RigaAllInTransito.CodiceElemento, RigaAllInTransito.ClienteFatturazione, DataConsegna,
                                                                                                          RigaAllInTransito.CausaleVendita, RigaAllInTransito.Magazzino, RigaAllInTransito.Valuta,
                                                                                                          RigaAllInTransito.TipoProdotto, RigaAllInTransito.TipoRiga, RigaAllInTransito.Prodotto, RigaAllInTransito.UnitaMisura,
                                                                                                          RigaAllInTransito.Quantita, RigaAllInTransito.Prezzo,
                                                                                                          RigaAllInTransito.Sconto1, RigaAllInTransito.Sconto2, RigaAllInTransito.Sconto3, RigaAllInTransito.Sconto4, RigaAllInTransito.Sconto5, RigaAllInTransito.Sconto6, RigaAllInTransito.Sconto7, RigaAllInTransito.Sconto8, RigaAllInTransito.Sconto9, RigaAllInTransito.ScontoNC,
                                                                                                          RigaAllInTransito.Riferimenti, RigaAllInTransito.DataRiferimenti,
                                                                                                          RigaAllInTransito.ChiavePadre, RigaAllInTransito.CodiceIva,
                                                                                                          RigaAllInTransito.ChiaveOrdine, RigaAllInTransito.ChiaveRigaOrdine,
                                                                                                          RigaAllInTransito.Promozione, RigaAllInTransito.DistintaBase, RigaAllInTransito.Coupon, RigaAllInTransito.Omaggio,
                                                                                                          False, AggiornaAvenazamentoTestataOrdine,
                                                                                                          RigaAllInTransito.DescrizioneProdotto, RigaAllInTransito.TipoConfezione, False, 0,
                                                                                                          RigaAllInTransito.Commessa, RigaAllInTransito.UMVendita, RigaAllInTransito.QuantitaVendita, RigaAllInTransito.Prezzo)
                ' InserisciRigaAllestimento returns the new row key. A non-positive key is treated
                ' as failure. The new row carries the delivery date chosen above, and
                ' AggiornaAvenazamentoTestataOrdine is passed through to it.
                If KRigaAllestimento <= 0 Then
                    Throw New Exception("er_InserisciRigaAllestimento")
                End If
                '##### Inserisco effettivamente la riga di allestimento vera e propria

                '################################| Gestione allestimento Imballi |################################
                ListaImballiRigaAll = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, KRigaAllestimento)
                ' Packaging rows are read for the row just inserted, through the same transaction.
                ' Nothing or an empty list skips the tally for this row.
                If (ListaImballiRigaAll IsNot Nothing) AndAlso (ListaImballiRigaAll.Count > 0) Then
                    For Each objImballoRigaAll As ImballoRigaAllestimento In ListaImballiRigaAll

                        objImballoAll = objImballoRigaAll

                        ' Packaging rows with a blank component code are ignored entirely.
                        If (objImballoAll.CodiceComponente & "").Trim() <> "" Then
                            ' The product is read from the cache when present. Otherwise it is
                            ' loaded through DBdataRead, and a blank code aborts the move. Only a
                            ' successful load is added to the cache, so every cached entry is a
                            ' valid product.
                            If dctProdottiImballoUsatiConPesoVolume.ContainsKey((objImballoAll.CodiceComponente & "").Trim()) Then
                                objProdottoPeso = dctProdottiImballoUsatiConPesoVolume.Item((objImballoAll.CodiceComponente & "").Trim())
                            Else
                                objProdottoPeso = objFunzioniProdotti.PrelevaProdotto(DBdataRead, objImballoAll.CodiceComponente, False, False)
                                If (objProdottoPeso.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaProdotto_" & objImballoAll.CodiceComponente)
                                End If
                                dctProdottiImballoUsatiConPesoVolume.Add((objImballoAll.CodiceComponente & "").Trim(), objProdottoPeso)
                            End If

                            ' Only components whose product type equals the packaging type are
                            ' tallied, trimmed on both sides and compared case-insensitively.
                            ' Other products stay cached but add nothing.
                            If (objProdottoPeso.TipoProdotto & "").Trim().Equals((TipoProdImballoDaRigaImballo & "").Trim(), StringComparison.InvariantCultureIgnoreCase) Then

                                ' Quantities are summed per code. Two rows each using 3 of the
                                ' same box give a total of 6.
                                If dctQtaProdottiImballoUsatiConPesoVolume.ContainsKey((objImballoAll.CodiceComponente & "").Trim()) Then
                                    dctQtaProdottiImballoUsatiConPesoVolume((objImballoAll.CodiceComponente & "").Trim()) += objImballoAll.QuantitaImballi
                                Else
                                    dctQtaProdottiImballoUsatiConPesoVolume.Add((objImballoAll.CodiceComponente & "").Trim(), objImballoAll.QuantitaImballi)
                                End If
                            End If

                        End If

                    Next
                End If
                '################################| Gestione allestimento Imballi |################################

                '#### Elimino RigaAllestimento in transito
                If Not (Me.EliminaRigaAllestimentoInTransito(DBdata, DBdataTran, RigaAllInTransito.Chiave, False, ModalitaNoOrd)) Then
                    ' The transit row is deleted only after its real row and packaging were
                    ' handled. A failed delete aborts the move, so a transit row is never dropped
                    ' without its real row having been written in the same transaction.
                    Throw New Exception("er_EliminaRigaAllestimentoInTransito_" & RigaAllInTransito.Chiave)
                End If
                '#### Elimino RigaAllestimento in transito
            Next

            ' The header is recomputed once, after all rows are in. The last flag is True only
            ' when the header read at the start had zero theoretical pallets.
            Me.AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, False, True, If(DatiTestata.PalletTeorici = 0, True, False))

            '#################################################################################################################################
            '######################################################### DataSpedizione ########################################################
            If CalcolaDataSpedAuto AndAlso (DataMassimaSpedizione <> Date.MaxValue) Then
                ' The shipping date is written only when auto calculation is on and at least one
                ' valid order-line date was found. Every other field is passed from DatiTestata as
                ' read again after the header totals were recomputed.
                DatiTestata = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)
                ' The header is read again so the shipping-date update does not overwrite the
                ' totals just recomputed with the values from the first read.
                If DatiTestata.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)
                End If
                ' Uses the overload that takes the caller's connection and transaction, so this
                ' change commits or rolls back together with the moved rows. The earliest
                ' order-line date is passed as the shipping date.
                If Not (Me.ModificaTestataAllestimentoVendita(DBdata, DBdataTran, DatiTestata.Chiave, DatiTestata.NumeroAllestimento,
                                                      DatiTestata.Intestatario, DatiTestata.Causale, DatiTestata.Valuta,
                                                      DatiTestata.IndirizzoAlternativo, DatiTestata.ModalitaPagamento, DatiTestata.ModalitaConsegna, DatiTestata.ModalitaSpedizione,
                                                      DatiTestata.DataConsegna, DatiTestata.Vettore, DatiTestata.TipoSped, DatiTestata.ScontoPagamento, DataMassimaSpedizione,
                                                      DatiTestata.DettagliRitiro, DatiTestata.AspettoBeni1, DatiTestata.AspettoBeni2, DatiTestata.Rotta,
                                                      DatiTestata.ColliSfusi, DatiTestata.Pallet, DatiTestata.TotaleColli, DatiTestata.PesoNetto, DatiTestata.PesoLordo, DatiTestata.PesoPallet, DatiTestata.TotaleVolume, DatiTestata.PalletTeorici)) Then
                    Throw New Exception("er_ModificaTestataAllestimentoVendita")
                End If
            End If
            '######################################################### DataSpedizione ########################################################
            '#################################################################################################################################

            '###########################################################################|
            '#################################### Pesi Volumi Pallet ###################|
            '###########################################################################|
            For Each kvpProd As KeyValuePair(Of String, Decimal) In dctQtaProdottiImballoUsatiConPesoVolume

                ' This lookup cannot miss, because a code enters the quantity dictionary only
                ' after its product has been cached.
                objProdottoPeso = dctProdottiImballoUsatiConPesoVolume((kvpProd.Key & "").Trim())

                Dim Mag_Quantita As Decimal = kvpProd.Value
                ' The weight is converted from the product's own weight unit by
                ' Utility.ConversionePesoProdotti. The volume is passed unchanged.
                Dim Mag_Peso As Decimal = Utility.ConversionePesoProdotti(DBdataRead, objProdottoPeso.UnitaMisuraPeso, objProdottoPeso.Peso)
                Dim Mag_Volume As Decimal = objProdottoPeso.Volume

                ' One record per packaging code, with the summed quantity and the product's
                ' dimensions, is attached to this fitting as a sales fitting document. A
                ' non-positive return aborts the move.
                If objFunzioniPackingList.InserisciPesiVolumiPallet(DBdataRead, DBdata, DBdataTran,
                                                                    ChiaveAllestimento, FunzioniPackingList.DocPesiVolumiPallet.AllestimentoVendita,
                                                                    objProdottoPeso.Codice, Mag_Quantita, objProdottoPeso.DimensioniLun, objProdottoPeso.DimensioniLar, objProdottoPeso.DimensioniAlt, objProdottoPeso.Dimensioni,
                                                                    Mag_Volume, Mag_Peso, "", True) <= 0 Then
                    Throw New Exception("er_InserisciPesivolumiPallet_" & ChiaveAllestimento & "_" & kvpProd.Key)
                End If
            Next
            '###########################################################################|
            '#################################### Pesi Volumi Pallet ###################|
            '###########################################################################|

            Return True

        Catch ex As Exception
            ' Logged under the current user. Nothing is rolled back here; the caller must undo the
            ' open transaction when it sees False.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    'Ritorna True se tutto va bene
    Public Function ModificaTestataAllestimentoVendita(
                                                      KAllestimento As Integer,
                                                      NumeroAllestimento As String,
                                                      Intestatario As String,
                                                      Causale As String,
                                                      Valuta As String,
                                                      IndirizzoAlternativo As String,
                                                      ModalitaPagamento As String,
                                                      ModalitaConsegna As String,
                                                      ModalitaSpedizione As String,
                                                      DataConsegna As Integer,
                                                      Vettore As String,
                                                      TipoSped As String,
                                                      ScontoPagamento As Decimal,
                                                      DataOraSpedizione As Date,
                                                      DettagliRitiro As String,
                                                      AspettoBeni1 As String,
                                                      AspettoBeni2 As String,
                                                      Rotta As String,
                                                      ColliSfusi As Decimal,
                                                      Pallet As Decimal,
                                                      TotaleColli As Decimal,
                                                      PesoNetto As Decimal,
                                                      PesoLordo As Decimal,
                                                      PesoPallet As Decimal,
                                                      VolumeEffettivo As Decimal,
                                                      PalletTeorici As Integer
                                                     ) As Boolean

        ' Overload without connection parameters: it runs the header update in its own connection
        ' and transaction, and returns True only after a successful commit.
        Dim DBdataLocal As New Odbc.OdbcConnection
        Dim DBdataTranLocal As Odbc.OdbcTransaction = Nothing

        Try
            ' The connection uses the company database string from the login. The transaction
            ' starts only after Open succeeds.
            DBdataLocal.ConnectionString = Me.Login.DBAziendaString
            DBdataLocal.Open()
            DBdataTranLocal = DBdataLocal.BeginTransaction()

            '##### Aggiorno allestimento
            If Not (Me.ModificaTestataAllestimentoVendita(DBdataLocal, DBdataTranLocal, KAllestimento, NumeroAllestimento, Intestatario, Causale,
                                                          Valuta, IndirizzoAlternativo, ModalitaPagamento, ModalitaConsegna, ModalitaSpedizione, DataConsegna, Vettore, TipoSped, ScontoPagamento,
                                                          DataOraSpedizione, DettagliRitiro, AspettoBeni1, AspettoBeni2, Rotta,
                                                          ColliSfusi, Pallet, TotaleColli, PesoNetto, PesoLordo, PesoPallet, VolumeEffettivo, PalletTeorici)) Then
                ' The overload with explicit connection reports failure with False, which is
                ' turned into an exception so that the catch block rolls back.
                Throw New Exception("er_ModificaTestataAllestimentoVendita")
            End If
            '##### Aggiorno allestimento

            DBdataTranLocal.Commit()
            ' Closing after the commit means the Finally block finds the connection already closed
            ' on the success path.
            DBdataLocal.Close()

            Return True
        Catch ex As Exception
            ' If Open or BeginTransaction failed, the transaction is still Nothing, so there is
            ' nothing to roll back and only the log and False remain.
            If DBdataTranLocal IsNot Nothing Then
                DBdataTranLocal.Rollback()
            End If
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Runs on both paths and closes the connection only if it is still open, which happens
            ' on the failure paths.
            If DBdataLocal.State <> ConnectionState.Closed Then
                DBdataLocal.Close()
            End If
        End Try
    End Function

#End Region

End Class
