' Moves the rows of a supplier delivery note into an acceptance warehouse, and reads the staging
' rows of a text import. SpostaInAccettazione first updates the note header, then handles each
' product row bound for the header's arrival warehouse. For each such row it posts an unload
' movement from the row's warehouse and a load movement into the acceptance warehouse that points
' back to the unload. It then rewrites the row's warehouse and lot. Reads of the note, product,
' warehouse and order data use DBDataRead, while every write shares DBData and DBDataTran, so the
' caller decides whether to commit. The import-row readers and the insert wrapper that open their
' own connection all delegate to overloads that take a connection and transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniDDTFornitore

#Region "Metodi memorizzazione righe provenienti da import txt"

    ''' <summary>
    ''' Returns True only when every step completes. Any failure throws inside the Try, is logged
    ''' and turns into False. Nothing is rolled back here, so on False the caller must roll back
    ''' DBDataTran to discard the header change and any movements already posted for earlier rows.
    ''' </summary>
    Public Function SpostaInAccettazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                          ByRef DBDataRead As OdbcConnection, ByVal ChiaveDDT As Integer, _
                          ByVal MagaAcc As String, ByVal dataAcc As Integer) As Boolean

        ' Stays True unless the Catch runs; no step sets it to False directly.
        Dim Ris As Boolean = True


        Try
            Dim FunzioniDitteMagazzino As New FunzioniMagazzino(Login)
            Dim FunzioniDitteAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniDitteOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniDitteOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim FunzioniDitteProdotti As New FunzioniProdotti(Login)
            Dim FunzioniDitteControlloQualita As New FunzioniControlloQualita(Login)
            Dim StructTestata As TestataDDTFornitore
            Dim StructCausale As FunzioniAnagrafiche.CausaleAcquisto
            Dim TipoRif As String = ""

            ' The header is read on the separate read connection; a Chiave of zero or less means
            ' no note was found for ChiaveDDT.
            StructTestata = RecuperaTestataDDTFornitore(DBDataRead, ChiaveDDT)
            If StructTestata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTFornitore_ " & ChiaveDDT)
            End If

            ' The purchase causal is read inside the write transaction. An empty or blank code is
            ' treated as not found.
            StructCausale = FunzioniDitteAnagrafiche.RecuperaCausaleAcquisto(DBData, DBDataTran, StructTestata.Causale)
            If (StructCausale.Codice Is Nothing OrElse StructCausale.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaCausaleAcquisto")
            End If

            ' The two receipt-from-customer causals make every movement refer to a customer; all
            ' other causals refer to a supplier. TipoRif is passed to both movements of every row.
            If StructCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente OrElse StructCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente Then
                TipoRif = "CLIENTE"
            Else
                TipoRif = "FORNITORE"
            End If

            ' The acceptance warehouse is stored before the header is modified and before any row
            ' is moved, so a failure here stops the method before any movement exists.
            If Not ImpostaMagazzinoAccettazione(DBData, DBDataTran, ChiaveDDT, MagaAcc) Then
                Throw New Exception("er_ImpostaMagazzinoAccettazione_" & ChiaveDDT)
            End If

            ' Rewrites the header with its own loaded values, except dataAcc, which is passed in
            ' two date positions, and the MaterialeInEntrata.InAccettazione state.
            If Not ModificaTestataDDTFornitore(DBData, DBDataTran, StructTestata.Chiave, StructTestata.NumeroDDT, StructTestata.DataDDT,
                                               dataAcc, StructTestata.ModalitaPagamento, StructTestata.Cig, StructTestata.Cup,
                                               StructTestata.DataArrivo, StructTestata.DataArrivoEffettivo, StructTestata.NotaSpedizione,
                                               MaterialeInEntrata.InAccettazione, StructTestata.modCons, StructTestata.modSped, dataAcc, StructTestata.NumeroSpedizione,
                                               StructTestata.IdTrasporto, StructTestata.Colli, StructTestata.Pallet, StructTestata.ColliSfusi, True) Then
                Throw New Exception("er_ModificaTestataDDTFornitore_" & StructTestata.Chiave)
            End If

            'Aggiorno le variabili perchè devo aggiornare i valori che me li riporta nel caricamento espositivo
            StructTestata.MagaAccettazione = MagaAcc
            ' The in-memory header must match what was just written, because the acceptance
            ' warehouse lookup and the lot lookup below read StructTestata.MagaAccettazione rather
            ' than MagaAcc.
            StructTestata.DataAccettazione = dataAcc

            ' A Nothing result means the read failed; an empty list is valid and simply moves no
            ' rows.
            Dim ArrRighe As ArrayList = RecuperaRigheDDTFornitore(DBDataRead, StructTestata.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, False, "", "", "", "")
            If ArrRighe Is Nothing Then
                Throw New Exception("er_RecuperaRigheDDTFornitore_" & StructTestata.Chiave)
            End If


            '-- non ho desiderio di  passare tre intere liste di tutti i prodotti, magazzini e cos' via 
            '-- preferisco quindi conservare una piccola struttura che (lazy loading)
            'conserva solo quelli che mi servono 
            Dim liT_Magazzino As New Hashtable
            ' Holds the source warehouse of the current row. It is reused across iterations and
            ' refilled from liT_Magazzino or from the database.
            Dim toF_Magazzino As New FunzioniMagazzino.Magazzino

            ' The acceptance warehouse is looked up once, because every row is loaded into it. Its
            ' code and default receiving location are used for each load movement and for the row
            ' update.
            Dim toF_MagazzinoArrivo As FunzioniMagazzino.Magazzino = FunzioniDitteMagazzino.RecuperaInformazioniMazzino(DBDataRead, StructTestata.MagaAccettazione)
            If (toF_MagazzinoArrivo.Codice Is Nothing OrElse toF_MagazzinoArrivo.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaInformazioniMazzino_ " & StructTestata.MagaAccettazione)
            End If

            'pure qui preferisco lascire in vita  un qualcosa che rassomigli ad un combtebuto 
            Dim liT_TestOrdAcq As New Hashtable
            ' Caches keyed by order row key (liT_TestOrdAcq, liT_TestOrdLav) and by product code
            ' (liT_Prodotto). Each key is looked up at most once per call, however many note rows
            ' repeat it.
            Dim liT_TestOrdLav As New Hashtable
            Dim liT_Prodotto As New Hashtable

            ' These holders keep the last loaded order row and product configuration between
            ' iterations. Each one is overwritten before it is used for the current row.
            Dim stT_OrdAcq As New FunzioniOrdiniAcquisto.RigaOrdineAcquisto
            Dim stT_OrdLav As New FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
            Dim stT_ProdConfigurazione As New FunzioniProdotti.ParametriControlloQualita
            ' The two lot stock records: the one the row currently points to, and the matching one
            ' in the acceptance warehouse.
            Dim stT_giacLottoAcc As FunzioniControlloQualita.GiacenzaLotto
            Dim stT_giacLottoColl As FunzioniControlloQualita.GiacenzaLotto


            ' Rows that are not products, or whose destination differs from the header's
            ' magaArrivoMerce, are skipped. They are neither moved nor updated.
            For Each riga As RigaDDT In ArrRighe
                ' NOT-- I prodotti a magazzino sono solo quelli cicli attivi 
                If riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then Continue For
                'NOT le ubicazioni di  destinazione sono posizionate questa 
                If riga.MagazzinoDestinazione <> StructTestata.magaArrivoMerce Then Continue For


                '-- carico lazy le informazioni del mio prodootto
                If liT_Prodotto.ContainsKey(riga.Prodotto) Then
                    ' The product configuration is cached even when the lookup found nothing. A
                    ' Chiave of zero or less later just skips the lot handling.
                    stT_ProdConfigurazione = liT_Prodotto(riga.Prodotto)
                Else
                    stT_ProdConfigurazione = FunzioniDitteProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataRead, riga.Prodotto)
                    liT_Prodotto.Add(riga.Prodotto, stT_ProdConfigurazione)
                End If

                '-- carico lazy anche il magazzino che è un dato importante 
                If liT_Magazzino.ContainsKey(riga.MagazzinoDestinazione) Then
                    ' The source warehouse is cached only after its code was confirmed non-blank,
                    ' so the cache never holds a failed lookup.
                    toF_Magazzino = liT_Magazzino(riga.MagazzinoDestinazione)
                Else
                    toF_Magazzino = FunzioniDitteMagazzino.RecuperaInformazioniMazzino(DBDataRead, riga.MagazzinoDestinazione)
                    If (toF_Magazzino.Codice Is Nothing OrElse toF_Magazzino.Codice.Trim = "") Then
                        Throw New Exception("er_RecuperaInformazioniMazzino_ " & riga.MagazzinoDestinazione)
                    End If

                    liT_Magazzino.Add(riga.MagazzinoDestinazione, toF_Magazzino)
                End If


                ' Reset for every row, so a row with no order link, or with an order type other
                ' than the two below, passes an empty number, date 0 and an empty order type to
                ' both movements.
                Dim NumeroOrdine As String = ""
                Dim DataOrdine As Integer = 0
                Dim TipoOrdine As TelnoVan.TelnoVan.TipoOrdine = Nothing

                ' Only rows linked to an order row copy the order number and date into the
                ' movements.
                If riga.ChiaveRigaOrdine > 0 Then
                    '-- riporto anche il numero d'ordine quando presente 
                    Select Case riga.TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                            '-- il documento ha un riferimento esterno
                            If liT_TestOrdAcq.ContainsKey(riga.ChiaveRigaOrdine) Then
                                ' A purchase order row missing from the cache is loaded; one that
                                ' is not found (Chiave zero or less) aborts the whole move.
                                stT_OrdAcq = liT_TestOrdAcq(riga.ChiaveRigaOrdine)
                            Else
                                stT_OrdAcq = FunzioniDitteOrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBDataRead, riga.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                If stT_OrdAcq.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaRigaOrdineAcquisto_ " & riga.ChiaveRigaOrdine)
                                End If
                                liT_TestOrdAcq.Add(riga.ChiaveRigaOrdine, stT_OrdAcq)
                            End If
                            TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                            NumeroOrdine = stT_OrdAcq.NumeroOrdine
                            DataOrdine = stT_OrdAcq.DataOrdine
                        ' Same caching and not-found rule as the purchase branch, applied to
                        ' work-order rows in their own cache.
                        Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavorazione
                            If liT_TestOrdLav.ContainsKey(riga.ChiaveRigaOrdine) Then
                                stT_OrdLav = liT_TestOrdLav(riga.ChiaveRigaOrdine)
                            Else
                                stT_OrdLav = FunzioniDitteOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBDataRead, riga.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                If stT_OrdLav.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaRigaOrdineContoLavoro_ " & riga.ChiaveRigaOrdine)
                                End If
                                liT_TestOrdLav.Add(riga.ChiaveRigaOrdine, stT_OrdLav)
                            End If
                            TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavorazione
                            NumeroOrdine = stT_OrdLav.NumeroOrdine
                            DataOrdine = stT_OrdLav.DataOrdine
                    End Select
                End If

                '---- qui devo esplodere le due giacenze 
                Dim ChiaveGiacAcc As Integer = 0
                Dim chiaveTestataLottoAcc As Integer = 0
                Dim ChiaveGiacColl As Integer = 0
                Dim chiaveTestataLottoColl As Integer = 0
                ' Lot stock is split only when the product has a quality configuration, its
                ' receiving inspection plan is not TuttiICapi, and the causal is none of the three
                ' return causals. Otherwise both lot keys stay 0 and the movements carry no lot.
                If stT_ProdConfigurazione.Chiave > 0 _
                    AndAlso stT_ProdConfigurazione.ControlloQualita_RicezioneAcquisto <> FunzioniControlloQualita.PianoIspezione.TuttiICapi _
                    AndAlso StructCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente _
                    AndAlso StructCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore _
                    AndAlso StructCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt Then


                    ' In that case the row must already carry a lot; without one the move fails,
                    ' reported with the row key.
                    If riga.ChiaveLotto <= 0 Then
                        Throw New Exception("er_ChiaveLotto_" & riga.Chiave)
                    End If

                    '-- ho bisogno di recuperare la  giacenza acquisita 
                    stT_giacLottoAcc = FunzioniDitteControlloQualita.RecuperaGiacenzaLotto(DBData, DBDataTran, riga.ChiaveLotto)
                    ' The row's lot key is read as a lot stock record within the transaction; it
                    ' must exist.
                    If stT_giacLottoAcc.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaGiacenzaLotto_" & riga.ChiaveLotto)
                    End If

                    ' The unload movement is tied to the lot stock the row currently points to.
                    ChiaveGiacAcc = stT_giacLottoAcc.Chiave
                    chiaveTestataLottoAcc = stT_giacLottoAcc.ChiaveTestataLotto


                    '---- di questa devo ricavarmi la giacenza nel magazzino di destinazione di collaudo 
                    stT_giacLottoColl = FunzioniDitteControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, stT_giacLottoAcc.ChiaveTestataLotto, StructTestata.MagaAccettazione)
                    ' A Chiave of 0 means the same lot header has no stock record yet in the
                    ' acceptance warehouse. One is created with the same lot type, internal and
                    ' external lot and product, then read back so its keys can be used.
                    If stT_giacLottoColl.Chiave = 0 Then
                        Dim chiaveGiac As Integer = FunzioniDitteControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran,
                                           stT_giacLottoAcc.ChiaveTestataLotto, stT_giacLottoAcc.TipoLotto, stT_giacLottoAcc.LottoInterno,
                                           stT_giacLottoAcc.LottoEsterno, stT_giacLottoAcc.CodiceProdotto, StructTestata.MagaAccettazione)
                        If (chiaveGiac <= 0) Then
                            Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                        End If
                        stT_giacLottoColl = FunzioniDitteControlloQualita.RecuperaGiacenzaLotto(DBData, DBDataTran, chiaveGiac)
                    End If

                    ' This acceptance-side lot stock feeds the load movement and is written into
                    ' the row's CHIAVELOTTO below.
                    ChiaveGiacColl = stT_giacLottoColl.Chiave
                    chiaveTestataLottoColl = stT_giacLottoColl.ChiaveTestataLotto

                End If

                ' Ubicazione is computed twice per row: first in the source warehouse, then in the
                ' acceptance warehouse.
                Dim Ubicazione As String
                Dim KMovScarico, kMovCarico As Integer


                ' The receiving location in the source warehouse is derived from its code, the
                ' product and its default receiving location.
                Ubicazione = FunzioniDitteMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, toF_Magazzino.Codice, riga.Prodotto, toF_Magazzino.UbicazioneDefaultRicezione)

                'SCARICO LA QUANTITA' DEL RIGO DEL MAGAZZINO REALE
                KMovScarico = FunzioniDitteMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran, toF_Magazzino, riga.Prodotto, FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScarico, riga.UnitaMisura, riga.Quantita, riga.PrezzoInValutaAzienda, dataAcc, TipoRif, StructTestata.Fornitore, StructTestata.Chiave, riga.Chiave, StructTestata.NumeroDDT, StructTestata.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTAcquisto, riga.ChiaveOrdine, riga.ChiaveRigaOrdine, NumeroOrdine, DataOrdine, TipoOrdine, 0, 0, 0, "", 0, riga.CodiceCommessa, 0, 0, riga.VoceDiCosto, 0, ChiaveGiacAcc, chiaveTestataLottoAcc, 0, "", "", Ubicazione, 0)

                ' A movement key of zero or less means the unload was not written; nothing has
                ' been loaded yet for this row.
                If KMovScarico <= 0 Then
                    Throw New Exception("er_kMovScaricoArrivo")
                End If

                ' Same calculation, this time for the acceptance warehouse.
                Ubicazione = FunzioniDitteMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, toF_MagazzinoArrivo.Codice, riga.Prodotto, toF_MagazzinoArrivo.UbicazioneDefaultRicezione)
                'CARICO LA QUANTITA' PER IL MAGAZZINO ARCHIVISTICO NELL'UBICAZIONE DI RICEZIONE PASSIVA
                kMovCarico = FunzioniDitteMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran, toF_MagazzinoArrivo, riga.Prodotto, FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaCarico, riga.UnitaMisura, riga.Quantita, riga.PrezzoInValutaAzienda, dataAcc, TipoRif, StructTestata.Fornitore, StructTestata.Chiave, riga.Chiave, StructTestata.NumeroDDT, StructTestata.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTAcquisto, riga.ChiaveOrdine, riga.ChiaveRigaOrdine, NumeroOrdine, DataOrdine, TipoOrdine, 0, 0, 0, "", 0, riga.CodiceCommessa, 0, KMovScarico, riga.VoceDiCosto, 0, ChiaveGiacColl, chiaveTestataLottoColl, 0, "", "", Ubicazione, 0)

                ' The load passes KMovScarico in the same slot where the unload passed 0, linking
                ' the two halves of the transfer. Both use the same quantity, unit, price and
                ' dataAcc.
                If kMovCarico <= 0 Then
                    Throw New Exception("er_KMovCaricoAccettazione")
                End If

                '--- lascio anche traccia in modo esplicito dello spostamento 
                Dim query As String = "UPDATE dt_ddtfor_rows"
                ' User and program go in as ODBC positional parameters, bound in the order of the
                ' ? markers: PWUTENTE first, then PWPROGRAMMA.
                query += " SET PWDATA=CURRENT_TIMESTAMP,"
                query += " PWUTENTE=?,"
                query += " PWPROGRAMMA=?,"
                ' The warehouse code is embedded in the SQL text after ValidateString, while the
                ' lot and row keys are integers embedded directly.
                query += " MAGAZZINODESTINAZIONE='" & Utility.ValidateString(toF_MagazzinoArrivo.Codice, MatchType.EqualTo) & "',"
                ' When the lot branch was skipped, ChiaveGiacColl is 0, so the row's lot key is
                ' set to 0.
                query += " CHIAVELOTTO=" & ChiaveGiacColl
                query += " WHERE CHIAVE=" & riga.Chiave

                Dim cmdLink As New OdbcCommand(query, DBData, DBDataTran)
                cmdLink.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                cmdLink.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                ' Exactly one row must change; zero rows affected means the note row key was not
                ' found, and the move fails.
                If (cmdLink.ExecuteNonQuery() <> 1) Then
                    Throw New Exception("er_dt_ddtfor_rows_" & riga.Chiave)
                End If

            Next

        Catch ex As Exception
            ' A failure logs the exception, and the method reports it only through the return
            ' value. Rows moved before the failure remain pending in the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)
            Ris = False
        End Try

        Return Ris


    End Function

    ''' <summary>
    ''' Maps the DataRow the enumerator currently points to onto a RigaImportTXT. CInt and CStr
    ''' throw on a DBNull column, so any null in these columns makes the result Nothing. QUANTITA is
    ''' assigned without an explicit conversion.
    ''' </summary>
    Private Function RiempiStrutturaRigaImportTXT(ByVal RigheDati As IEnumerator) As RigaImportTXT
        Dim NewRigaImportTXT As RigaImportTXT

        Try
            NewRigaImportTXT = New RigaImportTXT

            ' Column names must match the dt_ddtfor_imptxt result set; a missing column throws and
            ' also yields Nothing.
            NewRigaImportTXT.Chiave = CInt(RigheDati.Current("CHIAVE"))
            NewRigaImportTXT.NumeroDDT = CStr(RigheDati.Current("NUMERODDT"))
            NewRigaImportTXT.CodiceFornitore = CStr(RigheDati.Current("CODICEFORNITORE"))
            NewRigaImportTXT.CodiceProdotto = CStr(RigheDati.Current("CODICEPRODOTTO"))
            NewRigaImportTXT.UM = CStr(RigheDati.Current("UM"))
            NewRigaImportTXT.Quantita = RigheDati.Current("QUANTITA")
            NewRigaImportTXT.Utente = CStr(RigheDati.Current("UTENTE"))
            NewRigaImportTXT.Esito = CInt(RigheDati.Current("ESITO"))
            NewRigaImportTXT.Tipo = CInt(RigheDati.Current("TIPO"))
            NewRigaImportTXT.OrdineCollegato = CStr(RigheDati.Current("ORDINECOLLEGATO"))
            NewRigaImportTXT.ChiaveRigaOrdine = CStr(RigheDati.Current("CHIAVERIGAORDINE"))
            NewRigaImportTXT.Lotti = CStr(RigheDati.Current("LOTTI"))
            NewRigaImportTXT.ChiaviLotti = CStr(RigheDati.Current("CHIAVILOTTI"))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            NewRigaImportTXT = Nothing
        End Try

        Return NewRigaImportTXT

    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString and reads without a transaction. The
    ''' Finally closes the connection whether the read succeeds or throws.
    ''' </summary>
    Public Function RecuperaRigaImportTXT(ByVal Chiave As Integer) As RigaImportTXT
        Dim structRes As RigaImportTXT
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Delegates with no transaction; the three-argument overload builds the query.
            structRes = RecuperaRigaImportTXT(DBdata, Nothing, Chiave)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            structRes = Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

        Return structRes
    End Function

    ''' <summary>
    ''' Uses the caller's open connection as is and never closes it.
    ''' </summary>
    Public Function RecuperaRigaImportTXT(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaImportTXT
        Dim structRes As RigaImportTXT

        Try
            structRes = RecuperaRigaImportTXT(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            structRes = Nothing
        End Try

        Return structRes
    End Function

    ''' <summary>
    ''' Reads one staging row by key for the current company. Rows with a null or empty DITTA are
    ''' also matched.
    ''' </summary>
    Public Function RecuperaRigaImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaImportTXT
        Dim StructRes As RigaImportTXT

        Try
            StructRes = Nothing

            Dim sql As String = "SELECT * FROM dt_ddtfor_imptxt WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim Command As OdbcCommand = Nothing
            ' The command is tied to the transaction only when one is given, so the same overload
            ' serves both plain and transactional callers.
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(sql, DBdata)
            Else
                Command = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' Login.Azienda & "" turns a Nothing company into an empty string, so the parameter
            ' always has a value.
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim adapterDitte As New OdbcDataAdapter(Command)
            Dim tableDitte As New DataTable

            adapterDitte.Fill(tableDitte)

            Dim RigheDati As System.Collections.IEnumerator = tableDitte.Rows.GetEnumerator
            ' Each row overwrites StructRes, so the result is the last row read. When no row
            ' matches, it stays Nothing, the same value the method returns on error.
            While RigheDati.MoveNext
                StructRes = RiempiStrutturaRigaImportTXT(RigheDati)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            StructRes = Nothing
        End Try

        Return StructRes
    End Function

    ''' <summary>
    ''' Opens and closes its own connection, like the single-row reader, and returns Nothing on any
    ''' error.
    ''' </summary>
    Public Function RecuperaRigheImportTXT(ByVal NumeroDDT As String, ByVal CodiceFornitore As String, ByVal Utente As String, ByVal Tipo As TipoImportTXT) As ArrayList
        Dim res As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            res = RecuperaRigheImportTXT(DBdata, Nothing, NumeroDDT, CodiceFornitore, Utente, Tipo)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            res = Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaRigheImportTXT(ByRef DBdata As OdbcConnection, ByVal NumeroDDT As String, ByVal CodiceFornitore As String, ByVal Utente As String, ByVal Tipo As TipoImportTXT) As ArrayList
        Dim res As ArrayList

        Try
            res = RecuperaRigheImportTXT(DBdata, Nothing, NumeroDDT, CodiceFornitore, Utente, Tipo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            res = Nothing
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns the unprocessed import rows (STATO null or empty) for one note number, user,
    ''' supplier and import type, in the current or unassigned company. An empty list means no rows
    ''' matched; Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaRigheImportTXT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal CodiceFornitore As String, ByVal Utente As String, ByVal Tipo As TipoImportTXT) As ArrayList
        Dim res As ArrayList

        Try
            Dim RigheDocumento As ArrayList = New ArrayList

            Dim sql As String = "SELECT * FROM dt_ddtfor_imptxt WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The note number and supplier code go through ValidateString and into the SQL text,
            ' while company and user are bound parameters. Binding order must follow the ?
            ' markers: DITTA first, then UTENTE.
            sql = sql & " AND NUMERODDT='" & Utility.ValidateString(NumeroDDT & "", MatchType.EqualTo) & "'"
            sql = sql & " AND UTENTE=?"
            sql = sql & " AND CODICEFORNITORE='" & Utility.ValidateString(CodiceFornitore & "", MatchType.EqualTo) & "'"
            sql = sql & " AND TIPO=" & int32.Parse(Tipo)
            ' The command without a transaction is replaced by one bound to DBdataTran whenever a
            ' transaction is passed.
            Dim Command As New OdbcCommand(sql, DBdata)
            If Not DBdataTran Is Nothing Then
                Command = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Command.Parameters.AddWithValue("@UTENTE", Utente & "")

            Dim adapterDitte As New OdbcDataAdapter(Command)
            Dim tableDitte As New DataTable

            adapterDitte.Fill(tableDitte)

            Dim RigheDati As System.Collections.IEnumerator = tableDitte.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' A row that fails mapping is added as Nothing, so callers may find Nothing
                ' entries inside a non-Nothing list.
                RigheDocumento.Add(RiempiStrutturaRigaImportTXT(RigheDati))
            End While

            res = RigheDocumento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            res = Nothing
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Runs the insert in its own connection and transaction. It commits only when the inner
    ''' overload returns a key greater than zero, and otherwise returns -1.
    ''' </summary>
    Public Function InserisciRigaImportTXT(ByVal NumeroDDT As String, ByVal CodiceFornitore As String, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal Utente As String, ByVal Tipo As TipoImportTXT, ByVal OrdineCollegato As String, ByVal Lotti As String) As Integer
        Dim Chiave As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Chiave = InserisciRigaImportTXT(DBdata, DBdataTran, NumeroDDT, CodiceFornitore, CodiceProdotto, UM, Quantita, Utente, Tipo, OrdineCollegato, Lotti)
            ' A key of zero or less is turned into an exception, so the same rollback path handles
            ' both a failed insert and a thrown error.
            If (Chiave <= 0) Then
                Throw New Exception("er_InserisciRigaImportTXT")
            End If

            DBdataTran.Commit()
            DBdata.Close()

        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Chiave = -1
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

        Return Chiave
    End Function

#End Region

End Class
