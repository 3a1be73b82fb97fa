' Exposes a warehouse web service contract: picking lists as JSON, products, sites, stock per
' product and location, business entities, warehouses and open inventories. Each method opens its
' own ODBC connection from Login.DBAziendaString, reads through the kernel helpers or an inline
' parameterised query, maps rows to contract types and closes the connection, closing it again in
' Finally if an exception left it open. Most queries keep only rows whose DITTA is null, empty or
' equal to Login.Azienda and whose STATO is null or empty. Exceptions are logged under
' "WebService" and become a Nothing result, or, for GetInventoryOpen, a Result with Success False.
Imports System.Data.Odbc
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports TelnoVanWS.Warehouse
Imports PWKernel
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniProdotti
Imports TelnoVan

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse

#Region " Membri "

#End Region

#Region "Funzioni Implementate"
    ''' <summary>
    ''' Serialises the picking list from GetPickingListDetails with Json_WriteFromObject. An
    ''' exception from either step is logged and the caller gets Nothing instead of a fault, so a
    ''' Nothing string means failure.
    ''' </summary>
    Public Function GetPickingListDetails_STR(ByVal ListKey As Integer) As String Implements TelnoVanWS.Warehouse.IWarehouse.GetPickingListDetails_STR
        Try
            Dim list As PickingList = GetPickingListDetails(ListKey)
            Dim str As String = Json_WriteFromObject(list)
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks a product up by code. If that finds nothing and MODALITASECOM is true, it tries the
    ''' input as a barcode held in additional-parameter fields and repeats the lookup with the code
    ''' found. An unmatched code yields a Product with no Code or Description, not Nothing; Nothing
    ''' means an exception.
    ''' </summary>
    Public Function GetProduct(ByVal ProductCode As String) As TelnoVanWS.Warehouse.Product Implements TelnoVanWS.Warehouse.IWarehouse.GetProduct
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero Prodotto
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(cDb, ProductCode, False, False)

            'Controllo se Prodotto è nullo
            If (Prodotto.Codice & "").Trim = "" Then
                ' Reached only when the first lookup gave a blank code. Appending "" turns a
                ' Nothing code into an empty string, so a null code also counts as not found.
                Dim ControlloParametro As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
                ' Boolean.Parse accepts only True or False, ignoring case and surrounding spaces.
                ' Any other stored value throws, and the method returns Nothing instead of
                ' skipping the barcode search.
                If ControlloParametro.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(ControlloParametro("MODALITASECOM")) Then
                    Dim strCampo_StrTable As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(cDb, "an_prod_pa", True)
                    ' An empty field configuration for an_prod_pa is treated as an error, not as
                    ' having no barcode fields. The whole call then returns Nothing.
                    If strCampo_StrTable.Count <= 0 Then
                        Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                    End If
                    Dim strCodice As String = ""
                    For Each strCampo_StrTable_Item As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In strCampo_StrTable
                        ' Only fields whose Campo starts with "BARCODE" are searched, and the test
                        ' is case-sensitive. The first field that returns a non-blank code ends
                        ' the loop, so list order sets precedence: if BARCODE1 and BARCODE2 both
                        ' match, the code from BARCODE1 is used.
                        If strCampo_StrTable_Item.Campo.StartsWith("BARCODE") Then
                            ' Passes the field's table, the trimmed input and the field name, and
                            ' asks for the CODICE column. The connection string is passed rather
                            ' than the open cDb.
                            strCodice = Utility.GetCodeValue(Login.DBAziendaString, strCampo_StrTable_Item.NomeTabella, ProductCode.Trim, strCampo_StrTable_Item.Campo, "CODICE", True, Nothing, "")
                            If (strCodice & "").Trim <> "" Then
                                Exit For
                            End If
                        End If
                    Next
                    ' When no barcode field matched, strCodice is still "", so this repeats the
                    ' lookup with an empty code. The blank-code test below then decides whether
                    ' the returned Product stays empty.
                    Prodotto = FunzioniProdotti.PrelevaProdotto(cDb, (strCodice & "").Trim, False, False)
                End If
            End If

            Dim prod As New TelnoVanWS.Warehouse.Product
            ' The Product is always created, and its fields are filled only for a found code.
            ' Callers must check Code to tell "not found" from a hit.
            If (Prodotto.Codice & "").Trim <> "" Then
                prod.Code = Prodotto.Codice
                prod.Description = Prodotto.Descrizione
            End If

            '---------------
            'Lettura risultato
            cDb.Close()

            Return prod

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns products matching Code through RecuperaProdottiLike. When MODALITASECOM is true, it
    ''' adds matches from the additional-parameter search. An empty combined result is thrown as an
    ''' error, so "no matches" comes back as Nothing, the same as a failure, never as an empty list.
    ''' </summary>
    Public Function GetProductsLike(ByVal Code As String) As System.Collections.Generic.List(Of TelnoVanWS.Warehouse.Product) Implements TelnoVanWS.Warehouse.IWarehouse.GetProductsLike
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero Lista Prodotto
            Dim ControlloParametro As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            Dim outLista As New List(Of TelnoVanWS.Warehouse.Product)
            Dim ListaProdotti As ArrayList = FunzioniProdotti.RecuperaProdottiLike(cDb, Code)
            If ControlloParametro.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(ControlloParametro("MODALITASECOM")) Then
                Dim outListaAggiuntiva As ArrayList = FunzioniProdotti.PELTEZA_RecuperaProdottiLike_ParametriAggiuntivi(cDb, Code)
                ' With MODALITASECOM on, a Nothing result from the additional search aborts the
                ' whole call, even if the plain search found products.
                If outListaAggiuntiva Is Nothing Then Throw New Exception("er_RecuperaProdottiAggiuntiviLike_" & Code)
                ' If the plain search returned Nothing, the additional list replaces it, so no
                ' merge is needed.
                If ListaProdotti Is Nothing Then
                    ListaProdotti = outListaAggiuntiva
                Else
                    For Each outRiga As Prodotto In outListaAggiuntiva
                        ' ArrayList.Contains compares with the Equals of Prodotto. Whether a
                        ' product found by both searches is dropped here therefore depends on how
                        ' that type defines equality.
                        If Not ListaProdotti.Contains(outRiga) Then
                            ListaProdotti.Add(outRiga)
                        End If
                    Next
                End If
            End If
            ' Both a Nothing list and a zero-count list are turned into an exception carrying the
            ' searched code. That exception is logged, then swallowed by the Catch.
            If ListaProdotti Is Nothing OrElse ListaProdotti.Count = 0 Then
                Throw New Exception("er_RecuperaProdottiLike_" & Code)
            End If
            ' Maps only Codice and Descrizione into the contract type, in the order the kernel
            ' lists were built: plain matches first, then any added ones.
            For Each vRiga As Prodotto In ListaProdotti
                Dim riga As New TelnoVanWS.Warehouse.Product
                riga.Code = vRiga.Codice
                riga.Description = vRiga.Descrizione
                outLista.Add(riga)
            Next

            '---------------
            'Lettura risultato
            cDb.Close()

            Return outLista

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns code and description of every product in an_prod that passes the company and
    ''' blank-STATO filter, read straight from the table without kernel helpers.
    ''' </summary>
    Public Function GetProductsList() As System.Collections.Generic.List(Of TelnoVanWS.Warehouse.Product) Implements TelnoVanWS.Warehouse.IWarehouse.GetProductsList
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero Lista Prodotto
            Dim ListaProdotti As New List(Of TelnoVanWS.Warehouse.Product)
            Dim strSQL As String = "SELECT CODICE,DESCRIZIONE " & _
                                    "FROM an_prod " & _
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Dim CMD As New OdbcCommand(strSQL, cDb)
            ' Login.Azienda & "" binds an empty string when the company is Nothing. Only rows
            ' whose DITTA is null or empty then match, because DITTA=? compares against "".
            CMD.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim Cur As OdbcDataReader = CMD.ExecuteReader

            Do While Cur.Read
                Dim Prodotto As New TelnoVanWS.Warehouse.Product
                ' Assigning a DBNull column to the String property throws. One null CODICE or
                ' DESCRIZIONE therefore makes the whole call return Nothing.
                Prodotto.Code = Cur("CODICE")
                Prodotto.Description = Cur("DESCRIZIONE")
                ListaProdotti.Add(Prodotto)
            Loop
            ' The reader is closed before the connection. On an exception it is not closed here,
            ' and only the connection is closed in Finally.
            Cur.Close()

            '---------------
            'Lettura risultato
            cDb.Close()

            Return ListaProdotti

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the locations in vl_maga_ubi that have LETTORE=1, sorted by ORDINE, each formatted
    ''' as code and description joined by a hyphen, for example "A01-Scaffale".
    ''' </summary>
    Public Function GetSites() As System.Collections.Generic.List(Of String) Implements TelnoVanWS.Warehouse.IWarehouse.GetSites
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero lista ubicazioni
            Dim ListaUbicazioni As New List(Of String)
            Dim strSQL As String = "SELECT CODICE, DESCRIZIONE " & _
                                    "FROM vl_maga_ubi " & _
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' These conditions are appended after the company and STATO filter, so all of them
            ' must hold. ORDER BY has to stay the last clause appended.
            strSQL &= " AND LETTORE=1"
            strSQL &= " ORDER BY ORDINE"
            Dim CMD As New OdbcCommand(strSQL, cDb)
            CMD.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim da As New System.Data.Odbc.OdbcDataAdapter(CMD)
            Dim dt As New System.Data.DataTable
            ' Fill loads every row into the DataTable at once, so the rows are read after the
            ' query has finished rather than through an open reader.
            da.Fill(dt)
            For Each row As DataRow In dt.Rows
                ListaUbicazioni.Add(row("CODICE") & "-" & row("DESCRIZIONE"))
            Next

            '---------------
            'Lettura risultato
            cDb.Close()

            Return ListaUbicazioni

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the stock rows of one product in one warehouse. The product's quality settings come
    ''' first, because their Tracciabilita value is passed to the stock query. Each stock row yields
    ''' one output row with quantity and site. Lot data and Key are filled only for rows tied to a
    ''' lot header that may be shown.
    ''' </summary>
    Public Function GetStocks(ByVal Product As String, ByVal Warehouse As String) As System.Collections.Generic.List(Of TelnoVanWS.Warehouse.PickingList_Row_Stock) Implements TelnoVanWS.Warehouse.IWarehouse.GetStocks
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            Dim parametriQ_Prod As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(cDb, Product)

            '--------------------------
            'Recupero giacenze
            Dim outStocks As New List(Of TelnoVanWS.Warehouse.PickingList_Row_Stock)
            ' The result is keyed by product code. Only the entry under the exact Product string
            ' is read, and any other keys are ignored.
            Dim ListaGiacenze As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(cDb, Product, Warehouse, 0, 0, "", TelnoVan.TelnoVan.BooleanFilter.SI, True, parametriQ_Prod.Tracciabilita, "")
            ' A Nothing table is an error, but a table without the product's key is not. In that
            ' case the method returns an empty list, meaning no stock.
            If ListaGiacenze Is Nothing Then Throw New Exception("ER_RecuperaGiacenzeProdottoUbicazione_" & Product & "_" & Warehouse)
            If ListaGiacenze.ContainsKey(Product) Then
                Dim outGiacenzeProdotto As ArrayList = ListaGiacenze(Product)
                If outGiacenzeProdotto Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione2_" & Product & "_" & Warehouse)
                For Each outRigaGiacenza As FunzioniMagazzino.GiacenzaUbicazione In outGiacenzeProdotto
                    Dim riga As New TelnoVanWS.Warehouse.PickingList_Row_Stock
                    riga.LotDate = Nothing
                    riga.LotNumber = ""
                    riga.Key = 0
                    ' Rows without a lot header (key 0 or less) keep the defaults set above: no
                    ' date, empty lot number and Key 0.
                    If outRigaGiacenza.ChiaveTestataLotto > 0 Then
                        Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(cDb, outRigaGiacenza.ChiaveTestataLotto)
                        ' A lot key that cannot be resolved to a header aborts the whole call, and
                        ' the caller gets Nothing rather than the other rows.
                        If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_Stock_" & outRigaGiacenza.ChiaveTestataLotto)
                        'MODIFICA IL COMPORTAMENTO PER I LOTTI DI TIPO 4
                        If IncludiLottiFittizi OrElse TestataLotto.TipoLotto <> FunzioniControlloQualita.TipoLotto.LOTTOFITTIZIO Then
                            ' When Utility.IsDate rejects DataLotto, the fixed value 20000101 is
                            ' stored. A shown lot therefore always has a LotDate value.
                            If Utility.IsDate(TestataLotto.DataLotto) Then
                                riga.LotDate = TestataLotto.DataLotto
                            Else
                                riga.LotDate = 20000101
                            End If
                            riga.LotNumber = (TestataLotto.LottoInterno & "").Trim
                            ' Key takes the stock row's Chiave only when lot data is shown, so Key
                            ' 0 marks rows whose lot is hidden or absent.
                            riga.Key = outRigaGiacenza.Chiave
                        End If
                    End If
                    riga.Quantity = outRigaGiacenza.Quantita
                    riga.Site = outRigaGiacenza.Ubicazione
                    outStocks.Add(riga)
                Next
            End If
            '---------------
            'Lettura risultato
            cDb.Close()

            Return outStocks

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists business entities from an_enti for the movement type in ListType, sorted by RAGIONE.
    ''' The WHERE clause grows case by case with positional ? markers, and ValoriSQL collects the
    ''' bound values in that same order, starting with the company. Every marker added must push
    ''' exactly one value at that point, or values bind to the wrong conditions.
    ''' </summary>
    Public Function GetEntityList(ByVal ListType As FunzioniMagazzino.TipoListaMovimentazione, ByVal Filter As String) As System.Collections.Generic.List(Of TelnoVanWS.Warehouse.Entity) Implements TelnoVanWS.Warehouse.IWarehouse.GetEntityList
        Dim cDb As New OdbcConnection
        Dim cDb2 As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()
            cDb2.ConnectionString = Login.DBString
            cDb2.Open()

            'Controllo Parametri
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            '--------------------------
            'Recupero Lista Enti
            Dim Lista As New List(Of TelnoVanWS.Warehouse.Entity)
            Dim ValoriSQL As New List(Of String)
            Dim strSQL As String = "SELECT CODICE,RAGIONE,TIPO " & _
                                    "FROM an_enti " & _
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            ValoriSQL.Add(Login.Azienda & "")

            Select Case ListType
                Case FunzioniMagazzino.TipoListaMovimentazione.VenditaFatturaDiretta
                    ' A configured client list takes precedence over Filter, which is then
                    ' ignored, and no TIPO condition is added, so every listed code is returned
                    ' whatever its type. Codes are split on commas and trimmed, so "C1, C2"
                    ' passes "C2" without its leading space.
                    If Parametri.ContainsKey("LISTACLIENTI") AndAlso Parametri("LISTACLIENTI") <> "" Then
                        Dim Clienti As String() = Parametri("LISTACLIENTI").Split(","c).Select(Function(c) c.Trim()).ToArray()
                        ' One marker is made per configured code, so "C1, C2" gives "IN (?,?)" and
                        ' binds "C1" and "C2".
                        strSQL &= "AND CODICE IN (" & String.Join(",", Enumerable.Repeat("?", Clienti.Length)) & ") "
                        ValoriSQL.AddRange(Clienti)
                    Else
                        If Filter <> "" Then
                            ' Filter is wrapped in % on both sides and bound twice, once for each
                            ' LIKE. An entity therefore matches when its code or its name contains
                            ' the text. Any % or _ typed in Filter also act as wildcards.
                            strSQL &= " AND (CODICE LIKE ? OR RAGIONE LIKE ?) AND TIPO = 'CLIENTE'"
                            ValoriSQL.Add("%" & Filter & "%")
                            ValoriSQL.Add("%" & Filter & "%")
                        Else
                            strSQL &= " AND TIPO  = 'CLIENTE' "
                        End If
                    End If

                Case FunzioniMagazzino.TipoListaMovimentazione.CaricoFatturaDiretta
                    ' As for clients, a configured supplier list overrides Filter and adds no TIPO
                    ' condition. Here the codes are split on commas but not trimmed, so each value
                    ' is bound exactly as written between commas.
                    If Parametri.ContainsKey("LISTAFORNITORI") AndAlso Parametri("LISTAFORNITORI") <> "" Then
                        Dim Fornitori As String() = Parametri("LISTAFORNITORI").Split(","c)
                        strSQL &= " AND CODICE IN (" & String.Join(",", Enumerable.Repeat("?", Fornitori.Length)) & ") "
                        ValoriSQL.AddRange(Fornitori)
                    Else
                        If Filter <> "" Then
                            strSQL &= " AND (CODICE LIKE ? OR RAGIONE LIKE ?) AND TIPO = 'FORNITORE'"
                            ValoriSQL.Add("%" & Filter & "%")
                            ValoriSQL.Add("%" & Filter & "%")
                        Else
                            strSQL &= " AND TIPO = 'FORNITORE' "
                        End If
                    End If

                ' Without a filter, this returns only entities whose code appears as
                ' CODICEFORNITORE in vl_ordfor_rows_aperti, with no TIPO check. With a filter, it
                ' searches all suppliers instead, whether or not they appear in that view.
                Case FunzioniMagazzino.TipoListaMovimentazione.CaricoOrdineFornitore

                    If Filter <> "" Then
                        strSQL &= " AND (CODICE LIKE ? OR RAGIONE LIKE ?) AND TIPO  = 'FORNITORE'"
                        ValoriSQL.Add("%" & Filter & "%")
                        ValoriSQL.Add("%" & Filter & "%")
                    Else
                        strSQL &= " AND CODICE IN (SELECT DISTINCT(CODICEFORNITORE) FROM vl_ordfor_rows_aperti)"
                    End If

                Case FunzioniMagazzino.TipoListaMovimentazione.ResoFornitore
                    If Filter <> "" Then
                        strSQL &= " AND (CODICE LIKE ? OR RAGIONE LIKE ?) AND TIPO = 'FORNITORE'"
                        ValoriSQL.Add("%" & Filter & "%")
                        ValoriSQL.Add("%" & Filter & "%")
                    Else
                        ' This fragment has no leading space and relies on the base WHERE ending
                        ' with a space.
                        strSQL &= "AND TIPO = 'FORNITORE'"
                    End If

                ' Any other list type shows clients and suppliers together, with the same optional
                ' filter.
                Case Else
                    If Filter <> "" Then
                        strSQL &= " AND (CODICE LIKE ? OR RAGIONE LIKE ?) AND TIPO IN ('CLIENTE', 'FORNITORE')"
                        ValoriSQL.Add("%" & Filter & "%")
                        ValoriSQL.Add("%" & Filter & "%")
                    Else
                        strSQL &= "AND TIPO IN ('CLIENTE', 'FORNITORE')"
                    End If
            End Select

            strSQL &= " ORDER BY RAGIONE"
            Dim CMD As New OdbcCommand(strSQL, cDb)
            ' Values are added in list order, which is the order their ? markers appear in strSQL,
            ' because ODBC binds by position and not by name.
            For Each Valore As String In ValoriSQL
                CMD.Parameters.AddWithValue("?", Valore)
            Next
            Dim Cur As OdbcDataReader = CMD.ExecuteReader
            Do While Cur.Read
                Dim Entita As New TelnoVanWS.Warehouse.Entity
                ' As in GetProductsList, a DBNull in CODICE, RAGIONE or TIPO throws on assignment,
                ' and the whole list comes back as Nothing.
                Entita.Code = Cur("CODICE")
                Entita.BusinessName = Cur("RAGIONE")
                Entita.Type = Cur("TIPO")
                Lista.Add(Entita)
            Loop
            Cur.Close()

            '---------------
            'Lettura risultato
            cDb.Close()

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
            If cDb2.State <> ConnectionState.Closed Then cDb2.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns every supplier (TIPO 'FORNITORE') that passes the company and blank-STATO filter,
    ''' without any text filter or configured list.
    ''' </summary>
    Public Function GetEntityLoadingList() As System.Collections.Generic.List(Of TelnoVanWS.Warehouse.Entity) Implements TelnoVanWS.Warehouse.IWarehouse.GetEntityLoadingList
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero Lista Enti
            Dim Lista As New List(Of TelnoVanWS.Warehouse.Entity)
            Dim strSQL As String = "SELECT CODICE,RAGIONE,TIPO " & _
                                    "FROM an_enti " & _
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND TIPO = 'FORNITORE'"
            strSQL &= "ORDER BY RAGIONE"
            Dim CMD As New OdbcCommand(strSQL, cDb)
            CMD.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim Cur As OdbcDataReader = CMD.ExecuteReader
            Do While Cur.Read
                Dim Entita As New TelnoVanWS.Warehouse.Entity
                Entita.Code = Cur("CODICE")
                Entita.BusinessName = Cur("RAGIONE")
                Entita.Type = Cur("TIPO")
                Lista.Add(Entita)
            Loop
            Cur.Close()

            '---------------
            'Lettura risultato
            cDb.Close()

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one entity by exact code. If no row matches, the returned Entity has no fields set,
    ''' not Nothing. If two rows match, for example one with blank DITTA and one for the current
    ''' company, the loop overwrites the fields and the last row read wins.
    ''' </summary>
    Public Function GetEntity(ByVal Code As String) As TelnoVanWS.Warehouse.Entity Implements TelnoVanWS.Warehouse.IWarehouse.GetEntity
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero Ente
            Dim strSQL As String = "SELECT CODICE,RAGIONE,TIPO " & _
                                    "FROM an_enti " & _
                                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE = ?"
            Dim CMD As New OdbcCommand(strSQL, cDb)
            CMD.Parameters.AddWithValue("?", Login.Azienda & "")
            CMD.Parameters.AddWithValue("?", Code & "")
            Dim Cur As OdbcDataReader = CMD.ExecuteReader
            Dim Entita As New TelnoVanWS.Warehouse.Entity
            Do While Cur.Read
                Entita.Code = Cur("CODICE")
                Entita.BusinessName = Cur("RAGIONE")
                Entita.Type = Cur("TIPO")
            Loop
            Cur.Close()

            '---------------
            'Lettura risultato
            cDb.Close()

            Return Entita

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns warehouses as "Codice-Descrizione-Ubicazioni" strings. With a positive InventoryKey,
    ''' the list is limited to that inventory's warehouses. With zero or a negative key, all
    ''' warehouses returned by RecuperaListaMagazziniLettore (SI, NORMALE) are listed.
    ''' </summary>
    Public Function GetWarehouses(ByVal InventoryKey As Integer) As System.Collections.Generic.List(Of String) Implements TelnoVanWS.Warehouse.IWarehouse.GetWarehouses
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero inventario
            Dim Inventario As New PWKernel.FunzioniMagazzino.Inventario
            If InventoryKey > 0 Then
                Inventario = FunzioniMagazzino.RecuperaInventario(cDb, InventoryKey)
                ' A positive key that does not resolve to an inventory is an error, so the result
                ' is Nothing rather than the full list.
                If Inventario.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaInventario_" & InventoryKey)
                End If
            End If

            '--------------------------
            'Recupero Lista Magazzini
            Dim Lista As New List(Of String)
            Dim ListaMagazzini As List(Of FunzioniMagazzino.Magazzino) = FunzioniMagazzino.RecuperaListaMagazziniLettore(cDb, TelnoVan.TelnoVan.BooleanFilter.SI, FunzioniMagazzino.tipoMagazzino.NORMALE)
            If ListaMagazzini Is Nothing Then
                Throw New Exception("er_RecuperaListaMagazzini")
            End If
            For Each rigaMagazzino In ListaMagazzini

                ' A warehouse is kept when no inventory was requested, when the inventory lists no
                ' warehouses, or when the inventory lists its code. For example, an inventory with
                ' ListaMagazzini {"M1"} lets only M1 through, while an inventory with an empty
                ' list lets every warehouse through.
                If (Inventario.Chiave <= 0) OrElse (Inventario.Chiave > 0 AndAlso (Inventario.ListaMagazzini.Count = 0 OrElse Inventario.ListaMagazzini.Contains(rigaMagazzino.Codice))) Then
                    ' CStr of Nothing yields Nothing, which If turns into "". A warehouse without
                    ' locations therefore still ends with a trailing hyphen, as in "M1-Main-".
                    Dim ubicazioni As String = If(CStr(rigaMagazzino.Ubicazioni), "")
                    '---Aggiungo nella lista anche le ubicazioni del magazzino
                    Lista.Add(rigaMagazzino.Codice & "-" & rigaMagazzino.Descrizione & "-" & ubicazioni)
                End If
            Next

            '---------------
            'Lettura risultato
            cDb.Close()

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            '---------------------------------
            'Chiudo l'eventuale db rimasto aperto
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the open inventories as CodeValue pairs of key and description, keeping those that
    ''' name no warehouses or share at least one warehouse code with the list from
    ''' RecuperaListaMagazziniLettore (TUTTI, TUTTI). Unlike the other methods, it reports failure
    ''' inside the Result rather than by returning Nothing.
    ''' </summary>
    Public Function GetInventoryOpen() As TelnoVanWS.Warehouse.Result Implements TelnoVanWS.Warehouse.IWarehouse.GetInventoryOpen
        Dim Result As New TelnoVanWS.Warehouse.Result
        Dim cDb As New OdbcConnection
        Try
            '-------------
            'Init DataBase
            cDb.ConnectionString = Login.DBAziendaString
            cDb.Open()

            '--------------------------
            'Recupero inventario
            Dim ListaInventari As List(Of PWKernel.FunzioniMagazzino.Inventario) = FunzioniMagazzino.RecuperaInventariAperti(cDb)
            If ListaInventari Is Nothing Then Throw New Exception("er_RecuperaInventariAperti")

            ' --- FILTRO PER MAGA_UBI_PWWS.LETTORE = 1 ---
            Dim ListaMagazziniLett As List(Of FunzioniMagazzino.Magazzino) = FunzioniMagazzino.RecuperaListaMagazziniLettore(cDb, TelnoVan.TelnoVan.BooleanFilter.TUTTI, FunzioniMagazzino.tipoMagazzino.TUTTI)
            If ListaMagazziniLett Is Nothing Then
                Throw New Exception("er_RecuperaListaMagazziniLettore_" & TelnoVan.TelnoVan.BooleanFilter.TUTTI & "_" & FunzioniMagazzino.tipoMagazzino.TUTTI)
            End If

            ' Only the codes are kept, so the intersection below compares plain strings.
            Dim MagazziniLettori As List(Of String) = (From a In ListaMagazziniLett Select a.Codice).ToList

            'filtro le inventari con i magazzini del magazzino lettore
            Result.ResultList = New List(Of TelnoVanWS.Warehouse.CodeValue)
            For Each RigaInventario In ListaInventari
                ' An inventory with blank Magazzini applies to all warehouses and is always
                ' listed. Otherwise one shared code is enough: ListaMagazzini {"M1","M2"} against
                ' codes {"M2","M3"} passes through M2.
                If (RigaInventario.Magazzini & "").Trim = "" OrElse (RigaInventario.ListaMagazzini.Intersect(MagazziniLettori).Any) Then
                    Result.ResultList.Add(New TelnoVanWS.Warehouse.CodeValue With {.Code = RigaInventario.Chiave, .Value = RigaInventario.Descrizione})
                End If
            Next

            ' Success and the empty strings are set only after the list is complete. A failure can
            ' leave a partly filled ResultList on the returned Result.
            Result.Success = True
            Result.StrResult = ""
            Result.StrError = ""

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Result.Success = False
            ' An error text already present is kept. Otherwise the localised "er_ws_generic" text
            ' is used, or the key itself when Language is Nothing or lacks it.
            If (Result.StrError & "").Trim = "" Then Result.StrError = If(Language IsNot Nothing AndAlso Language.ContainsKey("er_ws_generic"), Language("er_ws_generic"), "er_ws_generic")
            Return Result

        Finally
            If cDb.State <> ConnectionState.Closed Then cDb.Close()
        End Try
    End Function

#End Region

End Class
