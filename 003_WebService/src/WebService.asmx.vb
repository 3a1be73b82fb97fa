' Exposes the warehouse operations of the IWarehouse contract: moving stock of one product between
' two sites, creating a completed picking list from an object or from a JSON string, and setting a
' picking list to the in-work state. Each public method opens its own ODBC connections from
' Login.DBAziendaString. Writes go through DBData and a transaction begun on it, while DBDataRead
' (where used) is a second connection used only for lookups. Every failure is logged through
' Utility.LogRecord and rolled back, and the caller gets an error value instead of an exception.
' Both picking-list entry points share CreatePickingList_OBJ, which runs inside the caller's
' transaction.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports TelnoVanWS.Warehouse
Imports System.Security.Cryptography


Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse


''' <summary>
''' Returns "" on success, "at_quantity" when the origin stock is short and ForceOperation is False,
''' or the last CodiceErrore code set before a failure, falling back to "er_generico". All checks
''' run before any transaction exists, so an early return or throw leaves nothing written by the
''' move itself. For example, stock 5 at the origin with Item.Quantity 8 and no force returns
''' "at_quantity" and writes nothing.
''' </summary>
Public Function MoveSite(Item As ManualHandlingItem) As String Implements IWarehouse.MoveSite
        ' DBData carries the writes and the transaction. DBDataRead is a separate connection, so
        ' lookups made during the move do not run inside that transaction.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection

        ' Holds the client-facing code returned by the Catch. Each check sets it just before
        ' throwing, so the code matches the step that failed.
        Dim CodiceErrore As String = ""

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            ' First resolves the product directly by Item.ProductCode. An empty Codice means not
            ' found and triggers the barcode fallback below.
            Dim ProdottoCollegato As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBDataRead, Item.ProductCode)
            If (ProdottoCollegato.Codice Is Nothing OrElse ProdottoCollegato.Codice.Trim() = "") Then


                Dim ListaParametriAggiuntivi_GestioneMagazzino As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino")
                ' The barcode fallback runs only when MODALITASECOM is present and parses as True.
                ' A value that is not "True" or "False" makes Boolean.Parse throw, which ends as
                ' "er_generico".
                If ListaParametriAggiuntivi_GestioneMagazzino.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(ListaParametriAggiuntivi_GestioneMagazzino.Item("MODALITASECOM")) Then

                    Dim ListaConf_ParametriAggByTable As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(DBDataRead, "an_prod_pa", True)
                    ' An empty configuration list throws without setting CodiceErrore, so the
                    ' caller receives "er_generico".
                    If ListaConf_ParametriAggByTable.Count <= 0 Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")

                    Dim CampoParametroAgg_ArticoliBarCode As String = ""
                    ' Tries each configured field whose name starts with BARCODE, reading its
                    ' value for the trimmed ProductCode. The first non-blank value wins and stops
                    ' the scan.
                    For Each Conf As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ListaConf_ParametriAggByTable
                        If Conf.Campo.StartsWith("BARCODE") Then
                            CampoParametroAgg_ArticoliBarCode = Utility.GetCodeValue(DBDataRead, Conf.NomeTabella, Item.ProductCode.Trim(), Conf.Campo)
                            If (CampoParametroAgg_ArticoliBarCode Is Nothing OrElse CampoParametroAgg_ArticoliBarCode.Trim() = "") = False Then
                                Exit For
                            End If
                        End If
                    Next
                    ' Looks the product up again using the barcode value as a product code. If no
                    ' BARCODE field had a value, the lookup uses "" and fails with
                    ' "er_codiceprodotto".
                    ProdottoCollegato = FunzioniProdotti.PrelevaProdotto(DBDataRead, If(CampoParametroAgg_ArticoliBarCode Is Nothing, "", CampoParametroAgg_ArticoliBarCode).Trim())
                    If (ProdottoCollegato.Codice Is Nothing OrElse ProdottoCollegato.Codice.Trim() = "") Then
                        CodiceErrore = "er_codiceprodotto" : Throw New Exception("er_PrelevaProdotto_" & CampoParametroAgg_ArticoliBarCode)
                    End If
                Else
                    CodiceErrore = "er_codiceprodotto" : Throw New Exception("er_PrelevaProdotto_" & Item.ProductCode)
                End If
            End If

            ' The quality parameters of the resolved product decide whether a lot is required.
            ' When Tracciabilita is False, TestataLotto stays the freshly constructed object.
            Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, DBDataTran, ProdottoCollegato.Codice)

            Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim KeyLotto As Integer
            If ParametriControlloQualita.Tracciabilita = True Then
                ' With traceability on, a blank or Nothing lot number is rejected. The exception
                ' text carries the request fields for the log.
                If (Item.LotNumber Is Nothing OrElse Item.LotNumber.Trim() = "") Then
                    CodiceErrore = "er_lottorichiesto"
                    Throw New Exception("er_NumeroLotto_MoveSite_" & Item.LotNumber & "_" & Item.ProductCode & "_" & Item.EntityCode & "_" & Item.Quantity & "_" & Item.OriginSite & "_" & Login.Utente)
                End If

                ' A lot number made only of zeros, as long as LunghezzaNumeroLotto (for example
                ' "000000" for a length of 6), selects the Fittizio lot path. Any other value must
                ' match an existing lot.
                If Item.LotNumber <> "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                    ' Resolution order is the internal lot number first, then a supplier
                    ' (Fornitore) lot keyed by the lot number and EntityCode, with Nothing treated
                    ' as "". Only when both return Chiave <= 0 does the request fail.
                    TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBDataRead, Item.LotNumber, ProdottoCollegato.Codice)
                    If (TestataLotto.Chiave <= 0) Then
                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataRead, ProdottoCollegato.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.Fornitore, Item.LotNumber, If(Item.EntityCode, ""))
                        If (TestataLotto.Chiave <= 0) Then
                            CodiceErrore = "er_errorecodicelottointerno"
                            Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & Item.LotNumber)
                        End If
                    End If
                Else
                    ' Reuses the product's existing Fittizio lot if one exists. Otherwise it
                    ' creates one dated today as yyyyMMdd with Item.Quantity, then reads it back
                    ' so TestataLotto holds the stored record.
                    TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataRead, ProdottoCollegato.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.Fittizio, "", "")
                    If (TestataLotto.Chiave <= 0) Then
                        KeyLotto = FunzioniControlloQualita.InserisciTestataLotto(DBData,
                    DBDataTran,
                    PWKernel.FunzioniControlloQualita.TipoLotto.Fittizio,
                    "",
                    "",
                    ProdottoCollegato.Codice,
                    "",
                    Now.ToString("yyyyMMdd"),
                    0,
                    Item.Quantity,
                    PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno,
                    0,
                    0,
                    "")
                        If (KeyLotto <= 0) Then
                            CodiceErrore = "er_creazionelottofittizio"
                            Throw New Exception("er_InserisciTestataLotto_" & Item.LotNumber)
                        End If
                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, KeyLotto)
                        If TestataLotto.Chiave <= 0 Then
                            CodiceErrore = "er_recuperolottofittizio"
                            Throw New Exception("er_RecuperaTestataLotto_" & TestataLotto.Chiave & "_" & Item.ProductCode & "_" & Item.LotNumber & "_fittizio")
                        End If
                    End If
                End If
            End If

            ' Guards against a lot that belongs to a different product. The comparison ignores
            ' case and surrounding spaces.
            If TestataLotto.Chiave > 0 Then
                If (TestataLotto.CodiceProdotto.Trim().ToUpper() <> ProdottoCollegato.Codice.Trim().ToUpper()) Then
                    CodiceErrore = "er_prodottolottononassociati"
                    Throw New Exception("er_lotto_" & TestataLotto.Chiave & "nonAssociatoAProdotto_" & Item.ProductCode)
                End If
            End If

            ' Both the origin and destination sites must resolve to a record with a non-blank
            ' Codice. Each failure has its own error code.
            Dim UbicazioneOrigine As PWKernel.FunzioniMagazzino.Ubicazione = FunzioniMagazzino.RecuperaUbicazione(
                DBData, Item.OriginSite)
            If (UbicazioneOrigine.Codice Is Nothing OrElse UbicazioneOrigine.Codice.Trim() = "") Then
                CodiceErrore = "er_ubicazioneorigine"
                Throw New Exception("er_RecuperaUbicazione_" & Item.OriginSite)
            End If

            Dim UbicazioneDestinazione As PWKernel.FunzioniMagazzino.Ubicazione = FunzioniMagazzino.RecuperaUbicazione(
                DBData, Item.DestinationSite)
            If (UbicazioneDestinazione.Codice Is Nothing OrElse UbicazioneDestinazione.Codice.Trim() = "") Then
                CodiceErrore = "er_ubicazionedestinazione"
                Throw New Exception("er_RecuperaUbicazione_" & Item.DestinationSite)
            End If


            'REPERIMENTO PER UBICAZIONE GIACENZE
            Dim ListaGiacenze As ArrayList = FunzioniMagazzino.RecuperaListaGiacenzeDaUbicazione(DBData, TestataLotto.Chiave, Item.OriginSite, ProdottoCollegato.Codice, Item.WarehouseCode)
            ' Nothing from the lookup is treated as an error, while an empty list is retried
            ' below.
            If ListaGiacenze Is Nothing Then
                CodiceErrore = "er_giacenza" : Throw New Exception("er_RecuperaListaGiacenzeDaUbicazione_" & Item.OriginSite)
            End If


            Dim QuantitaGiacenzaUbicazione As Double = 0
            Dim SiglaMagazzino As String = ""
            If ListaGiacenze.Count = 0 Then
                ' The retry passes an extra False argument to RecuperaListaGiacenzeDaUbicazione.
                ' If it is still empty, SiglaMagazzino stays "" and the quantity stays 0.
                ListaGiacenze = FunzioniMagazzino.RecuperaListaGiacenzeDaUbicazione(
                    DBData,
                    TestataLotto.Chiave,
                    Item.OriginSite,
                    ProdottoCollegato.Codice,
                    Item.WarehouseCode,
                    False
                )
                If ListaGiacenze Is Nothing Then
                    CodiceErrore = "er_giacenza" : Throw New Exception("er_RecuperaListaGiacenzeDaUbicazione_" & Item.OriginSite)
                End If
            End If

            ' Only the first stock row is used. Its warehouse and quantity become the source of
            ' the move, and any further rows are ignored.
            For Each Giacenza As PWKernel.FunzioniMagazzino.GiacenzaUbicazione In ListaGiacenze
                SiglaMagazzino = Giacenza.Magazzino
                QuantitaGiacenzaUbicazione = Giacenza.Quantita
                Exit For
            Next

            ' With no stock row, a warehouse must be derived. With a non-blank GRUPPOXCACOLOMAGA,
            ' the starting warehouse is the lot's MagazzinoOrigine, or MAGAZZINOPRINCIPALE if that
            ' is blank, and it is then mapped through CalcoloMagazzinoDaGruppo with that group.
            ' Otherwise MAGAZZINOPRINCIPALE is used directly. A missing MAGAZZINOPRINCIPALE or a
            ' blank computed result fails with "er_magazzino".
            If SiglaMagazzino Is Nothing OrElse SiglaMagazzino.Trim() = "" Then
                Dim ListaParametriAggiuntivi_GestioneDDTFornitore As Dictionary(Of String, String) = Utility.GetFunctions("GestioneDDTFornitore")
                If ListaParametriAggiuntivi_GestioneDDTFornitore.ContainsKey("GRUPPOXCACOLOMAGA") AndAlso If(ListaParametriAggiuntivi_GestioneDDTFornitore("GRUPPOXCACOLOMAGA") Is Nothing, "", ListaParametriAggiuntivi_GestioneDDTFornitore("GRUPPOXCACOLOMAGA")).Trim() <> "" Then
                    Dim FunzioniDDTFornitore As New PWKernel.FunzioniDDTFornitore(Login)

                    SiglaMagazzino = If(TestataLotto.MagazzinoOrigine Is Nothing, "", TestataLotto.MagazzinoOrigine).Trim()
                    If If(SiglaMagazzino Is Nothing, "", SiglaMagazzino).Trim() = "" Then
                        If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") <> "" Then
                            SiglaMagazzino = Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE")
                        Else
                            CodiceErrore = "er_magazzino"
                            Throw New Exception("ER_MAGAZZINOPRINCIPALE")
                        End If
                    End If
                    Dim SiglaMagazzino_Calcolata As String = FunzioniDDTFornitore.CalcoloMagazzinoDaGruppo(DBData, DBDataTran, SiglaMagazzino, If(ListaParametriAggiuntivi_GestioneDDTFornitore("GRUPPOXCACOLOMAGA") Is Nothing, "", ListaParametriAggiuntivi_GestioneDDTFornitore("GRUPPOXCACOLOMAGA")).Trim, New Dictionary(Of String, PWKernel.FunzioniMagazzino.Magazzino))
                    If If(SiglaMagazzino_Calcolata Is Nothing, "", SiglaMagazzino_Calcolata).Trim() = "" Then
                        CodiceErrore = "er_magazzino"
                        Throw New Exception("er_magazzino_calcolo_" & SiglaMagazzino)
                    End If
                    SiglaMagazzino = SiglaMagazzino_Calcolata
                Else
                    If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") <> "" Then
                        SiglaMagazzino = Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE")
                    Else
                        CodiceErrore = "er_magazzino"
                        Throw New Exception("ER_MAGAZZINOPRINCIPALE")
                    End If
                End If


            End If


            ' When no stock row was found, QuantitaGiacenzaUbicazione is 0, so any positive
            ' quantity returns "at_quantity" unless ForceOperation is True.
            If (QuantitaGiacenzaUbicazione < Item.Quantity) Then
                If (Item.ForceOperation = False) Then
                    Return "at_quantity"
                End If
            End If


            ' The transaction starts only after validation succeeds, so the Catch rolls back only
            ' the movement writes below.
            DBDataTran = DBData.BeginTransaction()

            'MOVIMENTI AL MINUTO
            Dim CausaleOrigineMovimentoMagazzino As PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, PWKernel.FunzioniMagazzino.ComportamentoCausale.TrasferimentoTraUbicazione_Origine)
            ' A missing causale throws without setting CodiceErrore, so it surfaces as
            ' "er_generico".
            If (CausaleOrigineMovimentoMagazzino.Codice Is Nothing OrElse CausaleOrigineMovimentoMagazzino.Codice.Trim() = "") Then
                Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & PWKernel.FunzioniMagazzino.ComportamentoCausale.TrasferimentoTraUbicazione_Origine)
            End If
            Dim CausaleDestinazioneMovimentoMagazzino As PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, PWKernel.FunzioniMagazzino.ComportamentoCausale.TrasferimentoTraUbicazione_Destinazione)
            If (CausaleDestinazioneMovimentoMagazzino.Codice Is Nothing OrElse CausaleDestinazioneMovimentoMagazzino.Codice.Trim() = "") Then
                Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & PWKernel.FunzioniMagazzino.ComportamentoCausale.TrasferimentoTraUbicazione_Destinazione)
            End If

            ' These four tables are filled by MovimentoTraUbicazioni, and nothing below reads
            ' them.
            Dim AggiornamentiOrigine As New Hashtable
            Dim AggiornamentiDestinazione As New Hashtable
            Dim RigheGiacenzaOrigine As New Hashtable
            Dim RigheGiacenzaDestinazione As New Hashtable

            ' The same warehouse is passed as both origin and destination, so only the site
            ' changes. The movement is dated today, and a False result rolls everything back.
            If FunzioniMagazzino.MovimentoTraUbicazioni(DBDataRead, DBData, DBDataTran, TestataLotto.Chiave, ProdottoCollegato.Codice, Item.Quantity, SiglaMagazzino, SiglaMagazzino, Item.OriginSite, Item.DestinationSite, Now.ToString("yyyyMMdd"), 0, 0, CausaleOrigineMovimentoMagazzino, CausaleDestinazioneMovimentoMagazzino, AggiornamentiOrigine, AggiornamentiDestinazione, RigheGiacenzaOrigine, RigheGiacenzaDestinazione) = False Then
                Throw New Exception("er_MovimentoTraUbicazioni_" & TestataLotto.Chiave)
            End If

            ' Commits before closing, and the connections close here on success. The Finally only
            ' closes what is still open after an early return or a failure.
            DBDataTran.Commit() : DBData.Close() : DBDataRead.Close()
            Return ""

        Catch ex As Exception
            'LOG
            If If(CodiceErrore Is Nothing, "", CodiceErrore).Trim() = "" Then
                ' A blank code means the failing step did not set one, so the generic code is
                ' returned.
                CodiceErrore = "er_generico"
            End If
            Utility.LogRecord(ex, "WebService")
            ' DBDataTran is Nothing for failures before BeginTransaction, so a rollback only
            ' happens once writes may have been made.
            If (DBDataTran IsNot Nothing) Then
                DBDataTran.Rollback()
            End If
            Return CodiceErrore

        Finally
            ' Runs on every exit path, including the "at_quantity" return, so neither connection
            ' is left open.
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
            If (DBDataRead.State <> ConnectionState.Closed) Then
                DBDataRead.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Writes the picking list as one transaction: CreatePickingList_OBJ does all the inserts and
    ''' updates, and a False from it is turned into an exception so the header and every row written
    ''' so far are rolled back together. Returns True only after the commit.
    ''' </summary>
    Public Function CreatePickingList(PickingList As PickingList) As Boolean Implements IWarehouse.CreatePickingList
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is begun before the read connection opens, so a failure to open
            ' DBDataRead also goes through the rollback path.
            DBDataTran = DBData.BeginTransaction()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            If (CreatePickingList_OBJ(DBData, DBDataTran, DBDataRead, PickingList) = False) Then
                Throw New Exception("er_CreatePickingList_OBJ_" & PickingList.Number)
            End If

            DBDataTran.Commit() : DBData.Close() : DBDataRead.Close()
            Return True

        Catch ex As Exception
            'LOG
            Utility.LogRecord(ex, "WebService")
            If (DBDataTran IsNot Nothing) Then
                DBDataTran.Rollback()
            End If
            Return False

        Finally
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
            If (DBDataRead.State <> ConnectionState.Closed) Then
                DBDataRead.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Does the same as CreatePickingList, but first deserializes the list from JSON. A parse
    ''' failure throws, rolls back an empty transaction and returns False, and the whole input
    ''' string is included in the logged message.
    ''' </summary>
    Public Function CreatePickingList_STR(SerializedPickingList As String) As Boolean Implements IWarehouse.CreatePickingList_STR
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            Dim PickingList As New PickingList
            ' Json_ReadToObject fills the PickingList instance created above and reports success
            ' as a Boolean.
            If Json_ReadToObject(SerializedPickingList, PickingList) = False Then
                Throw New Exception("er_Json_ReadToObject_" & SerializedPickingList)
            End If

            If CreatePickingList_OBJ(DBData, DBDataTran, DBDataRead, PickingList) = False Then
                Throw New Exception("er_CreatePickingList_OBJ_" & PickingList.Number)
            End If

            DBDataTran.Commit() : DBData.Close() : DBDataRead.Close()
            Return True

        Catch ex As Exception
            'LOG
            Utility.LogRecord(ex, "WebService")
            If (DBDataTran IsNot Nothing) Then
                DBDataTran.Rollback()
            End If
            Return False

        Finally
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
            If (DBDataRead.State <> ConnectionState.Closed) Then
                DBDataRead.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one movement list header, then for each row a row record, and for each withdrawal of
    ''' that row a withdrawal record. It then marks the list as completed and stamps its update
    ''' date. It never commits or rolls back: it logs and returns False on the first failure,
    ''' leaving the caller to roll back the shared transaction. The order matters because each row
    ''' needs ChiaveNuovaLista and each withdrawal needs both keys.
    ''' </summary>
    Private Function CreatePickingList_OBJ(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, PickingList As PickingList) As Boolean
        Try
            Dim FunzioniReclami As New PWKernel.FunzioniReclami(Login)
            ' Caches warehouse records by code for the duration of this call, so repeated rows for
            ' the same warehouse trigger only one lookup.
            Dim ListaMagazzini As New Hashtable


            'PRIMA PASSATA. DATI DI TESTATA
            Dim ChiaveNuovaLista As Integer = FunzioniMagazzino.InserisciListaMovimentazione(
                                    DBData,
                                    DBDataTran,
                                    PickingList.Number,
                                    PickingList.ListDate,
                                    PickingList.Description,
                                    PickingList.Type,
                                    PickingList.OriginWarehouse,
                                    PickingList.DestinationWarehouse,
                                    PickingList.User,
                                    "",
                                    PickingList.Entity,
                                    PickingList.ConfigurationCode
                                    )
            ' A key <= 0 means the header insert failed, and no rows may be written without it.
            If (ChiaveNuovaLista <= 0) Then
                Throw New Exception("er_InserisciListaMovimentazione_" & PickingList.Number)
            End If

            Dim ProdottoCollegato As PWKernel.FunzioniProdotti.Prodotto = Nothing
            Dim UnitaDiMisuraPeso_Collegata As String = ""
            Dim Peso_Collegato As Decimal = 0
            'SECONDA PASSATA. DATI DI RIGA
            For Each RigaPickingList As PickingList_Row In PickingList.RowsList

                ' Rows are inserted before their product is validated. A product that is not found
                ' throws afterwards, and the caller's rollback removes the inserted row.
                Dim ChiaveNuovaRiga As Integer = FunzioniMagazzino.InserisciRigaListaMovimentazione(DBData,
                                  DBDataTran,
                                  ChiaveNuovaLista,
                                  RigaPickingList.ProductCode,
                                  RigaPickingList.UnitOfMeasure,
                                  RigaPickingList.Quantity,
                                  PickingList.Origin,
                                  0,
                                  "",
                                  0,
                                  RigaPickingList.LotKey,
                                  False,
                                  RigaPickingList.OriginSiteCode,
                                  RigaPickingList.DestinationSiteCode,
                                  RigaPickingList.OriginWarehouse
                                  )
                If (ChiaveNuovaRiga <= 0) Then
                    Throw New Exception("er_InserisciRigaListaMovimentazione_" & RigaPickingList.ProductCode)
                End If
                ProdottoCollegato = FunzioniProdotti.PrelevaProdotto(DBDataRead, RigaPickingList.ProductCode)
                If (ProdottoCollegato.Codice Is Nothing OrElse ProdottoCollegato.Codice.Trim() = "") Then
                    Throw New Exception("er_PrelevaProdotto_" & RigaPickingList.ProductCode)
                End If

                'SIMULAZIONE PRELIEVO CLIENTE
                For Each Prelievo As PickingList_Row_Withdrawal In RigaPickingList.WithdrawalsList
                    ' Reset for every withdrawal so values from the previous withdrawal never
                    ' carry over.
                    UnitaDiMisuraPeso_Collegata = ""
                    Peso_Collegato = 0


                    Dim Operatore_OriginSite As String = Prelievo.OriginSite
                    ' In VB a Nothing OriginWarehouse compares equal to "", so the warehouse check
                    ' is skipped for both blank and missing values.
                    If RigaPickingList.OriginWarehouse <> "" Then

                        Dim MagazzinoColl As New PWKernel.FunzioniMagazzino.Magazzino
                        If ListaMagazzini.ContainsKey(RigaPickingList.OriginWarehouse) Then
                            MagazzinoColl = ListaMagazzini(RigaPickingList.OriginWarehouse)
                        Else
                            MagazzinoColl = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataRead, RigaPickingList.OriginWarehouse)
                            ' An unknown warehouse code aborts the whole list. Only found
                            ' warehouses are cached.
                            If MagazzinoColl.Codice Is Nothing OrElse MagazzinoColl.Codice.Trim = "" Then
                                Throw New Exception("er_RecuperaInformazioniMazzino_" & RigaPickingList.OriginWarehouse)
                            Else
                                ListaMagazzini.Add(MagazzinoColl.Codice, MagazzinoColl)
                            End If

                        End If

                        If MagazzinoColl.Ubicazioni = False Then
                            Operatore_OriginSite = "" 'SE IL MAGAZZINO NON USA LE UBICAZIONI FORZO A BLANCO LA UBICAZIONE INIZIALE
                        End If


                    End If

                    ' The withdrawal's own weight unit and weight take priority, and the product's
                    ' values are used when the unit is blank or the weight is not positive. For
                    ' example, Weight 0 with product Peso 12.5 stores 12.5.
                    If (Prelievo.UMWeight Is Nothing OrElse Prelievo.UMWeight.Trim() = "") = False Then
                        UnitaDiMisuraPeso_Collegata = Prelievo.UMWeight
                    Else
                        UnitaDiMisuraPeso_Collegata = ProdottoCollegato.UnitaMisuraPeso
                    End If
                    If (Prelievo.Weight > 0) Then
                        Peso_Collegato = Prelievo.Weight
                    Else
                        Peso_Collegato = ProdottoCollegato.Peso
                    End If


                    Dim Pallet As Integer = 0
                    Dim Colli As Integer = 0
                    ' Non-numeric or missing pallet and parcel counts leave the value at 0 instead
                    ' of failing.
                    Integer.TryParse(Prelievo.Pallet, Pallet)
                    Integer.TryParse(Prelievo.Parcels, Colli)

                    Dim Reclamo As New PWKernel.FunzioniReclami.Reclamo
                    ' Complaint lookup happens only for MovimentoDaReclamo lists. Other list types
                    ' pass the Chiave of a new, empty Reclamo.
                    If PickingList.Type = PWKernel.FunzioniMagazzino.TipoListaMovimentazione.MovimentoDaReclamo Then
                        Reclamo = FunzioniReclami.RecuperaReclamoDaNumero(DBDataRead, Prelievo.ComplaintCode)
                        If Reclamo.Chiave <= 0 Then
                            ' Records the failure category on the caller's PickingList object
                            ' before aborting.
                            PickingList.ErrorType = ErrorTypeList.RegistrationRow
                            Throw New Exception("er_RecuperaReclamoDaNumero_" & Prelievo.ComplaintCode)
                        End If
                    End If


                    ' Origin and destination sites are stored upper-cased. A Nothing
                    ' DestinationSite, or a Nothing OriginSite when the warehouse uses sites,
                    ' throws here and makes the method return False.
                    Dim ChiaveNuovoPrelievo As Integer = FunzioniMagazzino.InserisciPrelievoListaMovimentazione(DBData,
                          DBDataTran,
                          ChiaveNuovaLista,
                          ChiaveNuovaRiga,
                          Prelievo.WDate,
                          Prelievo.Quantity,
                          False,
                          0,
                          RigaPickingList.LotKey,
                          RigaPickingList.OriginWarehouse,
                          RigaPickingList.DestinationWarehouse,
                          Operatore_OriginSite.ToUpper(),
                          Prelievo.DestinationSite.ToUpper(),
                          False,
                          PWKernel.FunzioniMagazzino.OrigineRiga.Manuale,
                          Prelievo.SerialLabelNumber,
                          UnitaDiMisuraPeso_Collegata,
                          Peso_Collegato,
                          Pallet,
                          Colli,
                              Prelievo.SerialCodeNumber,
                          Prelievo.ManualUpdate,
                          Reclamo.Chiave,
                                 Prelievo.PalletCode,
                                 Prelievo.BoxCode
                                  )

                    If (ChiaveNuovoPrelievo <= 0) Then
                        Throw New Exception("er_InserisciPrelievoListaMovimentazione_" & Prelievo.LotNumber)
                    End If

                Next

                ' Runs once per row after all of its withdrawals are inserted, so the completed
                ' quantity covers every withdrawal of that row.
                If FunzioniMagazzino.AggiornaQuantitaCompletataRigaListaMovimentazione(DBData, DBDataTran, ChiaveNuovaRiga, False, Now) = False Then
                    Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & ChiaveNuovaRiga)
                End If

            Next

            ' Set only after every row succeeds, so a partly written list is never marked as
            ' completed.
            If FunzioniMagazzino.SettaStatoListaMovimentazione(DBData, DBDataTran, ChiaveNuovaLista, PWKernel.FunzioniMagazzino.StatoListaMovimentazione.ListaCompletataSemPreliev) = False Then
                Throw New Exception("er_SettaStatoListaMovimentazione_" & ChiaveNuovaLista)
            End If


            If FunzioniMagazzino.AggiornaDataAggiornamentoListaMovimentazione(DBData, DBDataTran, ChiaveNuovaLista, Now) = False Then
                Throw New Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & ChiaveNuovaLista)
            End If

            Return True

        Catch ex As Exception
            'LOG
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks the list as in work by rewriting its header with the current values, changing only the
    ''' user to Login.Utente and the state to ListaInWork. Returns False when the list key does not
    ''' exist or the update fails.
    ''' </summary>
    Public Function LockPickingList(ListKey As Integer, EmployeeCode As String) As Boolean Implements IWarehouse.LockPickingList
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Reads outside any transaction. A Chiave <= 0 means no list has this key, and the
            ' method fails before opening a transaction.
            Dim Lista As PWKernel.FunzioniMagazzino.ListaMovimentazione = FunzioniMagazzino.RecuperaListaMovimentazione(DBData, ListKey)

            If (Lista.Chiave <= 0) Then
                Throw New Exception("er_RecuperaListaMovimentazione_" & ListKey)
            Else

                DBDataTran = DBData.BeginTransaction()

                ' Every other field is passed back exactly as it was read, so this update changes
                ' only the state and the user.
                If FunzioniMagazzino.ModificaListaMovimentazione(DBData, DBDataTran, ListKey,
                                                             Lista.Numero, Lista.Data, Lista.Descrizione, Lista.Tipo,
                                                             Lista.MagazzinoOrigine, Lista.MagazzinoDestinazione, Login.Utente,
                                                             PWKernel.FunzioniMagazzino.StatoListaMovimentazione.ListaInWork, Lista.Entita,
                                                             Lista.TipoChiaviOrigine, Lista.DataMovimenti) = False Then
                    Throw New Exception("er_ModificaListaMovimentazione_" & ListKey)
                End If

                DBDataTran.Commit() : DBData.Close()
                Return True
            End If

        Catch ex As Exception
            'LOG
            Utility.LogRecord(ex, "WebService")
            If (DBDataTran IsNot Nothing) Then
                DBDataTran.Rollback()
            End If
            Return False

        Finally
            ' Only one connection is used here, so the Finally closes just DBData.
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function




End Class
