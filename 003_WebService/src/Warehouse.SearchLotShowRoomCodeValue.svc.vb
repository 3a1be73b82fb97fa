' Serves warehouse requests through the Warehouse service contract: it looks up lots for a
' product, lists the lists derived from a movement list, builds showroom product data with base64
' images, and answers code/value searches by operation type. Each method opens its own ODBC
' connection from the Login connection strings, runs its queries and closes the connection in
' Finally, so calls share no connection state. Most methods log failures through Utility.LogRecord
' under "WebService" and return Nothing. GetCodeValueList instead always returns a Result, with
' Success false and an error key translated through the language dictionary.
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports TelnoVan.TelnoVan, PWKernel
Imports ObnoNo.PWMS, GestioneOrdiniProduzione.FunzioniMC
Imports GestioneOrdiniProduzione.FunzioniManutenzione
Imports GestioneOrdiniProduzione.FunzioniAllestimenti
Imports System.ServiceModel.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports PWPasswordManager.PWPasswordManager
Imports System.IO
Imports GestioneOrdiniProduzione
Imports GestioneOrdiniProduzione.FunzioniTessuti
Imports GestioneOrdiniProduzione.FunzioniMateriali
Imports TelnoVanWS
Imports System.Math
Imports System.Drawing

Imports PWMSRete
Imports TelnoVanWS.CallHTTP
Imports PWCT
Imports System.Runtime.Caching

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse
#Region "Dichiarazioni"

#End Region

    ''' <summary>
    ''' Returns a list whose first entry is always the zero-filled placeholder lot, followed by up
    ''' to four LOTTOINTERNO values from dt_lotti_head for the given product. The list is Nothing
    ''' only if an exception was caught and logged.
    ''' </summary>
    Public Function SearchLotNumber(ProductCode As String) As List(Of String) Implements TelnoVanWS.Warehouse.IWarehouse.SearchLotNumber

        Dim MyConnection As New Odbc.OdbcConnection
        Try
            MyConnection.ConnectionString = Login.DBAziendaString
            MyConnection.Open()

            Dim listaLotti As New List(Of String)
            ' The placeholder is LunghezzaNumeroLotto zeros, so a length of 6 gives "000000". The
            ' Stock case of GetCodeValueList compares a lot against this same string to choose the
            ' non-determined lot header, so both places must build it the same way.
            listaLotti.Add("".PadLeft(LunghezzaNumeroLotto, "0"))
            ' A Nothing or blank product code skips the query, and the caller gets a list holding
            ' only the placeholder.
            If If(ProductCode, "").Trim <> "" Then
                Dim strQuery As String = ""

                ' The row limit is written in each database's own syntax. MSSQL puts TOP 4 right
                ' after SELECT and MySQL appends LIMIT 4 at the end, so this Select and the one
                ' below must be changed together.
                Select Case Login.DBType
                    Case DBType.MySQL
                        strQuery = "SELECT "
                    Case DBType.MSSQL
                        strQuery = "SELECT TOP 4 "
                End Select

                strQuery += " LOTTOINTERNO "

                strQuery += " FROM dt_lotti_head WHERE CODICEPRODOTTO = ?"
                strQuery += " ORDER BY CODICEPRODOTTO "


                Select Case Login.DBType
                    Case DBType.MySQL
                        strQuery += " LIMIT 4"
                    Case DBType.MSSQL
                End Select

                Dim MyCommand As New Odbc.OdbcCommand(strQuery, MyConnection)
                ' OdbcCommand binds parameters by position to the ? markers and ignores their
                ' names, so the order of the Add calls is what matches values to markers. The same
                ' rule holds for every query in GetCodeValueList.
                MyCommand.Parameters.AddWithValue("@CODICEPRODOTTO", ProductCode)

                Dim MyAdapter As New Odbc.OdbcDataAdapter(MyCommand)
                Dim MyData As New DataTable
                MyAdapter.Fill(MyData)
                For Each row In MyData.Rows
                    listaLotti.Add(row("LOTTOINTERNO"))
                Next
            End If


            ' The connection is closed here before returning. The Finally block closes only if the
            ' state is not Closed, so it does not close twice.
            MyConnection.Close()
            Return listaLotti

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
        Finally
            If MyConnection.State <> ConnectionState.Closed Then
                MyConnection.Close()
            End If
        End Try
        ' Reached only when the Catch block has run.
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses two connections: DBAziendaString holds the movement lists, and DBString is used to look
    ''' up user names in an_utenti. The parent list is checked first, then each derived list is
    ''' copied into a PickingList.
    ''' </summary>
    Public Function GetChildListStatus(Key As Integer) As List(Of TelnoVanWS.Warehouse.PickingList) Implements TelnoVanWS.Warehouse.IWarehouse.GetChildListStatus
        Dim MyConnection As New Odbc.OdbcConnection
        Dim MyModuleConnection As New Odbc.OdbcConnection
        Dim ListaFigli As New List(Of TelnoVanWS.Warehouse.PickingList)

        Try
            MyConnection.ConnectionString = Login.DBString
            MyConnection.Open()

            MyModuleConnection.ConnectionString = Login.DBAziendaString
            MyModuleConnection.Open()


            ' A Chiave of zero or less counts as "list not found" and aborts with an er_ key. That
            ' key is only logged, because the Catch returns Nothing.
            Dim lm1 As FunzioniMagazzino.ListaMovimentazione = FunzioniMagazzino.RecuperaListaMovimentazione(MyModuleConnection, Key)
            If lm1.Chiave <= 0 Then
                Throw New Exception("er_RecuperaListaMovimentazione_" & Key)
            End If

            ' Nothing signals a lookup failure. An empty ArrayList is not an error and yields an
            ' empty result list.
            Dim moList As ArrayList = FunzioniMagazzino.RecuperaListeDerivate(MyModuleConnection, Key)
            If moList Is Nothing Then
                Throw New Exception("er_RecuperaListeDerivate_" & Key)
            End If

            For Each lm As FunzioniMagazzino.ListaMovimentazione In moList
                Dim listaFiglio As New TelnoVanWS.Warehouse.PickingList
                listaFiglio.Key = lm.Chiave
                listaFiglio.Description = lm.Descrizione
                listaFiglio.Number = lm.Numero
                listaFiglio.State = lm.StatoLista
                listaFiglio.Type = lm.Tipo
                listaFiglio.User = lm.Magazziniere
                ' The display name is NOME and COGNOME joined by a space and read through the
                ' main-database connection. Appending "" turns a Nothing lookup into an empty
                ' string before Trim, and an unassigned list gets "".
                If lm.Magazziniere <> "" Then
                    listaFiglio.UserDescription = (Utility.GetCodeValue(MyConnection, "an_utenti", lm.Magazziniere, "CODICE", "CONCAT(NOME, ' ', COGNOME)", False, Nothing, "", -1) & "").Trim
                Else
                    listaFiglio.UserDescription = ""
                End If

                ListaFigli.Add(listaFiglio)
            Next

            MyModuleConnection.Close()
            MyConnection.Close()

            Return ListaFigli

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' Every failure ends here, including the er_ exceptions thrown above, so callers only
            ' see Nothing and the detail stays in the log.
            Return Nothing
        Finally
            If MyModuleConnection.State <> ConnectionState.Closed Then
                MyModuleConnection.Close()
            End If
            If MyConnection.State <> ConnectionState.Closed Then
                MyConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds product and carton data for one product and adds each image attachment as a base64
    ''' string. If the product has no image attachments, the company logo is used instead. Returns
    ''' Nothing on any failure, including an unknown product.
    ''' </summary>
    Public Function GetShowRoomInfo(Product As String) As TelnoVanWS.Warehouse.ShowRoomInfo Implements TelnoVanWS.Warehouse.IWarehouse.GetShowRoomInfo
        Dim MyModuleConnection As New Odbc.OdbcConnection
        Dim ShowRoomInfo As New TelnoVanWS.Warehouse.ShowRoomInfo


        Try
            MyModuleConnection.ConnectionString = Login.DBAziendaString
            MyModuleConnection.Open()

            Dim PropModDoc As New PWKernel.FunzioniDocumentale.DocumentProperty
            Dim Path As String = ""

            Dim Articolo As PWKernel.FunzioniProdotti.Prodotto
            Articolo = FunzioniProdotti.PrelevaProdotto(MyModuleConnection, Product, False, False)
            ' PrelevaProdotto signals "not found" with a blank Codice rather than Nothing, so the
            ' code is tested after trimming.
            If (If(Articolo.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Product)

            ' Carton net weight and size come from the extra-parameter table an_prod_pa, keyed by
            ' the product code and the parameter names CARTON_NETTO, CARTON_L, CARTON_W and
            ' CARTON_H.
            Dim CartonWeight As Decimal = FunzioniParametriAggiuntivi.recuperaValoreParametro(MyModuleConnection, "an_prod_pa", 1, Articolo.Codice, "CARTON_NETTO", 1)
            Dim CartonSizeLength As Decimal = FunzioniParametriAggiuntivi.recuperaValoreParametro(MyModuleConnection, "an_prod_pa", 1, Articolo.Codice, "CARTON_L", 1)
            Dim CartonSizeWidth As Decimal = FunzioniParametriAggiuntivi.recuperaValoreParametro(MyModuleConnection, "an_prod_pa", 1, Articolo.Codice, "CARTON_W", 1)
            Dim CartonSizeHeight As Decimal = FunzioniParametriAggiuntivi.recuperaValoreParametro(MyModuleConnection, "an_prod_pa", 1, Articolo.Codice, "CARTON_H", 1)

            ' The country description is found by matching the product's OrigineMerce against the
            ' ISO3166 column of an_nazioni. Appending "" makes a missing country give an empty
            ' string.
            Dim MadeInDescription As String = (Utility.GetCodeValue(MyModuleConnection, "an_nazioni", Articolo.OrigineMerce, "ISO3166", "DESCRIZIONE", False, Nothing, "", -1) & "").Trim

            ShowRoomInfo.Code = Articolo.Codice
            ShowRoomInfo.Description = Articolo.Descrizione
            ShowRoomInfo.Weight = Articolo.Peso
            ShowRoomInfo.SizeLength = Articolo.DimensioniLun
            ShowRoomInfo.SizeWidth = Articolo.DimensioniLar
            ShowRoomInfo.SizeHeight = Articolo.DimensioniAlt

            ShowRoomInfo.BoxSizeLength = CartonSizeLength
            ShowRoomInfo.BoxSizeWidth = CartonSizeWidth
            ShowRoomInfo.BoxSizeHeight = CartonSizeHeight
            ShowRoomInfo.BoxWeight = CartonWeight
            ShowRoomInfo.Year = 0
            ShowRoomInfo.MadeIn = Articolo.OrigineMerce
            ShowRoomInfo.MadeInDescription = MadeInDescription
            ShowRoomInfo.Images = New List(Of String)

            Dim _fileBasePath As String

            Dim AllegatiProdotto As ArrayList
            ' Nothing from RecuperaAllegati aborts the call. An empty list is allowed and leads to
            ' the logo fallback below.
            AllegatiProdotto = FunzioniProdotti.RecuperaAllegati(MyModuleConnection, Articolo.Codice, "IMMAGINE", Nothing)
            If AllegatiProdotto Is Nothing Then Throw New Exception("er_RecuperaAllegati_" & Articolo.Codice & "_IMMAGINE")

            For Each AllegatoProdotto As FunzioniProdotti.AllegatoProdotto In AllegatiProdotto
                ' Path is reset for each attachment so that a document with no usable path is
                ' skipped, instead of reusing the previous image's file.
                Path = ""
                PropModDoc = FunzioniDocumentale.ProprietaDocumento(MyModuleConnection, AllegatoProdotto.CodiceDocumento)
                ' For fs documents the stored file name is relative to Login.RootPath. For db
                ' documents the content is written to a cache file named immagine_<Codice>.<Mime>
                ' under the generic path. Any other TipoPercorso leaves Path empty, so the
                ' File.Exists check skips it.
                Select Case PropModDoc.TipoPercorso
                    Case FunzioniDocumentale.TipoPercorso.fs
                        If PropModDoc.File <> "" Then
                            Path = Login.RootPath & "\" & PropModDoc.File
                        End If
                    Case FunzioniDocumentale.TipoPercorso.db
                        _fileBasePath = Utility.CreatePath(0, "GENERIC", "", "", 0, "")
                        Dim fullFilePath As String = _fileBasePath & "immagine_" & PropModDoc.Codice & "." & PropModDoc.Mime
                        Dim fin As New FileInfo(fullFilePath)
                        ' The database content is extracted only when the cache file is absent, so
                        ' later calls reuse the file already on disk.
                        If Not fin.Exists Then FunzioniDocumentale.RecuperaFileFromDatabase(PropModDoc.Codice, fullFilePath)
                        Path = fullFilePath
                End Select
                ' Attachments whose file cannot be found are skipped without error, so Images may
                ' hold fewer entries than there are attachments.
                If File.Exists(Path) Then
                    Dim img = Image.FromStream(New MemoryStream(File.ReadAllBytes(Path)), True) ' through the managed file API, which maps the \ separators under Mono
                    Dim converter As New ImageConverter()
                    ' ImageConverter turns the loaded Image back into a byte array, and that byte
                    ' array is what gets base64-encoded for the client.
                    Dim read As Byte() = CType(converter.ConvertTo(img, GetType(Byte())), Byte())
                    ShowRoomInfo.Images.Add(Convert.ToBase64String(read))
                End If
            Next

            ' The fallback depends on the number of attachment records, not on how many images
            ' were actually added. A product whose attachment files are all missing therefore
            ' returns an empty Images list and no logo.
            If AllegatiProdotto.Count <= 0 Then 'se non c'è un immagine sul prodotto cerco il logo delle azienda
                ' The logo file name is read from an_aziende for Login.Azienda through the
                ' DBString overload of GetCodeValue, and is resolved relative to Login.RootPath
                ' like fs documents.
                Dim logo As String = (Utility.GetCodeValue(Login.DBString, "an_aziende", Login.Azienda, "CODICE", "LOGO", False, Nothing, "") & "").Trim

                If If(logo, "").Trim <> "" AndAlso File.Exists(Login.RootPath & "\" & logo) Then
                    Path = Login.RootPath & "\" & logo
                    Dim img = Image.FromStream(New MemoryStream(File.ReadAllBytes(Path)), True)
                    Dim converter As New ImageConverter()
                    Dim read As Byte() = CType(converter.ConvertTo(img, GetType(Byte())), Byte())
                    ShowRoomInfo.Images.Add(Convert.ToBase64String(read))
                End If
            End If

            MyModuleConnection.Close()
            Return ShowRoomInfo

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing
        Finally
            If MyModuleConnection.State <> ConnectionState.Closed Then
                MyModuleConnection.Close()
            End If

        End Try

    End Function


#Region "Lista Codici e Valori"
    ''' <summary>
    ''' Web Method per recuperare una lista codici - valori
    ''' </summary>
    ''' <param name="SearchOperationType">Tipo di ricerca da eseguire</param>
    ''' <param name="StrSearch">Stringa di ricerca</param>
    Public Function GetCodeValueList(SearchOperationType As TelnoVanWS.Warehouse.SearchOperationType, StrSearch As String) As TelnoVanWS.Warehouse.Result Implements TelnoVanWS.Warehouse.IWarehouse.GetCodeValueList
        ' Always returns a Result and never Nothing. On success ResultList holds the CodeValue
        ' pairs for the chosen SearchOperationType and the error fields are empty. On failure
        ' Success is False and StrError holds a dictionary-translated error key.
        Dim MyModuleConnection As New Odbc.OdbcConnection
        Dim Result As New TelnoVanWS.Warehouse.Result
        ' Starts as an empty dictionary so the Catch block can look up keys even if loading the
        ' dictionary below fails.
        Dim DictionaryError As New Dictionary(Of String, String)


        Try
            MyModuleConnection.ConnectionString = Login.DBAziendaString
            MyModuleConnection.Open()

            Dim StrSQL As String = ""
            Dim MyCommand As Odbc.OdbcCommand = Nothing
            Dim MyAdapter As Odbc.OdbcDataAdapter = Nothing
            Dim MyData As DataTable = Nothing
            Dim DataRow As System.Collections.Generic.IEnumerator(Of DataRow) = Nothing

            'Recupero le parametrizzazioni
            Dim Parameters As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' The request's Language header selects the dictionary, and a missing header is
            ' treated as "". It is loaded before the Select so that every error path, including
            ' the Catch, can translate its key.
            DictionaryError = Utility.GetDictionary(If(ctx.IncomingRequest.Headers("Language"), "").Trim, Login.RootPath & "\PWNET\Applications\GestioneMagazzino\Dictionary", "application")

            ' Each case creates a new ResultList. The unsupported-type branch does not, so
            ' ResultList is left unset in that case.
            Select Case SearchOperationType
                Case TelnoVanWS.Warehouse.SearchOperationType.Job
                    Result.ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)
                    ' Jobs must belong to the current company or to none, have an empty STATO and
                    ' a DATACHIUSURA of 0, and contain StrSearch in their code or description. A
                    ' search of "AB" is bound as "%AB%" to both LIKE markers.
                    StrSQL = "SELECT CODICE, DESCRIZIONE FROM dt_commes" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND (STATO IS NULL OR STATO='')"
                    StrSQL &= " AND (CODICE LIKE ?" _
                        & " OR DESCRIZIONE LIKE ?)"
                    StrSQL &= " AND DATACHIUSURA = 0"

                    MyCommand = New Odbc.OdbcCommand(StrSQL, MyModuleConnection)
                    ' Values are added in marker order: company first, then the code pattern, then
                    ' the description pattern.
                    MyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    MyCommand.Parameters.AddWithValue("@CODICE", "%" & StrSearch & "%")
                    MyCommand.Parameters.AddWithValue("@DESCRIZIONE", "%" & StrSearch & "%")
                    MyAdapter = New Odbc.OdbcDataAdapter(MyCommand)
                    MyData = New DataTable
                    MyAdapter.Fill(MyData)
                    DataRow = MyData.Rows.GetEnumerator

                    While DataRow.MoveNext
                        Dim row As New TelnoVanWS.Warehouse.CodeValue()
                        row.Code = DataRow.Current("CODICE")
                        row.Value = DataRow.Current("DESCRIZIONE")
                        Result.ResultList.Add(row)
                    End While
                Case TelnoVanWS.Warehouse.SearchOperationType.Employee
                    Result.ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)
                    ' The employee description is the full name NOME + " " + COGNOME, and the
                    ' second LIKE tests that same joined string, so a search can span both the
                    ' first name and the surname.
                    StrSQL = "SELECT CODICE, CONCAT(NOME, ' ', COGNOME) AS DESCRIZIONE FROM an_hr_dipendenti" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND (STATO IS NULL OR STATO='')"
                    StrSQL &= " AND (CODICE LIKE ?" _
                        & " OR CONCAT(NOME, ' ', COGNOME) LIKE ?)"

                    MyCommand = New Odbc.OdbcCommand(StrSQL, MyModuleConnection)
                    MyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    MyCommand.Parameters.AddWithValue("@CODICE", "%" & StrSearch & "%")
                    MyCommand.Parameters.AddWithValue("@DESCRIZIONE", "%" & StrSearch & "%")
                    MyAdapter = New Odbc.OdbcDataAdapter(MyCommand)
                    MyData = New DataTable
                    MyAdapter.Fill(MyData)
                    DataRow = MyData.Rows.GetEnumerator

                    While DataRow.MoveNext
                        Dim row As New TelnoVanWS.Warehouse.CodeValue()
                        row.Code = DataRow.Current("CODICE")
                        row.Value = DataRow.Current("DESCRIZIONE")
                        Result.ResultList.Add(row)
                    End While
                Case TelnoVanWS.Warehouse.SearchOperationType.Stock
                    Result.ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)

                    ' For Stock, StrSearch must carry four semicolon-separated fields: product
                    ' code, location, internal lot and external lot. "P01;U1;000000;" gives an
                    ' empty external lot. Fewer than four fields throws an index error, which ends
                    ' in the generic error key.
                    Dim CodiceProdotto As String = StrSearch.Split(";")(0)
                    Dim Ubicazione As String = StrSearch.Split(";")(1)
                    Dim Lotto As String = StrSearch.Split(";")(2)
                    Dim LottoEsterno As String = StrSearch.Split(";")(3)


                    Dim Articolo As PWKernel.FunzioniProdotti.Prodotto
                    Articolo = FunzioniProdotti.PrelevaProdotto(MyModuleConnection, CodiceProdotto, False, False)
                    If (If(Articolo.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)

                    Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(MyModuleConnection, Articolo.Codice)

                    Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto
                    ' Lots are resolved only for products with traceability. A blank lot is
                    ' rejected. The zero-filled placeholder from SearchLotNumber selects the
                    ' non-determined lot header. Any other value is tried first as an internal
                    ' lot, then through the external-lot lookup. Products without traceability
                    ' keep the newly created header.
                    If ParametriControlloQualita.Tracciabilita Then
                        If (If(Lotto, "")).Trim = "" Then Throw New Exception("er_NumeroLotto_" & Lotto & "_" & Login.Utente)

                        If Lotto <> "".PadLeft(LunghezzaNumeroLotto, "0") Then
                            TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(MyModuleConnection, Lotto, Articolo.Codice)
                            If TestataLotto.Chiave <= 0 Then
                                TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(MyModuleConnection, Articolo.Codice, FunzioniControlloQualita.TipoLotto.Interno, Lotto, LottoEsterno)
                                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & Lotto)
                            End If
                        Else
                            'caso di lotto senza tracciabilità
                            TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(MyModuleConnection, Articolo.Codice, FunzioniControlloQualita.TipoLotto.NonDeterminato, "", "")
                            If (TestataLotto.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataLotto_" & TestataLotto.Chiave & "_" & Articolo.Codice & "_" & Lotto & "_fittizio")
                        End If
                    End If

                    ' A resolved lot must belong to the requested product. The codes are compared
                    ' after trimming and upper-casing, so "p01 " matches "P01".
                    If TestataLotto.Chiave > 0 Then
                        If TestataLotto.CodiceProdotto.Trim.ToUpper <> Articolo.Codice.Trim.ToUpper Then
                            Throw New Exception("er_lotto_" & TestataLotto.Chiave & "nonAssociatoAProdotto_" & Articolo.Codice)
                        End If
                    End If

                    ' The location must exist, shown by a non-blank Codice, before stock is read
                    ' for it.
                    Dim PropUbicazione As FunzioniMagazzino.Ubicazione = FunzioniMagazzino.RecuperaUbicazione(MyModuleConnection, Ubicazione)
                    If (If(PropUbicazione.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & Ubicazione)

                    ' If the first stock query returns no rows, it is run once more with the fifth
                    ' argument set to False. Nothing from either call aborts with an er_ key.
                    Dim DisponibilitàArticolo As ArrayList = FunzioniMagazzino.RecuperaListaGiacenzeDaUbicazione(MyModuleConnection, TestataLotto.Chiave, Ubicazione, Articolo.Codice, "", True, -1)
                    If DisponibilitàArticolo Is Nothing Then Throw New Exception("er_RecuperaListaGiacenzeDaUbicazione_" & Ubicazione)
                    If DisponibilitàArticolo.Count = 0 Then
                        DisponibilitàArticolo = FunzioniMagazzino.RecuperaListaGiacenzeDaUbicazione(MyModuleConnection, TestataLotto.Chiave, Ubicazione, Articolo.Codice, "", False, -1)
                        If DisponibilitàArticolo Is Nothing Then Throw New Exception("er_RecuperaListaGiacenzeDaUbicazione_" & Ubicazione)
                    End If

                    If ParametriControlloQualita.Tracciabilita AndAlso TestataLotto.Chiave <= 0 Then
                        If DisponibilitàArticolo.Count > 1 Then
                            Result.Success = False
                            ' StrError is set before the throw, and the Catch keeps a non-blank
                            ' StrError, so the client receives this specific message rather than
                            ' the generic one.
                            Result.StrError = If(DictionaryError.ContainsKey("er_tipooperazione"), DictionaryError("er_tipooperazione"), "er_tipooperazione")
                            Throw New Exception("er_tipooperazione_" & SearchOperationType)
                        End If
                    End If

                    ' Each stock row becomes one pair: the code is the warehouse code and the
                    ' value is its DESCRIZIONE from an_magazzini.
                    For Each GUbicazione As FunzioniMagazzino.GiacenzaUbicazione In DisponibilitàArticolo
                        Dim row As New TelnoVanWS.Warehouse.CodeValue()
                        row.Code = GUbicazione.Magazzino
                        row.Value = Utility.GetCodeValue(MyModuleConnection, "an_magazzini", GUbicazione.Magazzino, "CODICE", "DESCRIZIONE", False, Nothing, "", -1)
                        Result.ResultList.Add(row)
                    Next
                Case TelnoVanWS.Warehouse.SearchOperationType.ProductionOrder
                    Result.ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)
                    ' Production orders match on order number only and exclude STATOORDINE 'F'.
                    ' The value shown is "product code - product description".
                    StrSQL = "SELECT NUMEROORDINE, CONCAT(CODICEPRODOTTO, ' - ',  DESCPROD) AS CODICEPRODOTTO FROM dt_ordprz" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND (STATO IS NULL OR STATO='')"
                    StrSQL &= " AND NUMEROORDINE like ?" & " AND STATOORDINE <> 'F'"

                    MyCommand = New Odbc.OdbcCommand(StrSQL, MyModuleConnection)
                    MyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    MyCommand.Parameters.AddWithValue("@NUMEROORDINE", "%" & StrSearch & "%")
                    MyAdapter = New Odbc.OdbcDataAdapter(MyCommand)
                    MyData = New DataTable
                    MyAdapter.Fill(MyData)
                    DataRow = MyData.Rows.GetEnumerator

                    While DataRow.MoveNext
                        Dim row As New TelnoVanWS.Warehouse.CodeValue()
                        row.Code = DataRow.Current("NUMEROORDINE")
                        row.Value = DataRow.Current("CODICEPRODOTTO")
                        Result.ResultList.Add(row)
                    End While
                ' Suppliers and customers use the same an_enti query and differ only in the TIPO
                ' literal appended afterwards. Because that literal adds no marker, the parameter
                ' order stays the same.
                Case TelnoVanWS.Warehouse.SearchOperationType.Supplier, TelnoVanWS.Warehouse.SearchOperationType.Customer
                    Result.ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)
                    StrSQL = "SELECT CODICE,RAGIONE FROM an_enti" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND (STATO IS NULL OR STATO='') "

                    StrSQL &= " AND (CODICE LIKE ? OR RAGIONE LIKE ?)"

                    Select Case SearchOperationType
                        Case TelnoVanWS.Warehouse.SearchOperationType.Supplier
                            StrSQL &= " AND TIPO = 'FORNITORE'"
                        Case TelnoVanWS.Warehouse.SearchOperationType.Customer
                            StrSQL &= " AND TIPO = 'CLIENTE'"
                    End Select


                    MyCommand = New Odbc.OdbcCommand(StrSQL, MyModuleConnection)
                    MyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    MyCommand.Parameters.AddWithValue("@CODICE", "%" & StrSearch & "%")
                    MyCommand.Parameters.AddWithValue("@RAGIONE", "%" & StrSearch & "%")
                    MyAdapter = New Odbc.OdbcDataAdapter(MyCommand)
                    MyData = New DataTable
                    MyAdapter.Fill(MyData)
                    DataRow = MyData.Rows.GetEnumerator

                    While DataRow.MoveNext
                        Dim row As New TelnoVanWS.Warehouse.CodeValue()
                        row.Code = DataRow.Current("CODICE")
                        row.Value = DataRow.Current("RAGIONE")
                        Result.ResultList.Add(row)
                    End While
                Case TelnoVanWS.Warehouse.SearchOperationType.ArticleCodePallet, TelnoVanWS.Warehouse.SearchOperationType.ArticleCodeBox
                    ' The allowed packaging families come from the Imballi settings as a
                    ' comma-separated list that is turned into an IN list, so "PAL,EUR" becomes IN
                    ' ('PAL','EUR'). A missing or blank key adds no family filter, and all active
                    ' products matching the search are returned.
                    Dim ParametersImballi As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "Imballi", True)
                    Result.ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)
                    StrSQL = "SELECT CODICE, DESCRIZIONE FROM an_prod" _
                        & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                        & " AND (STATO IS NULL OR STATO='')"
                    Select Case SearchOperationType
                        Case TelnoVanWS.Warehouse.SearchOperationType.ArticleCodePallet
                            If ParametersImballi.ContainsKey("FAMIGLIAPALLET") AndAlso (If(ParametersImballi("FAMIGLIAPALLET"), "")).Trim <> "" Then
                                StrSQL &= " AND FAMIGLIA IN ('" & ParametersImballi("FAMIGLIAPALLET").Replace(",", "','") & "')"
                            End If
                        Case TelnoVanWS.Warehouse.SearchOperationType.ArticleCodeBox
                            If ParametersImballi.ContainsKey("FAMIGLIABOX") AndAlso (If(ParametersImballi("FAMIGLIABOX"), "")).Trim <> "" Then
                                StrSQL &= " AND FAMIGLIA IN ('" & ParametersImballi("FAMIGLIABOX").Replace(",", "','") & "')"
                            End If
                    End Select
                    ' This clause is appended after the family filter so its two markers follow
                    ' the company marker, in the same order as the Add calls below.
                    StrSQL &= " AND (CODICE LIKE ? OR DESCRIZIONE LIKE ?)"


                    MyCommand = New Odbc.OdbcCommand(StrSQL, MyModuleConnection)
                    MyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    MyCommand.Parameters.AddWithValue("@CODICE", "%" & StrSearch & "%")
                    MyCommand.Parameters.AddWithValue("@DESCRIZIONE", "%" & StrSearch & "%")
                    MyAdapter = New Odbc.OdbcDataAdapter(MyCommand)
                    MyData = New DataTable
                    MyAdapter.Fill(MyData)
                    DataRow = MyData.Rows.GetEnumerator

                    While DataRow.MoveNext
                        Dim row As New TelnoVanWS.Warehouse.CodeValue()
                        row.Code = DataRow.Current("CODICE")
                        row.Value = DataRow.Current("DESCRIZIONE")
                        Result.ResultList.Add(row)
                    End While
                Case Else
                    Result.Success = False
                    ' Like the Stock case, the translated StrError is set before throwing so the
                    ' Catch passes it through unchanged.
                    Result.StrError = If(DictionaryError.ContainsKey("er_tipooperazione"), DictionaryError("er_tipooperazione"), "er_tipooperazione")
                    Throw New Exception("er_tipooperazione_" & SearchOperationType)
            End Select

            ' On the success path the error fields are cleared explicitly.
            MyModuleConnection.Close()
            Result.Success = True
            Result.StrResult = ""
            Result.StrError = ""
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Result.Success = False
            ' An StrError set before the throw is kept. Otherwise er_ws_generic is used,
            ' translated when the dictionary holds it, and returned as the raw key when the
            ' dictionary is Nothing or lacks the entry.
            Result.StrError = If(If(Result.StrError, "").Trim = "", If(DictionaryError Is Nothing OrElse DictionaryError.ContainsKey("er_ws_generic") = False, "er_ws_generic", DictionaryError("er_ws_generic")), Result.StrError)
            Return Result
        Finally
            If (MyModuleConnection.State <> ConnectionState.Closed) Then
                MyModuleConnection.Close()
            End If
        End Try

    End Function
#End Region

End Class
