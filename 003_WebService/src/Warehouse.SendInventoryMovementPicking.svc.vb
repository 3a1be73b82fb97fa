' Implements the warehouse service operations that load inventory counts, manual stock movements
' and picking lists into the company database over ODBC. SendInventory checks every counted row in
' turn (product, unit of measure, location, lot) and writes it to a per-inventory, per-user
' temporary table. Each row runs in its own transactions, so one bad row is rolled back and
' flagged without stopping the others. SendMovement hands each row to MoveSite or CorrectionSite
' and gathers the identifiers of the rows that fail. Both picking-list methods run
' SendPickingList_OBJ inside a single transaction and report the outcome through the list's
' ErrorType.
Imports System.IO
Imports System.ServiceModel.Description
Imports PWKernel.FunzioniImportExport
Imports PWReport.FunzioniReport
Imports TelnoVan.TelnoVan
Imports TelnoVanWS.Warehouse
Imports System.Data.Odbc
Imports System.Web
Imports System.Net.Http
Imports PWKernel
Imports System.Threading.Thread
Imports System.Web.Caching
Partial Public Class Warehouse
    Implements IWarehouse

#Region "Dichiarazioni"

#End Region

#Region "Interface"

    ''' <summary>
    ''' Returns the rows it received, each with ErrorCode empty on success or set to an "er_" code
    ''' on failure. Setup failures return an empty list instead, such as a missing inventory, an
    ''' inventory that is not open, an unknown warehouse or a missing template table.
    ''' </summary>
    Public Function SendInventory(Inventory As Inventory) As List(Of Inventory_Row) Implements IWarehouse.SendInventory
        ' DBConn is used for plain lookups, while DBCopyConn carries the per-row writes inside
        ' DBCopyTrans, so lookups do not run inside the row transaction.
        Dim DBConn As New Odbc.OdbcConnection
        Dim DBCopyConn As New Odbc.OdbcConnection
        Dim DBCopyTrans As Odbc.OdbcTransaction = Nothing
        Dim DBArchivioConn As New OdbcConnection
        Dim DBArchivioTrans As Odbc.OdbcTransaction = Nothing
        Dim InventoryRows As List(Of Inventory_Row) = New List(Of Inventory_Row)
        Try
            ' Holds the GestioneMagazzino settings; the BLOCCARIGAINVENTQTAZERO, MODALITASECOM,
            ' INVENTARIORICHIEDEUM and TIPODOCUMENTOINVENTARIO keys steer the checks below.
            Dim Parameters As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            'Apro una connessione al data base.
            DBConn.ConnectionString = Login.DBAziendaString
            DBConn.Open()

            'Connetto al secondo data base per le query di recuperi
            DBCopyConn.ConnectionString = Login.DBAziendaString
            DBCopyConn.Open()

            'Connetto al database archivio per le prese di lavorazioni 
            DBArchivioConn.ConnectionString = Login.DBArchivioString
            DBArchivioConn.Open()

            'Apro l'inventario.
            Dim RecuperoInventario As FunzioniMagazzino.Inventario = FunzioniMagazzino.RecuperaInventario(DBConn, Inventory.Key)
            ' A key of zero or less means the lookup found nothing.
            If RecuperoInventario.Chiave <= 0 Then Throw New Exception("er_RecuperaInventario_" & Inventory.Key)
            If RecuperoInventario.StatoInventario <> FunzioniMagazzino.StatoInventario.ST_Aperto Then Throw New Exception("er_NoInventarioAperto_" & Inventory.Key)

            'Recupero il Magazzino
            Dim RecuperoMagazzino As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBConn, Inventory.Warehouse)
            If If(RecuperoMagazzino.Codice, "") = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & Inventory.Warehouse)

            ' An empty warehouse list on the inventory accepts any warehouse; otherwise the
            ' requested warehouse must be one of those listed.
            If RecuperoInventario.ListaMagazzini.Count > 0 AndAlso Not RecuperoInventario.ListaMagazzini.Contains(RecuperoMagazzino.Codice) Then Throw New Exception("er_magazzino_inventario_" & RecuperoMagazzino.Codice & "_" & RecuperoInventario.Chiave)


            Dim TipoDocumentoInv As String = ""
            If Parameters.ContainsKey("TIPODOCUMENTOINVENTARIO") AndAlso If(Parameters("TIPODOCUMENTOINVENTARIO"), "").Trim() <> "" Then TipoDocumentoInv = Parameters("TIPODOCUMENTOINVENTARIO")

            'Memorizzo prodotti e ubicazioni per aumentare le performance del metodo
            Dim Prodotti As Generic.Dictionary(Of String, FunzioniProdotti.Prodotto) = New Generic.Dictionary(Of String, FunzioniProdotti.Prodotto)
            Dim Ubicazioni As Generic.Dictionary(Of String, FunzioniMagazzino.Ubicazione) = New Generic.Dictionary(Of String, FunzioniMagazzino.Ubicazione)
            Dim LoadedLot As New Hashtable
            Dim ParametriControlloQualita As New Hashtable

            Dim DatiProdotto As New FunzioniProdotti.Prodotto
            Dim DatiUbicazione As New FunzioniMagazzino.Ubicazione
            Dim DatiTestataLotto As New FunzioniControlloQualita.TestataLotto
            Dim DatiParametriControlloQualita As New FunzioniProdotti.ParametriControlloQualita
            Dim UbicazioneLetta As New FunzioniMagazzino.Ubicazione
            ' Per-inventory, per-user names: inventory key 12 and user X give tm_invent_rows_12_X
            ' and tm_invent_rows_all_12_X.
            Dim TabellaInventario As String = "tm_invent_rows_" & RecuperoInventario.Chiave & "_" & Login.Utente
            Dim TabellaInventarioUnique As String = "tm_invent_rows_all_" & RecuperoInventario.Chiave & "_" & Login.Utente
            Dim Lettore As String = Inventory.User
            'Verifico che sia presente la tabella di importazione nel db aziende
            'Se non esiste la copio dal db utility
            If Not Utility.DoesTableExists(DBConn, TabellaInventario, False) Then

                ' The template table is checked on the company connection, so it must exist in the
                ' company database before the structure copy can run.
                If Not Utility.DoesTableExists(DBConn, "tp_invent_rows_lettori", False) Then Throw New Exception("er_table_not_exist tp_invent_rows_lettori")

                ' The structure copy gets its own short transaction, committed at once, so the
                ' table exists before any row transaction writes to it.
                DBCopyTrans = DBCopyConn.BeginTransaction
                If Not Utility.SQL_CopyTableStructure(DBCopyConn, DBCopyTrans, "tp_invent_rows_lettori", TabellaInventario, False, 0) Then Throw New Exception("er_SQL_CopyTableStructure tp_invent_rows_lettori " & TabellaInventario)

                DBCopyTrans.Commit()
            End If

            'Verifico che sia presente la tabella di importazione nel db aziende per memorizzare righe uniche
            'Se non esiste la copio dal db utility
            If Not Utility.DoesTableExists(DBConn, TabellaInventarioUnique, False) Then

                If Not Utility.DoesTableExists(DBConn, "tp_invent_rows_all_lettori", False) Then Throw New Exception("er_table_not_exist tp_invent_rows_all_lettori")

                DBCopyTrans = DBCopyConn.BeginTransaction
                If Not Utility.SQL_CopyTableStructure(DBCopyConn, DBCopyTrans, "tp_invent_rows_all_lettori", TabellaInventarioUnique, False, 0) Then Throw New Exception("er_SQL_CopyTableStructure tp_invent_rows_all_lettori " & TabellaInventarioUnique)

                DBCopyTrans.Commit()
            End If


            'riga di inventario
            For Each RigaLetta As Inventory_Row In Inventory.InventoryRows
                RigaLetta.ErrorCode = ""
                Try
                    'apertura della transazione per garantire la tracciabilità e le annesse correzioni manuali 
                    DBCopyTrans = DBCopyConn.BeginTransaction
                    DBArchivioTrans = DBArchivioConn.BeginTransaction

                    'Verifico se la quantità è zero e il parametro indica di bloccare l'inventario
                    If Parameters.ContainsKey("BLOCCARIGAINVENTQTAZERO") AndAlso Boolean.Parse(Parameters("BLOCCARIGAINVENTQTAZERO")) AndAlso RigaLetta.Quantity <= 0 Then
                        RigaLetta.ErrorCode = "er_invalidquantity"
                        Throw New Exception("er_quantità_non_valida_" & RigaLetta.ProductCode)
                    End If

                    'Verifico se ho recuperato il prodotto altrimenti lo recupero dalla tabella e lo memorizzo in una lista per aumentare le performance
                    If Prodotti.ContainsKey(If(RigaLetta.ProductCode, "").Trim().ToUpper) Then
                        DatiProdotto = Prodotti.Item(If(RigaLetta.ProductCode, "").Trim().ToUpper)
                    Else
                        'Recupero tramite funzioni il dato del prodotto
                        DatiProdotto = FunzioniProdotti.PrelevaProdotto(DBConn, If(RigaLetta.ProductCode, "").Trim(), False, False)

                        'Verifico se ID_CONNECT per associare il prodotto
                        If If(DatiProdotto.Codice, "").Trim() = "" AndAlso Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM")) Then

                            Dim Listaub = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(DBConn, "an_prod_pa", True)

                            If Not Listaub.Count > 0 Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")

                            Dim StrCodiceArticolo As String = ""
                            For Each DatiParametro As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In Listaub
                                If DatiParametro.Campo.StartsWith("BARCODE") Then
                                    StrCodiceArticolo = Utility.GetCodeValue(Login.DBAziendaString, DatiParametro.NomeTabella, If(RigaLetta.ProductCode, "").Trim(), DatiParametro.Campo, "CODICE", True, Nothing, "")
                                    If If(StrCodiceArticolo, "").Trim <> "" Then Exit For
                                End If
                            Next

                            If If(StrCodiceArticolo, "").Trim() = "" Then
                                RigaLetta.ErrorCode = "er_productnotfound"
                                Throw New Exception("er_prodotto_nonassociato_" & RigaLetta.ProductCode)
                            End If

                            ' The resolved product is read on the row transaction, and is cached
                            ' under the scanned code further down.
                            DatiProdotto = FunzioniProdotti.PrelevaProdotto(DBCopyConn, DBCopyTrans, If(StrCodiceArticolo, "").Trim(), False, False)

                            If If(DatiProdotto.Codice, "").Trim() = "" Then
                                RigaLetta.ErrorCode = "er_productnotfound"
                                Throw New Exception("er_PrelevaProdotto_" & StrCodiceArticolo.Trim())
                            End If

                        ElseIf If(DatiProdotto.Codice, "").Trim() = "" Then
                            RigaLetta.ErrorCode = "er_productnotfound"
                            Throw New Exception("er_PrelevaProdotto_" & RigaLetta.ProductCode)
                        End If
                        'memorizzo il dato sulla lista
                        If Not Prodotti.ContainsKey(If(RigaLetta.ProductCode, "").Trim().ToUpper) Then Prodotti.Add(If(RigaLetta.ProductCode, "").Trim().ToUpper, DatiProdotto)
                    End If

                    'Verifico se l'inventario richiede la corrispondenza dell'unità di misura
                    If Parameters.ContainsKey("INVENTARIORICHIEDEUM") AndAlso If(Parameters("INVENTARIORICHIEDEUM"), "").Trim() <> "" AndAlso Boolean.Parse(Parameters("INVENTARIORICHIEDEUM")) AndAlso If(DatiProdotto.UnitaMisura, "").Trim().ToUpper() <> If(RigaLetta.UM, "").Trim().ToUpper() Then
                        RigaLetta.ErrorCode = "er_invalidUM"
                        Throw New Exception("er_PrelevaProdotto_" & RigaLetta.ProductCode)
                    End If

                    'Verifico se ho recuperato il parametro aggiuntivo per il prodotto in oggetto
                    If ParametriControlloQualita.ContainsKey(If(DatiProdotto.Codice, "").Trim()) Then
                        DatiParametriControlloQualita = ParametriControlloQualita.Item(If(DatiProdotto.Codice, "").Trim())
                    Else
                        DatiParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBCopyConn, DBCopyTrans, DatiProdotto.Codice)
                        ParametriControlloQualita.Add(If(DatiProdotto.Codice, "").Trim(), DatiParametriControlloQualita)
                    End If


                    ' Warehouses flagged as managing locations require a location on every row.
                    If RecuperoMagazzino.Ubicazioni AndAlso If(RigaLetta.Site, "").Trim() = "" Then
                        RigaLetta.ErrorCode = "er_sitenotfound"
                        Throw New Exception("er_ubicazionevuota_P:" & RigaLetta.ProductCode & "_L:" & RigaLetta.LotNumber & "_S:" & RigaLetta.LabelNumber)
                    End If

                    If If(RigaLetta.Site, "").Trim <> "" Then
                        'Verifico se ho recuperato già l'ubicazione altrimenti la recupero e la memorizzo in una lista per aumentare le performance
                        If Ubicazioni.ContainsKey(RigaLetta.Site.ToUpper) Then
                            DatiUbicazione = Ubicazioni.Item(RigaLetta.Site.ToUpper)
                        Else
                            DatiUbicazione = FunzioniMagazzino.RecuperaUbicazione(DBConn, RigaLetta.Site)
                            If If(DatiUbicazione.Codice, "").Trim() = "" Then
                                RigaLetta.ErrorCode = "er_invalidsite"
                                Throw New Exception("er_RecuperaUbicazione_" & DatiUbicazione.Codice)
                            End If
                            Ubicazioni.Add(RigaLetta.Site.ToUpper, DatiUbicazione)
                        End If
                    End If


                    ' These defaults (zero keys, empty type) are what get written for products
                    ' without lot traceability.
                    Dim ChiaveLotto As Integer = 0
                    Dim ChiaveGiacenzaLotto As Integer = 0
                    Dim StatoLotto As Boolean = False
                    Dim TipoLotto As String = ""
                    Dim LottoInterno As String = ""
                    Dim LottoEsterno As String = ""
                    Dim DataLotto As Integer = 0
                    Dim Fornitore As String = ""

                    ' Lot handling runs only for traceable products, and a lot number is then
                    ' required.
                    If DatiParametriControlloQualita.Tracciabilita Then

                        'Verifico che se il parametro indica che il prodotto è tracciabile sia stato inserito un lotto
                        If If(RigaLetta.LotNumber, "").Trim() = "" Then
                            RigaLetta.ErrorCode = "er_lotrequired"
                            Throw New Exception("er_lottorichiesto_" & RigaLetta.ProductCode)
                        End If

                        'Verifico se ho recuperato già il lotto altrimenti lo recupero e lo memorizzo in una lista per aumentare le performance
                        If LoadedLot.ContainsKey(If(RigaLetta.LotNumber, "").Trim()) Then
                            DatiTestataLotto = LoadedLot.Item(If(RigaLetta.LotNumber, "").Trim)
                        Else
                            'Verifico se ho richiesto di assocere automaticamente il lotto
                            If Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM")) Then
                                DatiTestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBConn, RigaLetta.LotNumber, DatiProdotto.Codice)

                                If DatiTestataLotto.Chiave <= 0 Then

                                    DatiTestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBConn, RigaLetta.ProductCode, FunzioniControlloQualita.TipoLotto.TL_Replicato, RigaLetta.LotNumber, "")

                                    'Se il lotto non esiste lo creo al volo
                                    If DatiTestataLotto.Chiave <= 0 Then
                                        ' CInt of the yyyyMMdd string turns the current date into
                                        ' an eight-digit integer, the form the date fields take
                                        ' here.
                                        Dim ChiaveLottoMS As Integer = FunzioniControlloQualita.InserisciTestataLotto(DBCopyConn, DBCopyTrans, FunzioniControlloQualita.TipoLotto.TL_Interno, RigaLetta.LotNumber, "", DatiProdotto.Codice, Inventory.Warehouse, CInt(System.DateTime.Now.ToString("yyyyMMdd")), CInt(System.DateTime.Now.ToString("yyyyMMdd")), RigaLetta.Quantity, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Manuale, 0, 0, "")
                                        DatiTestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBCopyConn, DBCopyTrans, ChiaveLottoMS)

                                        If DatiTestataLotto.Chiave <= 0 Then
                                            RigaLetta.ErrorCode = "er_externallotnotfound"
                                            Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno_" & RigaLetta.LotNumber & "_P:" & RigaLetta.ProductCode & "_S:" & RigaLetta.LabelNumber)
                                        End If
                                    End If
                                End If

                            Else

                                ' A lot number made only of zeros, as long as
                                ' LunghezzaNumeroLotto, selects the replicated-lot path; any other
                                ' value must be an existing internal lot.
                                If RigaLetta.LotNumber <> "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                                    'Importo da un lotto interno
                                    DatiTestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBConn, RigaLetta.LotNumber, DatiProdotto.Codice)

                                    If DatiTestataLotto.Chiave <= 0 Then
                                        RigaLetta.ErrorCode = "er_internallotnotfound"
                                        Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & RigaLetta.LotNumber & "_P:" & RigaLetta.ProductCode & "_S:" & RigaLetta.LabelNumber)
                                    End If
                                    'Memorizzo il lotto nella lista dei lotti caricati
                                    LoadedLot.Add(If(RigaLetta.LotNumber, "").Trim, DatiTestataLotto)
                                Else

                                    DatiTestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBConn, RigaLetta.ProductCode, FunzioniControlloQualita.TipoLotto.TL_Replicato, RigaLetta.LotNumber, "")

                                    'Se il lotto ESTERNO non esiste lo creo al volo
                                    If DatiTestataLotto.Chiave <= 0 Then
                                        ' The replicated lot is created with empty internal and
                                        ' external numbers and today's date; creating it joins the
                                        ' row transaction, so a later failure on this row undoes
                                        ' it.
                                        Dim ChiaveLottoMS As Integer = FunzioniControlloQualita.InserisciTestataLotto(DBCopyConn, DBCopyTrans, FunzioniControlloQualita.TipoLotto.TL_Replicato, "", "", DatiProdotto.Codice, "", CInt(System.DateTime.Now.ToString("yyyyMMdd")), 0, RigaLetta.Quantity, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Manuale, 0, 0, "")
                                        DatiTestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBCopyConn, DBCopyTrans, ChiaveLottoMS)

                                        If DatiTestataLotto.Chiave <= 0 Then
                                            RigaLetta.ErrorCode = "er_externallotnotfound"
                                            Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno_" & RigaLetta.LotNumber & "_P:" & RigaLetta.ProductCode & "_S:" & RigaLetta.LabelNumber)
                                        End If
                                    End If

                                End If
                            End If
                        End If


                        'Verifico che il codice prodotto coincida con quello del lotto
                        If DatiTestataLotto.CodiceProdotto.Trim() <> DatiProdotto.Codice.Trim() Then
                            RigaLetta.ErrorCode = "er_productcodenotinlotcode"
                            Throw New Exception("er_lottononassociatoalprodotto_" & RigaLetta.ProductCode & "_" & DatiTestataLotto.LottoInterno)
                        End If

                        ChiaveLotto = DatiTestataLotto.Chiave
                        ' Stock is tracked per lot and warehouse; a missing stock record for this
                        ' warehouse is created inside the row transaction.
                        Dim GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBCopyConn, DBCopyTrans, DatiTestataLotto.Chiave, Inventory.Warehouse)
                        'Verifico se recuperare giacenza o crearla
                        If GiacenzaLotto.Chiave > 0 Then
                            ChiaveGiacenzaLotto = GiacenzaLotto.Chiave
                        Else

                            ChiaveGiacenzaLotto = FunzioniControlloQualita.InserisciGiacenzaLotto(DBCopyConn, DBCopyTrans, DatiTestataLotto.Chiave, DatiTestataLotto.TipoLotto, DatiTestataLotto.LottoInterno, DatiTestataLotto.LottoEsterno, DatiTestataLotto.CodiceProdotto, Inventory.Warehouse)

                            If ChiaveGiacenzaLotto <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLotto_" & DatiTestataLotto.Chiave & "_M:" & Inventory.Warehouse & "_P:" & RigaLetta.ProductCode & "_S:" & RigaLetta.LabelNumber)
                            End If
                        End If

                        ' StatoLotto is True for replicated lots and False for every other lot
                        ' type.
                        If DatiTestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.TL_Replicato Then
                            StatoLotto = True
                        Else
                            StatoLotto = False
                        End If
                        TipoLotto = DatiTestataLotto.TipoLotto
                        LottoInterno = DatiTestataLotto.LottoInterno
                        LottoEsterno = DatiTestataLotto.LottoEsterno
                        DataLotto = DatiTestataLotto.DataLotto

                    End If

                    ' Writes the counted row into the per-user temporary table; the key it returns
                    ' links any images to this row.
                    Dim ChiaveInventario As Integer = FunzioniMagazzino.InserisciRigaInventarioTempLettore(DBCopyConn, DBCopyTrans, TabellaInventario, RecuperoInventario.Chiave, DatiProdotto.Codice, Inventory.Warehouse, RigaLetta.Quantity, False, ChiaveGiacenzaLotto, ChiaveLotto, StatoLotto, TipoLotto, "", "", 0, 0, "", "", RigaLetta.LabelNumber, DatiUbicazione.Codice)
                    If ChiaveInventario <= 0 Then Throw New Exception("er_InserisciRigaInventarioTemLettore_" & RecuperoInventario.Chiave & "_" & Lettore & "_P:" & RigaLetta.ProductCode & "_U:" & DatiUbicazione.Codice & "_L:" & RigaLetta.LotNumber & "_S:" & RigaLetta.LabelNumber)

                    ' Position numbers the images of this row from 1 and is used both in the file
                    ' name and in the attachment record.
                    Dim Position As Integer = 1
                    'Verifico se memorizzo delle immagini
                    If RigaLetta.Images IsNot Nothing Then
                        For Each Immagine In RigaLetta.Images
                            ' FromBase64String throws on text that is not valid Base64, which
                            ' fails the row with er_genericerror.
                            Dim ImageBytes As Byte() = System.Convert.FromBase64String(Immagine.Image)

                            If ImageBytes.Length <= 0 Then
                                Throw New Exception("er_GetBytes_" & Immagine.Image)
                            End If

                            Dim NomeCartellaLettore As String = If(Lettore, "")
                            ' AndAlso binds tighter than OrElse here, so the reader name is
                            ' rejected when it holds characters invalid in file names, or when it
                            ' contains a dot and is made up only of dots and spaces, such as "..".
                            If NomeCartellaLettore.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse NomeCartellaLettore.Trim().Trim("."c) = "" AndAlso NomeCartellaLettore.Contains(".") Then
                                Throw New Exception("er_CartellaLettore_" & NomeCartellaLettore)
                            End If

                            ' Folder layout is the attachments path, then INVENTARIO, then the
                            ' inventory key, then the reader name.
                            Dim StrImagePath As String = Utility.CreatePath(TypePath.Path_DocumentiAllegati, "INVENTARIO", "", "", 0, "\" & RecuperoInventario.Chiave & "\" & Lettore)
                            ' Trailing and doubled backslashes are normalised: a path ending
                            ' "\12\X\" loses its last backslash before the file name is added, and
                            ' any "\\" produced by joining collapses to "\".
                            If StrImagePath.EndsWith("\") Then StrImagePath = StrImagePath.TrimEnd("\"c)
                            StrImagePath &= "\" & DatiProdotto.Codice & "_" & Position & "_" & System.DateTime.Now.ToString("yyyyMMddHHmmss") & ".WEBP"
                            StrImagePath = StrImagePath.Replace("\\", "\")
                            ' The name holds product, position and a per-second timestamp, so a
                            ' retry within the same second overwrites the earlier file.
                            If System.IO.File.Exists(StrImagePath) Then System.IO.File.Delete(StrImagePath)

                            'creo il file immagine
                            System.IO.File.WriteAllBytes(StrImagePath, ImageBytes)

                            ' The attachment record goes to the "all" table, tied to the inventory
                            ' row key, with the path passed through Utility.CryptData.
                            Dim InsertResult As Boolean = FunzioniMagazzino.InserisciAllegatoTempLettore(DBCopyConn, DBCopyTrans, TabellaInventarioUnique, ChiaveInventario, Position, "Inventario " & DatiProdotto.Codice, TipoDocumentoInv, Utility.CryptData(StrImagePath))
                            If Not InsertResult Then Throw New Exception("er_InserisciAllegato_" & DatiProdotto.Codice)

                            Position += 1
                        Next
                    End If


                    'aggiorno il documento temporaneo
                    DBCopyTrans.Commit()
                    ' Clearing the reference stops the catch blocks from calling Rollback on a
                    ' transaction that is already committed.
                    DBCopyTrans = Nothing
                    DBArchivioTrans.Commit()
                Catch ex As Exception
                    ' A specific code set before the throw is kept; any other failure, such as a
                    ' database exception, is reported as er_genericerror.
                    If If(RigaLetta.ErrorCode, "").Trim() = "" Then
                        RigaLetta.ErrorCode = "er_genericerror"
                    End If
                    Utility.LogRecord(ex, "WebService_" & Inventory.User)

                    'rollback transaction
                    If DBCopyTrans IsNot Nothing Then DBCopyTrans.Rollback()
                    If DBArchivioTrans IsNot Nothing Then DBArchivioTrans.Rollback()
                End Try
                ' Every row is returned whether or not it succeeded, so the caller matches results
                ' to its input by position and ErrorCode.
                InventoryRows.Add(RigaLetta)
            Next

            'Chiudo la connessione
            DBCopyConn.Close()
            DBConn.Close()
            DBArchivioConn.Close()

            Return InventoryRows
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService_" & Inventory.User)
            'rollback transaction
            If DBCopyTrans IsNot Nothing Then DBCopyTrans.Rollback()
            If DBArchivioTrans IsNot Nothing Then DBArchivioTrans.Rollback()
            ' A failure outside the per-row handling discards the rows already processed and
            ' returns an empty list.
            InventoryRows = New List(Of Inventory_Row)
            Return InventoryRows
        Finally
            ' The Finally block closes whichever connections are still open after an early throw.
            If DBCopyConn.State <> ConnectionState.Closed Then DBCopyConn.Close()
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
            If DBArchivioConn.State <> ConnectionState.Closed Then DBArchivioConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only one list is processed per call, and ManualHandlingRows wins when both are present. The
    ''' result is the CodeIDs of failed rows joined by commas, "" when every row succeeds or both
    ''' lists are missing, and "-1" on an unexpected exception.
    ''' </summary>
    Public Function SendMovement(MovementsList As MovementsList) As String Implements IWarehouse.SendMovement
        Try
            Dim ErrorCode As String = ""
            Dim Parameters As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            If MovementsList.ManualHandlingRows IsNot Nothing Then
                For Each Handling In MovementsList.ManualHandlingRows
                    ' A non-empty result from MoveSite (its error code) counts as a failure for that row.
                    If MoveSite(Handling) <> "" Then
                        ErrorCode &= Handling.CodeID & ","
                    End If
                Next

                'creo la stringa risultato senza la virgola finale
                If ErrorCode.EndsWith(",") Then ErrorCode = ErrorCode.TrimEnd(","c)
                Return ErrorCode

            ElseIf MovementsList.ManualCorrectionRows IsNot Nothing Then
                For Each Correction In MovementsList.ManualCorrectionRows

                    ' Each correction is applied with the user from the list, and a non-empty
                    ' result marks the row as failed, as with MoveSite.
                    If CorrectionSite(Correction.LotNumber, Correction.ProductCode, Correction.Quantity, Correction.OriginSite, MovementsList.User, Correction.WarehouseStockCorrection, Correction.Warehouse) <> "" Then
                        ErrorCode &= Correction.CodeID & ","
                    End If
                Next

                'creo la stringa risultato senza la virgola finale
                If ErrorCode.EndsWith(",") Then ErrorCode = ErrorCode.TrimEnd(","c)
                Return ErrorCode
            Else
                Return ""
            End If
        Catch Ex As Exception
            Utility.LogRecord(Ex, "WebService_" & MovementsList.User)
            Return "-1"
        End Try
    End Function

    ''' <summary>
    ''' The whole picking list is applied in one transaction, so either all its changes are
    ''' committed or none are. The same object is returned either way, and ErrorType tells the
    ''' caller the outcome.
    ''' </summary>
    Public Function SendPickingList(PickingList As PickingList) As PickingList Implements IWarehouse.SendPickingList
        Dim DBConn As New Odbc.OdbcConnection
        Dim CopyTrans As Odbc.OdbcTransaction = Nothing
        Try
            'Connetto al secondo data base per le query di recuperi
            DBConn.ConnectionString = Login.DBAziendaString
            DBConn.Open()
            CopyTrans = DBConn.BeginTransaction
            Dim Parameters As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' ErrorType is reset first so that any value other than ER_NessunErrore after the call
            ' must come from SendPickingList_OBJ.
            PickingList.ErrorType = ErrorTypeList.ER_NessunErrore
            If Not SendPickingList_OBJ(DBConn, CopyTrans, PickingList) Then Throw New Exception("er_SendPickingList_OBJ_" & PickingList.Description)
            ' SendPickingList_OBJ can return True yet still set an error type; both cases abort
            ' and roll back.
            If PickingList.ErrorType <> ErrorTypeList.ER_NessunErrore Then Throw New Exception("er_SendPickingList_OBJ_" & PickingList.Key)

            CopyTrans.Commit()
            DBConn.Close()

            Return PickingList
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' An error type already set by SendPickingList_OBJ is kept; only failures that left it
            ' unset are reported as ER_GenericError.
            If PickingList.ErrorType = ErrorTypeList.ER_NessunErrore Then PickingList.ErrorType = ErrorTypeList.ER_GenericError
            If CopyTrans IsNot Nothing Then CopyTrans.Rollback()
            Return PickingList
        Finally
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as SendPickingList, with the list first read from a JSON string; a failed read
    ''' still returns a PickingList object, the empty one created here, marked ER_GenericError.
    ''' </summary>
    Public Function SendPickingList_STR(SerializedPickingList As String) As PickingList Implements IWarehouse.SendPickingList_STR
        Dim DBConn As New Odbc.OdbcConnection
        Dim CopyTrans As Odbc.OdbcTransaction = Nothing
        'serializzo per ritornare result epit in caso di errore
        Dim ErrorCode As String = ""
        Dim PickingList As New PickingList()
        Try
            'Connetto al secondo data base per le query di recuperi
            DBConn.ConnectionString = Login.DBAziendaString
            DBConn.Open()
            CopyTrans = DBConn.BeginTransaction
            Dim Parameters As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            'deserializzo la stringa nel perimetro try per prevenire eventule  eccezzione e ritornare il result del json
            If Not Json_ReadToObject(SerializedPickingList, PickingList) Then Throw New Exception("er_ReadToObject_JSON " & SerializedPickingList)
            PickingList.ErrorType = ErrorTypeList.ER_NessunErrore

            If Not SendPickingList_OBJ(DBConn, CopyTrans, PickingList) Then Throw New Exception("er_SendPickingList_OBJ_" & PickingList.Description)
            If PickingList.ErrorType <> ErrorTypeList.ER_NessunErrore Then Throw New Exception("er_SendPickingList_OBJ_" & PickingList.Key)

            CopyTrans.Commit()
            DBConn.Close()

            Return PickingList
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' The rollback runs before the error type is set; ErrorType is only left as it was
            ' when SendPickingList_OBJ already set it.
            If CopyTrans IsNot Nothing Then CopyTrans.Rollback()

            If PickingList.ErrorType = ErrorTypeList.ER_NessunErrore Then PickingList.ErrorType = ErrorTypeList.ER_GenericError
            Return PickingList
        Finally
            ' Closing is skipped when the success path has already closed the connection.
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Function

#End Region


End Class
