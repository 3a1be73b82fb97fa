' Maintains the header of a sales allestimento: it recalculates its derived fields, deletes it
' with everything that depends on it, and archives a document for it.
' AggiornaTestataAllestimentoVendita reads the header and its rows. It collects the delivery date,
' weights, parcels, volume and the highest DDT-to-invoice block from the linked orders, gets
' theoretical pallets from one SQL aggregate, and writes a single UPDATE to dt_allven_head. When
' weight or volume changed, it may go on to recompute ADR and the carrier. The delete and archive
' methods each have a public wrapper that opens its own connections and transactions, calls the
' overload that takes them, and commits only on success. Every method catches its own exceptions,
' logs them with Utility.LogRecord and returns False or -1; the worker overloads never commit or
' roll back the transaction they are handed.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports System.Drawing.Drawing2D
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniCommesse
Imports PWKernel.FunzioniComponenti
Imports PWKernel.FunzioniTerminali
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniCommenti
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniLegami
Imports PWKernel.FunzioniPriorita
Imports PWKernel.FunzioniCausali
Imports PWKernel.FunzioniPointOfSale
Imports PWKernel.FunzioniSfridi
Imports PWKernel.FunzioniPreventivazione
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniContratto
Imports PWKernel.FunzioniPackingList
Imports PWKernel.CrystalReportAdapter
Imports It.WelvaVia.PWCrypto.AES
Imports PWKernel.FunzioniValorizzazioni
Imports PWKernel.FunzioniSkypeWebSearch
Imports PWKernel.FunzioniStampaMagazzino
Imports PWKernel.FunzioniBom.SchemaBom
Imports FileFormatManager.FileSupporto
Imports Ionic.Zip

Partial Public Class FunzioniAllestimentiVendita

#Region "Testate"

    ''' <summary>
    ''' Recomputes the derived header fields inside the caller's transaction and returns True, or
    ''' False after logging; on False the caller must roll back. aggFlagStampato resets STAMPATO and
    ''' makes stored versions obsolete, RicalcolaAutoPesiColli writes weights and parcels, and
    ''' RicalcolaPalletTeorici writes the pallet count. The other columns follow their own
    ''' conditions below.
    ''' </summary>
    Public Function AggiornaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal aggFlagStampato As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal RicalcolaPalletTeorici As Boolean) As Boolean
        Try
            Dim FunProd As New FunzioniProdotti(Login)
            Dim FunOV As New FunzioniOrdiniVendita(Login)
            Dim FunPL As New FunzioniPackingList(Login)

            Dim Allestimento As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)
            ' A key of zero or less means the header was not found, so the whole update aborts
            ' before any write.
            If Not Allestimento.Chiave > 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)

            ' The header date is the starting value only if Utility.IsDate accepts it; otherwise
            ' it starts at 0. The loop below can only raise it, so the result is the greatest of
            ' the valid header date and every ordered row's requested date.
            Dim DataConsegnaCorretta As Integer = 0
            'controllo se la data consegna inserita risulta corretta
            If Utility.IsDate(Allestimento.DataConsegna) Then
                DataConsegnaCorretta = Allestimento.DataConsegna
            End If

            ' Holds the order keys already seen, so each order header is read once however many
            ' rows point to it.
            Dim Ordini As New ArrayList
            Dim PesoNetto As Decimal = 0
            Dim PesoLordo As Decimal = 0
            Dim ColliTotaliAllestimento As Decimal = 0
            Dim VolumeComponenti As Decimal = 0
            Dim RigheAllestimento As ArrayList = RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, Allestimento.Chiave, False, ModalitaRestituzioneNota.TextBox, 0, "", False)
            Dim PalletTeorici As Integer = 0
            ' Collects the highest BlkDDTInFat among the linked orders by comparing enum values.
            ' It starts at NonImpostato, so if no row has an order it stays there.
            Dim PriorBlkDDTInFat As TipoBloccoMov = TipoBloccoMov.NonImpostato
            Dim ProdottoRiga As Prodotto = Nothing

            ' Caches dynamic products by trimmed code, so repeated rows with the same product hit
            ' the database only once.
            Dim ProdottiDinamici As New Hashtable
            For Each Riga As RigaAllestimento In RigheAllestimento
                ' Rows with no order key are skipped entirely: they add nothing to the date,
                ' weights, parcels or volume.
                If Riga.ChiaveOrdine <> 0 Then
                    If Not Ordini.Contains(Riga.ChiaveOrdine) Then
                        Ordini.Add(Riga.ChiaveOrdine)
                        Dim Ordine As TestataOrdineVendita = FunOV.RecuperaTestataOrdineVendita(DBdata, DBdataTran, Riga.ChiaveOrdine)
                        ' A row pointing to a missing order aborts the update, because its block
                        ' level could not be taken into account.
                        If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita " & Riga.ChiaveOrdine)

                        If PriorBlkDDTInFat < Ordine.BlkDDTInFat Then PriorBlkDDTInFat = Ordine.BlkDDTInFat
                    End If

                    'ricalcolo la data consegna
                    If DataConsegnaCorretta < Riga.DataConsegnaRichiesta Then
                        DataConsegnaCorretta = Riga.DataConsegnaRichiesta
                    End If
                    ' Net and gross weight both start from the row weight, and only gross also
                    ' gets the packaging weight added below. Example: row Peso 10 with two
                    ' packages whose component converts to 1.5 each gives net 10 and gross 13.
                    ColliTotaliAllestimento += Riga.Colli
                    PesoNetto += Riga.Peso
                    PesoLordo += Riga.Peso


                    Dim ImballoEsterno As Boolean = False
                    ' Packaging entries with an empty component code are ignored. An entry whose
                    ' component cannot be read aborts the update.
                    Dim ImballiRigheAllestimento As ArrayList = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, Riga.Chiave)
                    For Each Imballo As ImballoRigaAllestimento In ImballiRigheAllestimento
                        If If(Imballo.CodiceComponente, "").Trim <> "" Then
                            Dim Componente As Prodotto = FunProd.PrelevaProdotto(DBdata, DBdataTran, Imballo.CodiceComponente, False, False)
                            If If(Componente.Codice, "").Trim = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & Imballo.CodiceComponente)
                            End If
                            'recupero il peso dell'imballo
                            Dim Peso As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, Componente.UnitaMisuraPeso, Componente.Peso)
                            PesoLordo += Imballo.QuantitaImballi * Peso
                            'recupero il volume dell'imballo
                            If Imballo.TipoComponente = TipoComponenteGruppoImballi.Esterno Then
                                'cerco i volumi dei prodotti
                                VolumeComponenti += Imballo.QuantitaImballi * Componente.Volume
                                'segno se ho gestito l'imballo esterno
                                ImballoEsterno = True
                            End If
                        End If
                    Next

                    ' With no external packaging on the row, volume falls back to product volume
                    ' times quantity, and only for dynamic product rows. Other row types then add
                    ' no volume at all.
                    If Not ImballoEsterno Then
                        'caso in cui non si è gestito il packing list secondo quanto detto su BOM
                        If Not If(Riga.Prodotto, "").Trim = "" Then
                            'controllo se si tratta di un prodotto dinamico
                            If Riga.TipoRiga = TipoRigaCicloAttivo.ProdottoDinamico Then
                                If ProdottiDinamici.ContainsKey(If(Riga.Prodotto, "").Trim) Then
                                    ' Same trimmed key as the ContainsKey check above, so a cached
                                    ' entry is always found.
                                    ProdottoRiga = ProdottiDinamici(IIf(IsNothing(Riga.Prodotto), "", Riga.Prodotto).trim)
                                Else
                                    ProdottoRiga = FunProd.PrelevaProdotto(DBdata, DBdataTran, If(Riga.Prodotto, "").Trim, False, False)
                                    ' A product that comes back with an empty code is cached too,
                                    ' so it is looked up once and then adds no volume on every
                                    ' later row.
                                    ProdottiDinamici.Add(If(Riga.Prodotto, "").Trim, ProdottoRiga)
                                End If

                                'Devo moltiplicare il volume del prodotto per la quantita della riga dell'allestimento
                                Dim VolumeTotale As Decimal = 0

                                If Not If(ProdottoRiga.Codice, "").Trim = "" Then
                                    ' Example: product volume 0.2 and row quantity 5 add 1.0 to
                                    ' VolumeComponenti.
                                    VolumeTotale = ProdottoRiga.Volume * Riga.Quantita
                                    'recupero il volume dell'imballo
                                    VolumeComponenti += VolumeTotale
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Sums quantity divided by pieces per pallet over all rows, including those with no
            ' order key, and rounds up once for the whole allestimento. Example: 30 and 25 pieces
            ' at 20 per pallet give 1.5 + 1.25 = 2.75, stored as 3. Products with PEZZIPALLET 0
            ' are excluded, and with no matching rows COALESCE yields 0.
            Dim str As String = "SELECT CEILING(COALESCE(SUM(r.QUANTITA/a.PEZZIPALLET), 0)) AS PALLETTEORICI_CALC " &
            "FROM dt_allven_rows AS r " &
            "JOIN an_prod AS a ON r.CODICEARTICOLO = a.CODICE " &
            "WHERE r.CHIAVEALLESTIMENTO = " & ChiaveAllestimento & " AND a.PEZZIPALLET > 0"
            Dim Command As New OdbcCommand(str, DBdata, DBdataTran)
            ' The query always runs; its result is written only when RicalcolaPalletTeorici is
            ' set.
            PalletTeorici = CInt(Command.ExecuteScalar())

            ' DATACONSEGNA is always written. Each later fragment starts with ", ", which is why
            ' the COLLI fragment ends without a comma.
            str = "UPDATE dt_allven_head SET"
            str &= " DATACONSEGNA=" & DataConsegnaCorretta

            'setto che lo stampato va rimesso a false per convenzione
            If aggFlagStampato Then
                str &= ", STAMPATO='false'"
            End If

            'aggiorno i dati automatici dell'allestimento
            If RicalcolaAutoPesiColli Then
                ' Decimal.ToString follows the current culture, so commas are swapped for dots to
                ' form a valid SQL numeric literal.
                str &= ", PESONETTO=" & PesoNetto.ToString.Replace(",", ".") & ","
                str &= " PESOLORDO=" & PesoLordo.ToString.Replace(",", ".") & ","
                str &= " COLLI=" & ColliTotaliAllestimento.ToString.Replace(",", ".")
            End If
            ' Compares the two stored header values read before this update. TOTALEVOLUME is
            ' refreshed only while it still equals the theoretical volume; once they differ, it is
            ' left as it is.
            If Allestimento.TotaleVolume = Allestimento.TotaleVolumeTeorico Then
                str &= ", TOTALEVOLUME=" & VolumeComponenti.ToString.Replace(",", ".")
            End If
            'TOTALEVOLUMETEORICO
            Dim PackingList As TestataPackingList = FunPL.RecuperaPackingListDaChiaveAllestimento(DBdata, DBdataTran, ChiaveAllestimento)
            ' The theoretical volume is written only when no packing list exists for this
            ' allestimento; when one exists, its stored value stays.
            If PackingList.Chiave <= 0 Then
                str &= ", TOTALEVOLUMETEORICO=" & VolumeComponenti.ToString.Replace(",", ".")
            End If

            If RicalcolaPalletTeorici Then
                str &= ", PALLETTEORICI=" & PalletTeorici
            End If

            ' Written only when it differs from the header, so it can also drop. For example, a
            ' header with a block but no ordered rows goes back to NonImpostato.
            If Not PriorBlkDDTInFat = Allestimento.BlkDDTInFat Then str &= ", BLKDDTINFAT=" & PriorBlkDDTInFat

            str &= " WHERE CHIAVE=" & ChiaveAllestimento
            Command = New OdbcCommand(str, DBdata, DBdataTran)
            ' The affected row count is not checked here, unlike the carrier update further down.
            Command.ExecuteNonQuery()

            'setto obsoleto in maniera implicita lo stampato
            If aggFlagStampato AndAlso Allestimento.Stampato Then
                Dim FunAgg As New FunzioniDocumentale(Login)
                If Not FunAgg.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "ALLESTIMENTOVENDITA", ChiaveAllestimento) Then Throw New Exception("er_SettaObsoletoTutteVersioni_" & ChiaveAllestimento)
            End If

            'se i valori dei volumo e pesi sono cambiati allora ricalcolo se necessario gli adr e il vettore nella testata
            If Allestimento.PesoLordo <> PesoLordo OrElse Allestimento.TotaleVolumeTeorico <> VolumeComponenti Then
                'controllo se devo calcolare gli adr 
                Dim ParamGestProd As Dictionary(Of String, String) = Utility.GetParameters("GestioneProdotti", "", True)
                Dim CalcoloADR As Boolean
                ' A missing or blank parameter means no ADR recalculation. A value Boolean.Parse
                ' rejects throws, and the method returns False after the header was already
                ' updated in the transaction.
                If ParamGestProd.ContainsKey("A_PRODOTTI_ADR") AndAlso Not If(ParamGestProd.Item("A_PRODOTTI_ADR"), "").Trim = "" Then
                    CalcoloADR = Boolean.Parse(ParamGestProd.Item("A_PRODOTTI_ADR"))
                Else
                    CalcoloADR = False
                End If

                If CalcoloADR Then
                    If Not RicalcolaAdrAllestimento(DBdata, DBdataTran, Allestimento.Chiave) Then
                        Throw New Exception("er_RicalcolaAdrAllestimento_" & Allestimento.Chiave)
                    End If
                End If

                'recupero i parametri di calcolo automatico del vettore se presenti
                Dim ParamGestAV As Dictionary(Of String, String) = Utility.GetParameters("GestioneAllestimentiVendita", "", True)
                Dim CalcoloAutoVettore As Boolean
                ' A carrier marked Manuale is never recalculated, whatever the parameter says.
                If Allestimento.VettCalc <> VettoreCalcolato.Manuale Then
                    If ParamGestAV.ContainsKey("A_CALCOLOAUTOVETTORE") AndAlso Not If(ParamGestAV.Item("A_CALCOLOAUTOVETTORE"), "").Trim = "" Then
                        CalcoloAutoVettore = Boolean.Parse(ParamGestAV.Item("A_CALCOLOAUTOVETTORE"))
                    Else
                        CalcoloAutoVettore = False
                    End If
                Else
                    CalcoloAutoVettore = False
                End If

                'se risulta abilitato il calcolo automatico del vettore allora lo eseguo 
                If CalcoloAutoVettore Then
                    Dim FunAnag As New FunzioniAnagrafiche(Login)
                    Dim FunEle As New FunzioniElementi(Login)

                    Dim Causale As CausaleVendita = FunAnag.RecuperaCausaleVendita(DBdata, DBdataTran, Allestimento.Causale)
                    ' Causal, customer and customer nation must all exist, otherwise the carrier
                    ' cannot be computed and the update aborts.
                    If Causale.Codice Is Nothing OrElse Causale.Codice.Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Allestimento.Causale)

                    Dim Cliente As AnagraficaElementi = FunEle.PrelevaAnagraficaElementi(DBdata, DBdataTran, Allestimento.Intestatario, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    If Cliente.Codice Is Nothing OrElse Cliente.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Allestimento.Intestatario)

                    Dim NazioneCliente As Nazione = FunAnag.RecuperaNazione(DBdata, DBdataTran, Cliente.Nazione)
                    If NazioneCliente.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & Cliente.Nazione)

                    ' Stays unset unless the alternative address resolves to a nation; the
                    ' customer nation is used in that case.
                    Dim NazioneDestinazione As New Nazione

                    'se risulta che il cliente ha impostato un indirizzo di destinazione allora utilizzo quella nazione
                    If Not If(Allestimento.IndirizzoAlternativo, "").Trim = "" Then
                        ' IndirizzoAlternativo is text parsed as an integer. Non-numeric text
                        ' throws and ends in False; zero or negative skips the address.
                        If Allestimento.Chiave > 0 AndAlso Not If(Allestimento.IndirizzoAlternativo, "").Trim = "" AndAlso Integer.Parse(If(Allestimento.IndirizzoAlternativo, "")) > 0 Then
                            Dim IndDestDDT As FunzioniElementi.AnagraficaIndirizzo = FunEle.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, Allestimento.IndirizzoAlternativo)
                            If IndDestDDT.Nazione > 0 Then
                                NazioneDestinazione = FunAnag.RecuperaNazione(DBdata, DBdataTran, IndDestDDT.Nazione)
                                If NazioneDestinazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & IndDestDDT.Nazione)
                            End If
                        End If
                    End If

                    'controllo se sono presenti dati di ADR
                    Dim UtilizzareAdr As UtilizzareAdr = UtilizzareAdr.NonImpostato
                    Dim PesoNettoTotaleAllestimento As Decimal = 0
                    Dim VolumeNettoTotaleAllestimento As Decimal = 0
                    Dim PesoVolume As FunzioniElementi.PesoVolume = FunzioniElementi.PesoVolume.NonImpostato


                    ' Any ADR entry found for the allestimento switches ADR use on; none switches
                    ' it off explicitly, never leaving it NonImpostato.
                    If ControllaPresenzaAdr(DBdata, DBdataTran, Allestimento.Chiave) > 0 Then
                        UtilizzareAdr = UtilizzareAdr.Usare
                    Else
                        UtilizzareAdr = UtilizzareAdr.NonUsare
                    End If

                    ' The carrier calculation receives the gross weight, packaging included, and
                    ' the volume from the row loop.
                    PesoNettoTotaleAllestimento = PesoLordo
                    VolumeNettoTotaleAllestimento = VolumeComponenti

                    ' Compares the two raw numbers as they are. Example: weight 120 against volume
                    ' 3 gives Peso, weight 2 against volume 5 gives Volume, and equal values leave
                    ' NonImpostato.
                    Select Case PesoNettoTotaleAllestimento > VolumeNettoTotaleAllestimento
                        Case True
                            PesoVolume = FunzioniElementi.PesoVolume.Peso

                        Case False
                            If PesoNettoTotaleAllestimento < VolumeNettoTotaleAllestimento Then
                                PesoVolume = FunzioniElementi.PesoVolume.Volume
                            End If
                    End Select

                    '------------------------------------------------------------------------------------------------
                    Dim ChiaveNazione As Integer = 0
                    Dim LocaleEstero As LocaEst = LocaEst.Nessuno
                    ' The destination nation wins over the customer nation. The company's own
                    ' nation counts as Locale, otherwise the UE flag picks Cee or ExtraCee. With
                    ' neither nation, ChiaveNazione stays 0 and the scope stays Nessuno.
                    If NazioneDestinazione.Codice > 0 Then
                        ChiaveNazione = NazioneDestinazione.Codice
                        If NazioneDestinazione.Codice = Login.NazioneAzienda Then
                            LocaleEstero = LocaEst.Locale
                        Else
                            If NazioneDestinazione.UE Then
                                LocaleEstero = LocaEst.Cee
                            Else
                                LocaleEstero = LocaEst.ExtraCee
                            End If
                        End If
                    ElseIf NazioneCliente.Codice > 0 Then
                        ChiaveNazione = NazioneCliente.Codice
                        If NazioneCliente.Codice = Login.NazioneAzienda Then
                            LocaleEstero = LocaEst.Locale
                        Else
                            If NazioneCliente.UE Then
                                LocaleEstero = LocaEst.Cee
                            Else
                                LocaleEstero = LocaEst.ExtraCee
                            End If
                        End If
                    End If

                    Dim Vettore As String = FunEle.CalcolaConfCalcVettore(DBdata, DBdataTran, UtilizzareAdr, "", "", Causale.Codice, ChiaveNazione, LocaleEstero, PesoNettoTotaleAllestimento, VolumeNettoTotaleAllestimento, PesoVolume)

                    str = "UPDATE dt_allven_head SET"
                    ' The carrier code goes in as a positional ODBC parameter. The name given to
                    ' AddWithValue does not matter, but only one placeholder may be present.
                    str &= " VETTORE=?,"
                    str &= " VETTCALC=" & CInt(VettoreCalcolato.Calcolato)
                    str &= " WHERE CHIAVE=" & Allestimento.Chiave
                    Command = New OdbcCommand(str, DBdata, DBdataTran)
                    Command.Parameters.AddWithValue("VETTORE", Vettore)

                    ' Exactly one header row must be updated, otherwise the whole update is
                    ' reported as failed.
                    If Not Command.ExecuteNonQuery() = 1 Then Throw New Exception("er_UPDATE_VettoreCalcolato")
                Else

                    'se il vettore non è in automatico ma risultava impostato settato automatico il flag
                    If Allestimento.VettCalc = VettoreCalcolato.Calcolato Then
                        If Not AggiornaCalcoloVettore(DBdata, DBdataTran, Allestimento.Chiave, VettoreCalcolato.NonCalcolato) Then
                            Throw New Exception("er_AggiornaCalcoloVettore_" & Allestimento.Chiave)
                        End If
                    End If

                End If
            End If
            ' Reached also when weight and volume are unchanged, in which case ADR and carrier are
            ' not touched.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens one transactional connection for the changes and a second connection on the same
    ''' string without a transaction. Both go to the worker overload, and the commit happens only if
    ''' it returns True.
    ''' </summary>
    Public Function EliminaAllestimentoVendita(ByVal ChiaveAllestimento As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTrans As OdbcTransaction = Nothing

        Dim DBAziendaRead As New OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTrans = DBAzienda.BeginTransaction
            DBAziendaRead.ConnectionString = Login.DBAziendaString
            DBAziendaRead.Open()

            If Not EliminaAllestimentoVendita(DBAziendaRead, DBAzienda, DBAziendaTrans, ChiaveAllestimento) Then Throw New Exception("er_EliminaAllestimentoVendita_" & ChiaveAllestimento)

            DBAziendaTrans.Commit()
            DBAzienda.Close()
            DBAziendaRead.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing if opening the connection or starting it failed, so there
            ' is nothing to roll back then.
            If Not DBAziendaTrans Is Nothing Then DBAziendaTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes whatever the commit or catch path left open; on success both connections are
            ' already closed.
            If Not DBAzienda.State = ConnectionState.Closed Then
                DBAzienda.Close()
            End If
            If Not DBAziendaRead.State = ConnectionState.Closed Then
                DBAziendaRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the allestimento and its dependents in the caller's transaction. Order: pick list,
    ''' rows, packing list, pallet list, document links, notes, pickup slots, header, links, ADR
    ''' rows, queue. Any failing step throws and returns False, leaving earlier deletions for the
    ''' caller to roll back.
    ''' </summary>
    Public Function EliminaAllestimentoVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer) As Boolean
        Try
            Dim FunMag As New FunzioniMagazzino(Login)
            Dim ListaMovDaElim As ListaMovimentazione = FunMag.RecuperaListaMovimentazioneDaOrigine(DBdata, DBdataTran, TipoListaMovimentazione.PrelievoAllVen, ChiaveAllestimento)

            ' A key of 0 means no pick list was generated from this allestimento, so nothing is
            ' removed.
            If ListaMovDaElim.Chiave > 0 Then
                If Not FunMag.EliminaListaMovimentazione(DBdata, DBdataTran, ListaMovDaElim) Then
                    Throw New Exception("er_EliminaListaMovimentazione_" & ListaMovDaElim.Chiave)
                End If
            End If

            ' Unlike the update method, rows are read with the fourth argument True and notes as
            ' HTML.
            Dim RigheAllestimento = RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, True, ModalitaRestituzioneNota.Html, 0, "", False)

            For Each Riga As RigaAllestimento In RigheAllestimento

                ' Each row is deleted through EliminaRigaAllestimento, which also receives the
                ' separate read connection. The first failure stops the whole deletion.
                If Not EliminaRigaAllestimento(dbDataRead, DBdata, DBdataTran, Riga, False, True) Then
                    Throw New Exception("er_EliminaRigaAllestimento")
                End If
            Next

            'cancello la packing list associata all'allestimento
            Dim FunPackL As New FunzioniPackingList(Login)
            Dim PackingList As TestataPackingList = FunPackL.RecuperaPackingListDaChiaveAllestimento(DBdata, DBdataTran, ChiaveAllestimento)
            If PackingList.Chiave > 0 Then
                ' Only a packing list found through this allestimento key is deleted.
                If Not FunPackL.EliminaTestataPackingList(DBdata, DBdataTran, PackingList.Chiave) Then Throw New Exception("er_EliminaTestataPackingList_" & PackingList.Chiave)
            End If

            'cancello la lista dei pallet
            If Not FunPackL.EliminaListaPesiVolumiPallet(DBdata, DBdataTran, ChiaveAllestimento, DocPesiVolumiPallet.AllestimentoVendita, False) Then Throw New Exception("er_EliminaListaPesiVolumiPallet_" & ChiaveAllestimento)

            'slviamento documenti associato all'allestimento
            Dim FunDoc As New FunzioniDocumentale(Login)
            Dim ListaProperty As ArrayList = FunDoc.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveAllestimento, "ALLESTIMENTOVENDITA")
            ' Archived documents are unlinked by their code, not deleted.
            For Each DocPr As DocumentProperty In ListaProperty
                If Not FunDoc.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, DocPr.Codice) Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc_" & DocPr.Codice)
            Next

            'elimino eventuali note associate a quell'allestimen
            Dim ListaNoteTestataOV As ArrayList = RecuperaNoteTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, ModalitaRestituzioneNota.Html, NoteDaRecuperare.Tutte)
            For Each Nota As Nota In ListaNoteTestataOV
                ' All notes of the header are removed one by one, whatever their type.
                If Not EliminaNotaTestataAllestimentoVendita(DBdata, DBdataTran, Nota.Chiave) Then Throw New Exception("er_EliminaNotaTestataAllestimentoVendita_" & Nota.Chiave)
            Next

            'elimino eventuali associazioni con la tabella delle fasce di ritiro
            If Not EliminaFasciaRitiroDaKAllestimento(DBdata, DBdataTran, ChiaveAllestimento) Then Throw New Exception("er_EliminaFasciaRitiroDaKAllestimento_" & ChiaveAllestimento)

            'elimino la testata dell'allestimento
            Dim WhereCond As New System.Collections.Specialized.StringCollection
            WhereCond.Add("CHIAVE=" & ChiaveAllestimento)

            ' Exactly one header row must be deleted; zero or more than one rows is treated as
            ' failure.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_allven_head", WhereCond, True) = 1 Then Throw New Exception("er_EliminaAllestimentoVendita_" & ChiaveAllestimento)

            'elimino eventuali legami
            Dim FunLeg As New FunzioniLegami(Login)
            ' EliminaLegame returns a count, where zero means no links existed and only a negative
            ' value is a failure.
            If FunLeg.EliminaLegame(DBdata, DBdataTran, "dt_legami", ChiaveAllestimento, "ALLESTIMENTOVENDITA", TipiLegami.Entrambi, "", "", FiltroLegame.Uguaglianza, False) < 0 Then Throw New Exception("eR_EliminaLegame_" & ChiaveAllestimento)

            'eliminazione dal database delle etichette trasporto 
            If Not EliminaRigheAdr(DBdata, DBdataTran, ChiaveAllestimento) Then
                Throw New Exception("er_EliminaRigheAdr_" & ChiaveAllestimento)
            End If

            'elimino dalla coda delle liste dei prelievi aperte l'allestimento delle vendite
            If ControllaPresenzaAllVenInCodaListe(DBdata, DBdataTran, ChiaveAllestimento) > 0 Then
                If Not EliminaAllVenInCodaListe(DBdata, DBdataTran, ChiaveAllestimento) Then Throw New Exception("er_EliminaAllVenInCodaListe_" & ChiaveAllestimento)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses one transaction on the company database and one on the archive database. The overload
    ''' must return a positive document id, which is passed back; any failure returns -1 after
    ''' rolling back what is still open.
    ''' </summary>
    Public Function ArchiviaDocAllestimentoVendita(ByVal ChiaveAllestimento As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal OriginalUploadedFile As String) As Integer
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTrans As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTrans As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTrans = DBAzienda.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTrans = DBArchivio.BeginTransaction

            Dim NewIdDoc As Integer = ArchiviaDocAllestimentoVendita(DBAzienda, DBAziendaTrans, DBArchivio, DBArchivioTrans, ChiaveAllestimento, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, OriginalUploadedFile)

            If NewIdDoc <= 0 Then Throw New Exception("er_ArchiviaDocAllestimentoVendita")

            DBAziendaTrans.Commit()
            ' Setting it to Nothing stops the catch from rolling back an already committed
            ' transaction if the archive commit then fails. In that case the company changes stay
            ' and only the archive side is rolled back.
            DBAziendaTrans = Nothing
            DBArchivioTrans.Commit()

            DBAzienda.Close()
            DBArchivio.Close()

            Return NewIdDoc

        Catch ex As Exception
            If Not DBAziendaTrans Is Nothing Then DBAziendaTrans.Rollback()
            If Not DBArchivioTrans Is Nothing Then DBArchivioTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Both connections are closed here whatever happened, including after a failed commit.
            If Not DBAzienda.State = ConnectionState.Closed Then
                DBAzienda.Close()
            End If
            If Not DBArchivio.State = ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function
#End Region

End Class
