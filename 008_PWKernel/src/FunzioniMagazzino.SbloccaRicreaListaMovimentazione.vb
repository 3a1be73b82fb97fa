' Unlocks, regenerates and locks warehouse movement lists. SbloccaListaMovimentazione walks the
' rows of a list. For production-order picking lists it reverses job-order load movements through
' RicaricaQtaInCommessaDaPrelieviOrdineProduzione, deletes the linked pickings and lowers the
' committed quantity of each distinta row. Where source and destination warehouses differ, it also
' deletes the row's location and warehouse movements, then reopens the list.
' RicreaListaMovimentazioneConResiduo and BloccaRecordListaMovimentazione each pair a wrapper that
' owns the transaction with an overload that works inside the caller's transaction. Each function
' logs exceptions with Login.Utente and returns False instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Works inside the caller's DBdata/DBdataTran for writes, while several lookups are passed
    ''' Nothing for connection and transaction instead. Any failing step throws an exception
    ''' carrying a keyed error code, which the Catch turns into False.
    ''' </summary>
    Public Function SbloccaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjLista As ListaMovimentazione, ListaRighe As ArrayList) As Boolean

        ' Second connection opened from Login.DBAziendaString; it is used only as the first
        ' argument of EliminaPrelievo and is closed by the Finally block on every exit path.
        Dim LocalDBData As New OdbcConnection

        Try
            LocalDBData.ConnectionString = Login.DBAziendaString
            LocalDBData.Open()

            '### Init
            Dim oPre As New FunzioniProdotti(Login)
            Dim oImp As New FunzioniOrdiniProduzione(Login)
            Dim oCom As New FunzioniCommessa(Login)
            Dim oControlloQualita As New FunzioniControlloQualita(Login)

            Dim objDistinta As New FunzioniOrdiniProduzione.DistintaOrdine
            Dim ObjParametri As Dictionary(Of String, String)
            Dim objCausaleOrdini As FunzioniMagazzino.CausaliMovimentoMagazzino = Nothing
            Dim ListaPren As ArrayList
            Dim ListaPrelievi As ArrayList
            Dim NewQtaImp As Decimal = 0

            '### Verifico Causale
            objCausaleOrdini = RecuperaCausaleMovimentoDaComportamentoCausale(Nothing, Nothing, ComportamentoCausale.PrelievoDaCommessa)
            ' A blank Codice means no causale is configured for PrelievoDaCommessa; the function
            ' then fails before any row is touched.
            If Trim(objCausaleOrdini.Codice) = "" Then Throw New Exception(String.Concat("er_RecuperaCausaleMovimentoDaComportamentoCausale_", ComportamentoCausale.PrelievoDaCommessa))

            '### Parametri Magazzino
            ObjParametri = Utility.GetParameters("GestioneMagazzino", "", True)

            ' Each row goes through two independent blocks: the production-order picking block and
            ' the warehouse-mismatch block. A row can pass through both, one or neither.
            For Each ObjRigaListaMov As RigaListaMovimentazione In ListaRighe

                '### RIGA #####################################################################################################################################################################
                '##############################################################################################################################################################################
                If ObjLista.Tipo = FunzioniMagazzino.TipoListaMovimentazione.PrelievoOrdPrz AndAlso (ObjLista.StatoLista = FunzioniMagazzino.StatoListaMovimentazione.InChiusura OrElse ObjLista.StatoLista = FunzioniMagazzino.StatoListaMovimentazione.Chiusa) Then

                    ' ListaChiaviRigheOrigine is a comma-separated string of distinta keys; for
                    ' example "12,15" becomes the two items "12" and "15".
                    If (ObjRigaListaMov.ListaChiaviRigheOrigine <> "") Then
                        Dim ListaChiaviDistinta As New ArrayList
                        ' The items stay strings here and are converted to Integer by the For Each
                        ' below, so a non-numeric or empty piece (such as one left by a trailing
                        ' comma) raises a cast error and the whole unlock returns False.
                        ListaChiaviDistinta.AddRange(ObjRigaListaMov.ListaChiaviRigheOrigine.Split(","))

                        '##########################################################################################################################################################################
                        '##################################### INIZIO CODICE AGGIUNTO SW-194 Tipo: DB ############################################################################################

                        If Not RicaricaQtaInCommessaDaPrelieviOrdineProduzione(DBdata, DBdataTran, ListaChiaviDistinta, ObjRigaListaMov.Chiave) Then Throw New Exception("er_RicaricaQtaInCommessaDaPrelieviOrdineProduzione_RIGALISTA_" & ObjRigaListaMov.Chiave)

                        '####################################### FINE CODICE AGGIUNTO SW-194 Tipo: DB ##########################################################################################
                        '##########################################################################################################################################################################

                        '### LEGGO TUTTI I PRELIEVI DELLA RIGA LISTA MOVIMENTAZIONE ##################################################################################################################################################
                        '##############################################################################################################################################################################################################################
                        ListaPren = RecuperaPrelieviListaMovimentazioneRaggruppate(Nothing, Nothing, ObjRigaListaMov.Chiave, "CHIAVE")
                        ' Reads the grouped pickings of this list row; Nothing is treated as a
                        ' read failure, while an empty list just skips the loop.
                        If ListaPren Is Nothing Then Throw New Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & ObjRigaListaMov.Chiave)

                        '### ITERAZIONE SUI PRELIEVI DELLA RIGA LISTA ################################################################################################################################################################
                        For Each ObjDispo As PrelievoListaMovimentazione In ListaPren

                            ' Reset for each grouped picking, so the committed quantity released
                            ' is computed picking by picking.
                            NewQtaImp = 0


                            ' The distinta rows are visited in the order of the key string, and
                            ' each one consumes part of ObjDispo.Quantita, so earlier keys are
                            ' released first.
                            For Each ChiaveOrdineProd As Integer In ListaChiaviDistinta
                                '### RECUPERO DISTINTA ###################################################################################################################################################################
                                '##########################################################################################################################################################################################
                                objDistinta = oImp.RecuperaDistinta(Nothing, Nothing, ChiaveOrdineProd)
                                ' A key of zero or less means the distinta row was not found.
                                If (objDistinta.Chiave <= 0) Then Throw New Exception(String.Concat("er_RecuperaDistinta_", ChiaveOrdineProd))


                                '### RECUPERO DESTINAZIONE PRELIEVI (MAGA_DEST di PREN di DETT PRELIEVO)           .
                                '##########################################################################################################################################################################################
                                ListaPrelievi = oControlloQualita.RecuperaPrelievi(Nothing, Nothing, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno, objDistinta.Chiave, ObjDispo.MagazzinoDestinazione, ObjDispo.Chiave)
                                ' Fetches the pickings of type DistintaOrdineProdImpegno for this
                                ' distinta, narrowed to the grouped picking's destination
                                ' warehouse and key.
                                If ListaPrelievi Is Nothing Then Throw New Exception(String.Concat("er_RecuperaPrelieviDaChiavePrelievoOrigine_", objDistinta.Chiave))


                                ' Every matching picking is deleted before the committed quantity
                                ' is lowered; one failed delete aborts the whole unlock.
                                For Each objPrelievo As FunzioniControlloQualita.Prelievo In ListaPrelievi
                                    '### Eliminazione PRELIEVI VERI #########################################################################################################################################################
                                    '##########################################################################################################################################################################################
                                    If Not oControlloQualita.EliminaPrelievo(LocalDBData, DBdata, DBdataTran, objPrelievo.Chiave, False) Then Throw New Exception(String.Concat("er_EliminaPrelievo_", objPrelievo.Chiave, "_false"))
                                Next

                                '##########################################################################################################################################################################################
                                NewQtaImp = Math.Min(objDistinta.QuantitaImpegnata, ObjDispo.Quantita)
                                ' Example: picking Quantita 10, distinta A with QuantitaImpegnata
                                ' 6 and distinta B with 8. A releases min(6,10)=6 and Quantita
                                ' drops to 4. B releases min(8,4)=4 and Quantita drops to 0. Any
                                ' further distinta gets 0 and is skipped.
                                If NewQtaImp > 0 Then
                                    '### AGGIORNO IMPEGNATO DELL'ORDINE ###########################################################################################################################################################
                                    '######################################################################################################################################################################################
                                    If Not oImp.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(DBdata, DBdataTran, objDistinta, NewQtaImp * (-1)) Then Throw New Exception(String.Concat("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_", objDistinta.Chiave))
                                    ' Only the in-memory picking object is reduced; this carries
                                    ' the remaining quantity to the next distinta key.
                                    ObjDispo.Quantita -= NewQtaImp
                                    '######################################################################################################################################################################################
                                End If

                            Next

                        Next
                        '### FINE ITERAZIONE SUI PRELIEVI DELLA RIGA LISTA ###########################################################################################################################################################
                        '##############################################################################################################################################################################################################


                    End If


                End If
                '###############################################################################################################################################################################
                '###############################################################################################################################################################################
                '###############################################################################################################################################################################
                '###############################################################################################################################################################################


                If ObjLista.MagazzinoOrigine <> ObjLista.MagazzinoDestinazione Then
                    '### RECUPERO PRELIEVI DELLA LISTA -> CANCELLO PRELIEVO VERO E PRELIEVO UBICAZIONE ############################################################################################################################################
                    '##########################################################################################################################################################################################################################
                    Dim ListaPrelieviListaMovimentazione As ArrayList = RecuperaPrelieviListaMovimentazione(DBdata, DBdataTran, ObjRigaListaMov.Chiave, "CHIAVE")
                    ' Nothing signals a read failure; an empty list simply deletes no location
                    ' movements.
                    If (ListaPrelieviListaMovimentazione Is Nothing) Then Throw New Exception(String.Concat("er_RecuperaPrelieviListaMovimentazione_", ObjRigaListaMov.Chiave))


                    ' For each picking of the row, the location movements whose origin is this row
                    ' and picking are deleted.
                    For Each objPrelievo As PrelievoListaMovimentazione In ListaPrelieviListaMovimentazione

                        ' Movements are read outside the caller's transaction (Nothing, Nothing)
                        ' and deleted the same way.
                        For Each objMov As FunzioniMagazzino.MovimentoUbicazioni In RecuperaMovimentiUbicazioniDaOrigine(Nothing, Nothing, ObjRigaListaMov.Chiave, objPrelievo.Chiave)
                            If Not EliminaMovimentoUbicazioni(Nothing, Nothing, objMov, False, 0) Then Throw New Exception(String.Concat("er_EliminaMovimentoUbicazioni_", objMov.Chiave))
                        Next

                    Next

                    ' Deletes every warehouse movement linked to the list row, in addition to the
                    ' location movements removed above.
                    For Each ObjMov As FunzioniMagazzino.MovimentoMagazzino In RecuperaMovimentiMagazzinoDaChiaveRigaListaMov(Nothing, Nothing, ObjRigaListaMov.Chiave)
                        ' Movements with a blank key are skipped rather than passed to the delete.
                        If Trim(ObjMov.Chiave) <> "" AndAlso ObjMov.Chiave <> Nothing Then
                            If Not EliminaMovimentoMagazzino(Nothing, Nothing, ObjMov.Chiave, True, False, False) Then Throw New Exception(String.Concat("er_EliminaMovimentoMagazzino_", ObjMov.Chiave))
                        End If
                    Next

                End If

            Next

            ' Filter that selects the list header in dt_maga_list by its key.
            Dim myShift As New Specialized.StringCollection

            myShift.Add("CHIAVE=" & ObjLista.Chiave)
            ' Clears the MAGAZZINIERE field of the list header. The call must return 1, and any
            ' other value fails the unlock before the state is changed.
            If Utility.SetFlag(Nothing, Nothing, "dt_maga_list", "", "MAGAZZINIERE", myShift) <> 1 Then Throw New Exception("er_SbloccaListaMovimentazione_Magazziniere_Blank")

            '### Imposto nuovo stato Aperta
            If Not SettaStatoListaMovimentazione(DBdata, DBdataTran, ObjLista, ListaRighe, StatoListaMovimentazione.Aperta) Then Throw New Exception(String.Concat("er_SettaStatoListaMovimentazione_", ObjLista.Chiave))
            '####################################################################################################################################################################################################################

            LocalDBData.Close()
            ' The local connection is closed on success too; the Finally block only closes it if
            ' it is still open.
            Return True

        Catch ex As Exception
            ' The caller's transaction is neither committed nor rolled back here; the caller must
            ' act on the False result.
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally

            ' Covers exits through Return True, Return False and exceptions alike.
            If LocalDBData.State <> ConnectionState.Closed Then LocalDBData.Close()

        End Try

    End Function


    ''' <summary>
    ''' For each distinta key, deletes the warehouse movements with causale
    ''' CaricoComponentiSuCommessa that match the distinta's product and job-order detail row. It
    ''' then lowers that detail row's InCommessa quantity by the total deleted. With the default
    ''' ChiaveRigaLista of 0, only movements whose ChiaveRigaLista is 0 match.
    ''' </summary>
    Public Function RicaricaQtaInCommessaDaPrelieviOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ListaChiaviDistinta As ArrayList, Optional ChiaveRigaLista As Integer = 0) As Boolean
        Try
            Dim oImp As New FunzioniOrdiniProduzione(Login)
            Dim oCom As New FunzioniCommessa(Login)
            Dim objDistinta As New FunzioniOrdiniProduzione.DistintaOrdine
            Dim objRigaComm As New FunzioniCommessa.DettaglioRigaCommessa
            Dim ListaMovMagErr As ArrayList = Nothing
            Dim recMov As New FunzioniMagazzino.MovimentoMagazzino
            Dim ObjParametri As Dictionary(Of String, String)
            Dim objCausaleOrdini As FunzioniMagazzino.CausaliMovimentoMagazzino
            Dim objRigaList As New FunzioniMagazzino.RigaListaMovimentazione


            '### Parametri Magazzino
            ObjParametri = Utility.GetParameters("GestioneMagazzino", "", True)

            '### Verifico Causale
            objCausaleOrdini = RecuperaCausaleMovimentoDaComportamentoCausale(DBdata, DBdataTran, ComportamentoCausale.CaricoComponentiSuCommessa)
            ' No causale configured for CaricoComponentiSuCommessa makes the function fail before
            ' any movement is read.
            If Trim(objCausaleOrdini.Codice) = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.CaricoComponentiSuCommessa)

            ' A positive row key must point to an existing list row, otherwise the reversal fails.
            If ChiaveRigaLista > 0 Then
                objRigaList = RecuperaRigaListaMovimentazione(DBdata, DBdataTran, ChiaveRigaLista)
                If Not objRigaList.Chiave > 0 Then Throw New Exception("er_RecuperaRigaListaMovimentazione_" & ChiaveRigaLista)
            End If
            Dim xQtaMov, QtaOrig As Decimal


            '#########################################################################################################################################################################
            '---Per ogni ID Distinta dei componenti prelevati---------------------------------------------------------------------------------------------
            QtaOrig = 0
            ' Totals are reset again for each distinta row, so each job-order detail row is
            ' decreased only by its own movements.
            xQtaMov = 0
            For Each ChiaveOrdineProd As Integer In ListaChiaviDistinta

                '### RECUPERO LA DISTINTA  ###############################################################################################################################################################
                '#########################################################################################################################################################################################
                objDistinta = oImp.RecuperaDistinta(DBdata, DBdataTran, ChiaveOrdineProd)
                ' A key of zero or less means the distinta row was not found.
                If Not objDistinta.Chiave > 0 Then Throw New Exception("er_RecuperaDistinta_" & ChiaveOrdineProd)

                '### RECUPERO I MOVIMENTI DI PRELIEVO ###################################################################################################################################################
                '########################################################################################################################################################################################
                ListaMovMagErr = RecuperaMovimentiMagazzinoDaChiaveRigaOrdine(DBdata, DBdataTran, objDistinta.ChiaveOrdine, 0, TelnoVan.TelnoVan.TipoOrdine.ORDPRZ)
                ' Loads every warehouse movement of the production order owning this distinta
                ' (order key, row 0, type ORDPRZ); Nothing is a read failure.
                If ListaMovMagErr Is Nothing Then Throw New Exception("er_RecuperaMovimentiMagazzinoDaChiaveRigaOrdine_" & objDistinta.ChiaveOrdine & "_ORDPRZ")

                '### PER OGNI PRELIEVO TROVATO ##########################################################################################################################################################
                '########################################################################################################################################################################################
                If objDistinta.ChiaveDettaglioRigaCommessa > 0 Then

                    '#### recupero dettaglio riga commessa####################################################################################################################################################
                    '#########################################################################################################################################################################################
                    QtaOrig = 0
                    xQtaMov = 0
                    ' Read once per distinta row; the check in the movement loop compares against
                    ' this value, not an updated one.
                    objRigaComm = oCom.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, objDistinta.ChiaveDettaglioRigaCommessa)
                    If (Not objRigaComm.Chiave > 0) Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & objDistinta.ChiaveDettaglioRigaCommessa)

                    For Each recMov In ListaMovMagErr
                        ' Causale and product codes are compared after Trim, so padded values
                        ' stored in the database still match.
                        If Trim(recMov.Causale) = Trim(objCausaleOrdini.Codice) AndAlso recMov.ChiaveDettaglioRigaCommessa = objDistinta.ChiaveDettaglioRigaCommessa AndAlso Trim(recMov.Prodotto) = Trim(objDistinta.CodiceProdotto) Then

                            ' Only movements created by the given list row are reversed; others of
                            ' the same order stay.
                            If recMov.ChiaveRigaLista = ChiaveRigaLista Then
                                ' Example: InCommessa 5 with matching movements of 3 and 8. The 3
                                ' is deleted and counted, the 8 is left in place, and xQtaMov ends
                                ' at 3.
                                If objRigaComm.QuantitaInCommessa >= recMov.Quantita Then
                                    xQtaMov += recMov.Quantita

                                    ' Deleted within the caller's transaction, so a later failure
                                    ' leaves the rollback to the caller.
                                    If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, recMov.Chiave) Then Throw New Exception("er_EliminaMovimentoMagazzino_" & recMov.Chiave)

                                End If
                            End If

                        End If
                    Next

                    '########################################################################################################################################################################################
                    If xQtaMov > 0 Then
                        ' One update per distinta row, with the summed quantity made negative; it
                        ' is skipped when nothing was deleted.
                        If Not oCom.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objRigaComm.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, CDec(xQtaMov) * (-1)) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & objRigaComm.Chiave)
                    End If

                End If

            Next

            ' Reaching here means every distinta key was processed without error.
            Return True

        Catch ex As Exception

            ' Logs and returns False without touching the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Self-contained entry point: opens a transaction on DBData, runs the transactional overload
    ''' and commits only if it succeeds. DBDataRead is passed through unchanged.
    ''' </summary>
    Public Function RicreaListaMovimentazioneConResiduo(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ObjListaOri As ListaMovimentazione, ObjConfig As ListaMagazzinoDefault) As Boolean
        Dim DBTran As OdbcTransaction = Nothing

        Try

            ' DBData must already be open, since no Open call is made here.
            DBTran = DBData.BeginTransaction

            ' The overload reports failure as False, so it is turned into an exception to reach
            ' the rollback in the Catch.
            If Not RicreaListaMovimentazioneConResiduo(DBDataRead, DBData, DBTran, ObjListaOri, ObjConfig) Then Throw New Exception("er_RicreaListaMovimentazioneConResiduo_" & ObjListaOri.Chiave)

            DBTran.Commit()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' DBTran stays Nothing if BeginTransaction itself failed, and only then is the
            ' rollback skipped.
            If Not DBTran Is Nothing Then DBTran.Rollback()

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds lists according to the type of the original list. PrelievoOrdPrz regenerates lists
    ''' from the production programs that are still open, and Logistica copies the unfinished
    ''' quantities into a new list. Any other type does nothing and returns True.
    ''' </summary>
    Public Function RicreaListaMovimentazioneConResiduo(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjListaOri As ListaMovimentazione, ObjConfig As ListaMagazzinoDefault) As Boolean

        Try
            ' Starts empty, so the empty-list cleanup loop does nothing when no program qualifies.
            Dim ListaChiavi As New List(Of Integer)

            Select Case ObjListaOri.Tipo
                Case FunzioniMagazzino.TipoListaMovimentazione.PrelievoOrdPrz

                    Dim oImp As New FunzioniOrdiniProduzione(Login)

                    ' Dictionaries keyed by program and order key keep each program and order from
                    ' being read or added twice.
                    Dim ListaOrd As New Dictionary(Of Integer, FunzioniOrdiniProduzione.OrdineProduzione)
                    Dim ListaProg As New Dictionary(Of Integer, FunzioniOrdiniProduzione.ProgrammaProduzione)

                    Dim OrdProd As New FunzioniOrdiniProduzione.OrdineProduzione
                    Dim ProgProd As New FunzioniOrdiniProduzione.ProgrammaProduzione

                    Dim ListaIdProg As String = ""

                    ' ChiaviOrigine is a comma-separated list of program keys; for example "7,9,7"
                    ' handles 7 and 9 once each, because the repeat of 7 is found in ListaProg.
                    For Each ChiaveOrig As String In ObjListaOri.ChiaviOrigine.Split(",")
                        '### AGGIUNGO CHIAVE SESSIONE
                        If Not ListaProg.ContainsKey(ChiaveOrig) Then
                            ' A non-numeric key makes Integer.Parse throw, which ends the rebuild
                            ' with False.
                            ProgProd = oImp.RecuperaProgrammaProduzione(DBData, DBDataTran, Integer.Parse(ChiaveOrig))
                            If ProgProd.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & ChiaveOrig)
                            ' Confirmed-finished programs are skipped before being stored, so a
                            ' repeat of their key is read again and skipped again.
                            If ProgProd.StatoProgramma = FunzioniOrdiniProduzione.StatoOrdineProduzione.FinitoConfermato Then Continue For
                            '#####################################################################

                            'AGGIUNGO IL PROGRAMMA ALLA DI APPOGGIO DEI PROGRAMMI LAVORI
                            ListaProg.Add(ChiaveOrig, ProgProd)


                            'CONTROLLO SE L'ORDINE è GIA STATO AGGIUNTO ALLA LISTA ORDINI
                            If Not ListaOrd.ContainsKey(ProgProd.ChiaveOrdine) Then
                                ' Each order is read only for its first program; later programs of
                                ' the same order use the dictionary entry.
                                OrdProd = oImp.RecuperaRigaOrdineProduzione(DBData, DBDataTran, ProgProd.ChiaveOrdine)
                                If OrdProd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ProgProd.Chiave)
                                ' When the order is confirmed finished, the program stays in
                                ' ListaProg but its key is not appended to ListaIdProg, so no list
                                ' is created for it. The order is not stored either, and is read
                                ' again for its next program.
                                If OrdProd.StatoOrdine = FunzioniOrdiniProduzione.StatoOrdineProduzione.FinitoConfermato Then Continue For

                                'ALLORA AGGIUNGIAMO L'ORDINE DI PRODUZIONE ALLA LISTA PER EVITARE RIPETIZIONI
                                ListaOrd.Add(ProgProd.ChiaveOrdine, OrdProd)
                            End If

                            'COSTRUIAMO LA STRINGA CON LE CHIAVI DEI PROGRAMMI
                            ListaIdProg &= ProgProd.Chiave & ","

                        End If
                    Next

                    '### RIMUOVO GLI ULTIMI ,
                    ListaIdProg = ListaIdProg.TrimEnd(",")

                    ' Lists are created only when at least one program key survived the filters;
                    ' otherwise ListaChiavi stays empty.
                    If Trim(ListaIdProg) <> "" Then
                        '### CREO LE MOVIMENTAZIONI
                        ListaChiavi = CreaListaMovimentazioneDaProgrammiProduzione(DBData, DBDataTran, ListaIdProg, "", ObjConfig.UbicazioneOrigine, ObjConfig.UbicazioneDestinazione, ListaIdProg.Count = 1, False, ObjListaOri.Chiave)
                        ' Nothing or an empty result counts as a creation failure.
                        If ListaChiavi Is Nothing OrElse ListaChiavi.Count <= 0 Then Throw New Exception("er_CreaListaMovimentazioneDaProgrammiProduzione_" & ObjListaOri.Chiave)
                    End If

                    '### CICLO PER CERCARE EVENTUALI LISTE CON RIGHE VUOTE
                    For Each Chiave As Integer In ListaChiavi

                        'TROVO LE RIGHE DI MOVIMENTAZIONE
                        Dim ListaRigHead As ArrayList = RecuperaRigheListaMovimentazione(DBData, DBDataTran, Chiave, False)
                        ' Each newly created list is re-read for its rows; Nothing is a read
                        ' failure.
                        If ListaRigHead Is Nothing Then Throw New Exception("er_RecuperaRigheListaMovimentazione_" & Chiave)

                        '### SE LA LSITA NON HA RIGHE LA CANCELLO
                        If ListaRigHead.Count = 0 Then
                            ' Lists created without any row are deleted, so only lists with work
                            ' remain.
                            If Not EliminaListaMovimentazione(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaListaMovimentazione_" & Chiave)
                        End If

                    Next

                ' Logistica: the rows of the original list are copied into a new list that keeps
                ' only the unfinished quantities.
                Case FunzioniMagazzino.TipoListaMovimentazione.Logistica

                    ' Passes True here, where the production branch passes False for the same
                    ' argument.
                    Dim ListaRigHead As ArrayList = RecuperaRigheListaMovimentazione(DBData, DBDataTran, ObjListaOri.Chiave, True)
                    If ListaRigHead Is Nothing Then Throw New Exception("er_RecuperaRigheListaMovimentazione_" & ObjListaOri.Chiave)

                    ' When no row is returned, no new list is created and the function still
                    ' succeeds.
                    If ListaRigHead.Count > 0 Then

                        ' The next list number comes from the counter named in
                        ' ObjConfig.CodiceContatore; a blank number is a failure.
                        Dim NumeroLista As String = RecuperaProssimoNumeroLista(DBData, DBDataTran, Trim(ObjConfig.CodiceContatore), True)
                        If Trim(NumeroLista) = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & Trim(ObjConfig.CodiceContatore))

                        Dim DescrLista As String = ObjListaOri.Descrizione
                        ' The new list takes its type, warehouses and entity from the
                        ' configuration and its origin keys from the original list. It also
                        ' records the original's key, uses today's date as yyyyMMdd and starts in
                        ' state Aperta.
                        Dim ChiaveNewLista As Integer = InserisciListaMovimentazione(DBData, DBDataTran, NumeroLista, Date.Now.ToString("yyyyMMdd"), DescrLista, ObjConfig.TipoLista, ObjConfig.MagazzinoOrigine, ObjConfig.MagazzinoDestinazione, "", ObjListaOri.ChiaviOrigine, ObjConfig.CodiceEntita, ObjConfig.Codice, 0, ObjListaOri.TipoChiaviOrigine, ObjConfig.TipoRiaperturaListeDerivate, ObjListaOri.Chiave, FunzioniMagazzino.StatoListaMovimentazione.Aperta)
                        ' A key of zero or less means the insert failed.
                        If ChiaveNewLista <= 0 Then Throw New Exception("er_InserisciListaMovimentazione_RiapriLista_" & ObjListaOri.Chiave)


                        For Each RigList As RigaListaMovimentazione In ListaRigHead

                            ' Each copied row gets the residual quantity Quantita -
                            ' QuantitaCompletata, for example 10 - 4 = 6. Locations and source
                            ' warehouse come from the configuration, not from the original row.
                            If InserisciRigaListaMovimentazione(DBData, DBDataTran, ChiaveNewLista, RigList.CodiceProdotto, RigList.UM, RigList.Quantita - RigList.QuantitaCompletata, ObjConfig.TipoLista, RigList.ChiaveOrigine, RigList.ListaChiaviRigheOrigine, RigList.ChiaveTestataLotto, RigList.ChiaveLotto, False, ObjConfig.UbicazioneOrigine, ObjConfig.UbicazioneDestinazione, ObjConfig.MagazzinoOrigine, RigList.TipoListaChiaviOrigine) <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_CopiaListaOri_" & RigList.Chiave)

                        Next

                        Dim newLista As FunzioniMagazzino.ListaMovimentazione = RecuperaListaMovimentazione(DBData, DBDataTran, ChiaveNewLista)
                        ' The new list is re-read so its key comes from the stored record before
                        ' the state change.
                        If newLista.Chiave <= 0 Then Throw New Exception("er_RecuperaListaMovimentazione_" & ChiaveNewLista)


                        ' Only when derived lists are enabled and the reopening type is not
                        ' NonRiaprire is the new list moved to Attesa; otherwise it stays Aperta
                        ' as inserted.
                        If ObjConfig.GeneraListeDerivate AndAlso ObjConfig.TipoRiaperturaListeDerivate <> TipoRiaperturaLista.NonRiaprire Then

                            If Not SettaStatoListaMovimentazione(DBData, DBDataTran, newLista.Chiave, FunzioniMagazzino.StatoListaMovimentazione.Attesa) Then Throw New Exception("er_ImpostaStatoListaMovimentazione_" & ObjListaOri.Chiave)


                        End If
                    End If

            End Select


            ' Also reached by list types not handled by the Select Case.
            Return True
        Catch ex As Exception
            ' Logs and returns False, leaving the caller's transaction to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#Region "Blocco Lista"

    ''' <summary>
    ''' Self-contained lock: opens its own connection and transaction, commits when the overload
    ''' returns True and rolls back when it returns False.
    ''' </summary>
    Public Function BloccaRecordListaMovimentazione(ChiaveLista As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction

            Dim ris As Boolean = BloccaRecordListaMovimentazione(DBData, DBTran, ChiaveLista)

            If ris Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If

            ' Closed explicitly on the normal path; the Finally block covers the exception path.
            DBData.Close()
            Return ris
        Catch ex As Exception

            ' DBTran is Nothing only if the failure happened before BeginTransaction.
            If DBTran IsNot Nothing Then DBTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Runs after either Return, so the connection never stays open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Locks the dt_maga_list record of the given list inside the caller's transaction, unless it
    ''' is already locked.
    ''' </summary>
    Public Function BloccaRecordListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveLista As Integer) As Boolean

        Try

            '*** Elenco tabelle da locckare con lo stesso criterio di accesso
            Dim ListaRICHIAVE As New Specialized.StringCollection
            ' Filter that identifies the list record by its key; the same criterion is used for
            ' both the check and the lock.
            ListaRICHIAVE.Add("CHIAVE=" & ChiaveLista)

            '*** VERIFICO SE è GIà LOCKATO IN TAL CASO NON LO RIBLOCCO
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, ListaRICHIAVE, "dt_maga_list").isLock Then
                ' The lock is written with "SessionID" and "GestioneMagazzino" as arguments; a
                ' False result fails the whole call. An already-locked record skips this and still
                ' returns True.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_maga_list", ListaRICHIAVE, True, "SessionID", "GestioneMagazzino", True) Then Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch ex As Exception

            ' Logs and returns False; the self-contained overload then rolls back its own
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region


End Class
