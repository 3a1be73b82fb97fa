' Serves warehouse operations for the web service class: it queues packing-list labels for a
' pallet and box, attaches a new barcode to a free barcode field of a product, and rewrites a
' fixed-width label into bracketed application-identifier form. Each database method opens its own
' ODBC connections. Writes go through one transaction, which is committed only after every write
' succeeds and is rolled back in the catch block. Connections are closed again in Finally. Errors
' are logged through Utility.LogRecord and returned as False, Nothing, a failed Result or an error
' code, so none reach the caller as exceptions. Private helpers check stock and location for a
' product, wrap JSON conversion, and check or build HTTP Basic credentials from the class's
' Username and SharedSecret values.
Imports System.Data.Odbc
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports PWKernel
Imports TelnoVanWS.Warehouse

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse

#Region "Istanza Kernel webservice"

#End Region

#Region "Metodi privati"
    ''' <summary>
    ''' Finds a warehouse holding stock of the product, and a location too when that warehouse
    ''' manages locations, and passes them back through ObjMagazzino and ObjUbicazione. Returns True
    ''' when the lookups succeed. Returns False, after logging, when any lookup fails or finds
    ''' nothing it needs. The ByRef outputs may already be partly set when False comes back.
    ''' </summary>
    Private Function CheckProductStock(ByRef DBData As OdbcConnection, ObjProdottoCOQU As FunzioniProdotti.ParametriControlloQualita, ObjLotto As FunzioniControlloQualita.TestataLotto, ObjProdotto As FunzioniProdotti.Prodotto, ByRef ObjMagazzino As FunzioniMagazzino.Magazzino, ByRef ObjUbicazione As FunzioniMagazzino.Ubicazione) As Boolean
        Try
            'se il prodotto è da qualità controllo che nel magazzino del lotto ci siano le giacenze
            'recupero il magazzino del prodotto
            If ObjProdottoCOQU.Chiave > 0 AndAlso ObjProdottoCOQU.Tracciabilita Then
                ' For a product with quality traceability the warehouse comes from the lot's
                ' stock, so a lot key is required.
                If Not ObjLotto.Chiave > 0 Then Throw New Exception("er_Lotto_non_presente")
                Dim ListaGiacenzeLotto As ArrayList = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLotto(DBData, ObjLotto.Chiave)
                If ListaGiacenzeLotto Is Nothing Then Throw New Exception("er_RecuperaGiacenzeLottoDaChiaveTestataLotto_" & ObjLotto.Chiave)
                If Not ListaGiacenzeLotto.Count > 0 Then Throw New Exception("er_GiacenzaLottoNonTrovata_" & ObjLotto.Chiave)
                For Each ObjGiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto In ListaGiacenzeLotto
                    ' Only the first stock row is used, and Exit For stops there, so a lot stocked
                    ' in two warehouses yields whichever row comes first.
                    ObjMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, ObjGiacenzaLotto.Magazzino)
                    If If(ObjMagazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjGiacenzaLotto.Magazzino)
                    Exit For
                Next
            Else
                ' Without traceability the product's general stock is read instead. An empty list
                ' is not an error here, and ObjMagazzino then keeps whatever the caller passed in.
                Dim ListaGiacenze As ArrayList = FunzioniMagazzino.RecuperaGiacenzeProdotto(DBData, ObjProdotto.Codice)
                If ListaGiacenze Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdotto_" & ObjProdotto.Codice)
                For Each ObjGiacenzaProd As FunzioniMagazzino.GiacenzaProdottoAMagazzino In ListaGiacenze
                    ObjMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, ObjGiacenzaProd.Magazzino)
                    If If(ObjMagazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjGiacenzaProd.Magazzino)
                    Exit For
                Next
            End If
            Dim CheckUbicazione = False
            ' Location stock is read only when a warehouse was found and that warehouse manages
            ' locations; otherwise ObjUbicazione is left as passed in.
            If If(ObjMagazzino.Codice, "").Trim <> "" AndAlso ObjMagazzino.Ubicazioni Then
                Dim ListaGiacenzeUbi As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(DBData, ObjProdotto.Codice, ObjMagazzino.Codice, ObjLotto.Chiave)
                If ListaGiacenzeUbi Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione_" & ObjProdotto.Codice & "_" & ObjMagazzino.Codice & "_" & ObjLotto.Chiave)
                If Not ListaGiacenzeUbi.Count > 0 Then Throw New Exception("er_GiacenzaUbiNonTrovata_" & ObjProdotto.Codice & "_" & ObjMagazzino.Codice & "_" & ObjLotto.Chiave)
                ' The table is keyed by product code, so entries for other codes are skipped. Once
                ' CheckUbicazione is set, later entries are skipped too, so only the first
                ' location of the matching product is returned. If that entry lists no locations,
                ' the method still returns True.
                For Each KeyValueProdUbi As DictionaryEntry In ListaGiacenzeUbi
                    If KeyValueProdUbi.Key <> ObjProdotto.Codice Then Continue For
                    If CheckUbicazione Then Continue For
                    For Each ObjGiacUbi As FunzioniMagazzino.GiacenzaUbicazione In KeyValueProdUbi.Value
                        ObjUbicazione = FunzioniMagazzino.RecuperaUbicazione(DBData, ObjGiacUbi.Ubicazione)
                        If If(ObjUbicazione.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & ObjGiacUbi.Ubicazione)
                        CheckUbicazione = True
                        Exit For
                    Next
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serializes with Json.NET default settings and returns an empty string when serialization
    ''' throws.
    ''' </summary>
    Private Function Json_WriteFromObject(Obj As Object) As String
        Try
            Dim str As String = JsonConvert.SerializeObject(Obj)
            Return str
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Obj must already hold an instance: its runtime type tells Json.NET what to build, and the
    ''' result replaces it through ByRef. If Obj is Nothing, GetType throws and the method returns
    ''' False, as it does for malformed JSON.
    ''' </summary>
    Private Function Json_ReadToObject(StrJson As String, ByRef Obj As Object) As Boolean
        Try
            Obj = JsonConvert.DeserializeObject(StrJson, Obj.GetType)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Metodi Library produzione"
    ''' <summary>
    ''' Queues a label print for a pallet and box. The label software set on the sheet format of the
    ''' configuration named by ConfigurationKey decides how. Every queue insert uses the transaction
    ''' on the third connection, so one call commits all of its rows or none.
    ''' </summary>
    Public Function PackingListLabel(PackingLabel As PackingLabel) As Result Implements IWarehouse.PackingListLabel
        Dim _result = New Result()
        Dim _DBAzienda1 = New OdbcConnection()
        Dim _DBAzienda2 = New OdbcConnection()
        Dim _DBAzienda3 = New OdbcConnection()
        Dim _DBAzienda3Trans As OdbcTransaction = Nothing
        Dim _listFunctionName_Valori As Dictionary(Of String, String)
        Dim _listFunctionName_PL As Dictionary(Of String, String)

        Try

            'apro connessione al database 
            _DBAzienda1.ConnectionString = Login.DBString
            _DBAzienda1.Open()
            'apro connessione al database 
            _DBAzienda2.ConnectionString = Me.Login.DBAziendaString
            _DBAzienda2.Open()
            'apri connessione al database
            _DBAzienda3.ConnectionString = Me.Login.DBAziendaString
            _DBAzienda3.Open()

            ' Only the third connection carries the transaction. The configuration reads below use
            ' the second connection, which is not part of it.
            _DBAzienda3Trans = _DBAzienda3.BeginTransaction()
            _listFunctionName_Valori = Utility.GetFunctions("GestioneEtichette")
            _listFunctionName_PL = Utility.GetFunctions("GestioneEtichette")

            ' A key that matches nothing comes back with Chiave 0 or less and is treated as not
            ' found. The sheet format is then looked up by the configuration's format code.
            Dim _configStampa = FunzioniStampe.RecuperaConfigurazioneDaChiave(_DBAzienda2, PackingLabel.ConfigurationKey)
            If Not _configStampa.Chiave > 0 Then Throw New Exception("er_RecuperaConfigurazioneDaChiave_" & PackingLabel.ConfigurationKey)
            Dim _formato = FunzioniStampe.RecuperaFormatoFoglio(_DBAzienda2, If(_configStampa.Formato, "").Trim)
            If If(_formato.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & _configStampa.Chiave)

            ' The first branch, and any value not listed, queues nothing, yet the call still
            ' commits and reports success.
            Select Case _formato.Software
                Case FunzioniStampe.SoftwareEtichetta.TRest
                    'Stampa Etichetta TRest
                Case FunzioniStampe.SoftwareEtichetta.EasyLabel
                    'stampa efichetta EasyLabel
                    'creo parametri amministrativi
                    Dim prmAmm = "<PRM>"
                    ' With Pallet 5 and Box 12 the string becomes
                    ' <PRM><PALLETNUMBER>5</PALLETNUMBER><BOXNUMBER>12</BOXNUMBER></PRM>.
                    prmAmm &= "<PALLETNUMBER>" & PackingLabel.Pallet & "</PALLETNUMBER>"
                    prmAmm &= "<BOXNUMBER>" & PackingLabel.Box & "</BOXNUMBER>"
                    prmAmm &= "</PRM>"
                    ' One queue row, with an empty file path and the configured copy count, covers
                    ' all copies.
                    If Not FunzioniStampe.InserisciDocumentoDaStampare(_DBAzienda3, _DBAzienda3Trans, "", _configStampa.Stampante, "", Nothing, FunzioniStampe.Tipologia.MultiPrinting, Nothing, 0, _configStampa.Chiave, _configStampa.Copie, 0, _configStampa.CodaStampa, _configStampa.IncrementaEtich, prmAmm) Then Throw New Exception("er_InserisciDocumentoDaStampare_EasyLabel_" & _formato.Codice)

                ' Same single queue row as the branch above, but without the pallet and box
                ' parameter string.
                Case FunzioniStampe.SoftwareEtichetta.CodeSoft
                    'Stampa Etichetta CodeSoft
                    If Not FunzioniStampe.InserisciDocumentoDaStampare(_DBAzienda3, _DBAzienda3Trans, "", _configStampa.Stampante, "", Nothing, FunzioniStampe.Tipologia.MultiPrinting, Nothing, 0, _configStampa.Chiave, _configStampa.Copie, 0, _configStampa.CodaStampa, _configStampa.IncrementaEtich) Then Throw New Exception("er_InserisciDocumentoDaStampare_CodeSoft_" & _formato.Codice)

                Case FunzioniStampe.SoftwareEtichetta.NoSoftware
                    ' With no label software the label is rendered to PDF here, and the box and
                    ' pallet numbers are passed as report parameters.
                    Dim pHtable As New Hashtable From {{"NUMEROBOX", PackingLabel.Box}, {"NUMEROPALLET", PackingLabel.Pallet}}
                    Dim reportProduzione As New PWReport.PWReport(Login, _listFunctionName_PL, _listFunctionName_Valori)
                    ' Each copy is rendered and queued separately with a copy count of 1, so Copie
                    ' of 3 gives three PDFs and three queue rows; Copie of 0 or less queues
                    ' nothing.
                    For i As Integer = 0 To _configStampa.Copie - 1
                        ' The name argument is the format code, an underscore and today's date as
                        ' yyyyMMdd, and it is the same for every copy.
                        Dim pathPL = reportProduzione.GeneraPDF(PWReport.PWReport.TipoStampa.Etichetta, _formato.NomeFile, Login.Lingua, Login.NazioneAzienda, 0, _formato.Codice & "_" & Date.Now.ToString("yyyyMMdd"), False, pHtable)
                        If If(pathPL, "").Trim = "" Then Throw New Exception("er_GeneraPDF_EtichProd")
                        If Not FunzioniStampe.InserisciDocumentoDaStampare(_DBAzienda3, _DBAzienda3Trans, pathPL, _configStampa.Stampante, "", Nothing, FunzioniStampe.Tipologia.MultiPrinting, 1, 0, _configStampa.Chiave, 1, 0, _configStampa.CodaStampa, _configStampa.IncrementaEtich) Then Throw New Exception("er_InserisciDocumentoDaStampare_NoSoft_" & _formato.Codice)
                    Next

            End Select

            ' Connections closed here are skipped by the state checks in Finally.
            _DBAzienda3Trans.Commit()
            _DBAzienda3.Close()
            _DBAzienda2.Close()
            _DBAzienda1.Close()
            _result.Success = True
            Return _result
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService_" & "ProductionManualCorrection_" & Login.Utente)
            ' The transaction is still Nothing only when the failure came before BeginTransaction,
            ' for example when a connection would not open.
            If _DBAzienda3Trans IsNot Nothing Then _DBAzienda3Trans.Rollback()
            _result.Success = False
            ' The exception details go only to the log; the caller gets this fallback text.
            If If(_result.StrError, "").Trim = "" Then _result.StrError = "Generic error"
            Return _result
        Finally
            If _DBAzienda3.State <> ConnectionState.Closed Then _DBAzienda3.Close()
            If _DBAzienda2.State <> ConnectionState.Closed Then _DBAzienda2.Close()
            If _DBAzienda1.State <> ConnectionState.Closed Then _DBAzienda1.Close()
        End Try

    End Function

    ''' <summary>
    ''' Stores Barcode in the first blank spare barcode field of the product's row in an_prod_pa,
    ''' using master-box fields when IsMasterBox is True. Returns an empty string on success and an
    ''' error code otherwise.
    ''' </summary>
    Public Function BindBarcodeToProduct(ProductCode As String, Barcode As String, IsMasterBox As Boolean) As String Implements IWarehouse.BindBarcodeToProduct
        Dim _DBAzienda1 As New OdbcConnection()
        Dim _DBAzienda2 As New OdbcConnection()
        Dim _DBAzienda1Trans As OdbcTransaction = Nothing
        Dim _codiceErrore As String = ""
        Try
            Dim ObjParametriAgg As New PWKernel.FunzioniParametriAggiuntivi(Login)
            _DBAzienda1.ConnectionString = Login.DBAziendaString
            _DBAzienda1.Open()
            _DBAzienda2.ConnectionString = Login.DBAziendaString
            _DBAzienda2.Open()
            ' A product code that matches nothing yields an empty Codice, which is reported as
            ' er_codiceprodotto.
            Dim ObjProdotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(_DBAzienda1, ProductCode.Trim, False, False)
            If If(ObjProdotto.Codice, "").Trim = "" Then
                _codiceErrore = "er_codiceprodotto"
                Throw New Exception("er_PrelevaProdotto_" & ProductCode.Trim)
            End If
            ' The transaction on the first connection covers only the UPDATEs. All lookups below
            ' use the second connection, which is outside it.
            _DBAzienda1Trans = _DBAzienda1.BeginTransaction()
            If If(Barcode, "").Trim <> "" Then
                ' Looking the barcode up as a product code rejects a barcode that is already some
                ' product's code.
                Dim CodiceEsistente As String = FunzioniProdotti.PrelevaProdotto(_DBAzienda2, Barcode, False, False).Codice
                If If(CodiceEsistente, "") <> "" Then
                    _codiceErrore = "er_barcode_gia_associato"
                    Throw New Exception("er_prodotto_prensete_anagrafica Barcode: " & Barcode & "_")
                End If
                Dim ListaConfigurazioni As ArrayList = ObjParametriAgg.RecuperaListaConfigurazioneParametriAggDiTabella(_DBAzienda2, "an_prod_pa", True)
                ' Each configured field whose name starts with BARCODE is searched for this
                ' barcode to find which product already holds it.
                If Not ListaConfigurazioni.Count > 0 Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                Dim ListaValori As ArrayList
                Dim BarcodeAssociato As Boolean
                For Each ObjConfigurazione As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ListaConfigurazioni
                    If ObjConfigurazione.Campo.StartsWith("BARCODE") Then
                        CodiceEsistente = CStr(Utility.GetCodeValue(_DBAzienda2, ObjConfigurazione.NomeTabella, Barcode.Trim, ObjConfigurazione.Campo, "CODICE", True, Nothing, "", -1))
                        ' A barcode held by another product throws without setting an error code,
                        ' so the caller receives er_generico.
                        If If(CodiceEsistente, "").Trim <> "" AndAlso If(CodiceEsistente, "").Trim <> ObjProdotto.Codice Then Throw New Exception("er_codice_gia_associato Barcode: " & Barcode)
                        ' If this product already owns the barcode, this returns an empty
                        ' string, and nothing has been written.
                        If If(CodiceEsistente, "").Trim = ObjProdotto.Codice Then Return ""
                    End If
                Next
                ' Gets the product's current field values as Hashtables of field name to value; a
                ' blank value marks a free slot.
                ListaValori = ObjParametriAgg.RecuperaListaCampoValoreParametri(_DBAzienda2, "an_prod_pa", PWKernel.FunzioniParametriAggiuntivi.keyType.Codice, ObjProdotto.Codice, True, 0, "")
                BarcodeAssociato = False
                For Each ObjValori As Hashtable In ListaValori
                    For Each KeyValue As DictionaryEntry In ObjValori
                        ' BARCODENUOVO fields that are not master-box fields are used for other
                        ' barcodes. Master-box names also start with BARCODENUOVO, so they are
                        ' excluded explicitly.
                        If IsMasterBox Then
                            If KeyValue.Key.StartsWith("BARCODENUOVOMASTERBOX") AndAlso KeyValue.Value.trim = "" Then
                                ' The column name comes from the configuration and is concatenated
                                ' into the SQL. Barcode and product code bind to the ? markers by
                                ' position; ODBC ignores the parameter names given.
                                Dim strSql As String = "UPDATE an_prod_pa SET " & KeyValue.Key & " = ? WHERE CODICE = ?"
                                Dim cmdUpdate As New OdbcCommand(strSql, _DBAzienda1, _DBAzienda1Trans)
                                cmdUpdate.Parameters.AddWithValue("@Barcode", Barcode)
                                cmdUpdate.Parameters.AddWithValue("@Codice", ObjProdotto.Codice)
                                ' Exactly one row must change; anything else rolls back the whole
                                ' call.
                                If Not cmdUpdate.ExecuteNonQuery() = 1 Then Throw New Exception("er_UPDATE_associaprod_" & ObjProdotto.Codice & "_" & Barcode)
                                BarcodeAssociato = True
                                ' Exit For leaves only the field loop of the current value row.
                                Exit For
                            End If
                        Else
                            ' Example: with BARCODENUOVO1 filled, BARCODENUOVO2 blank and
                            ' IsMasterBox False, the barcode goes into BARCODENUOVO2. Hashtable
                            ' order is undefined, so when several fields are blank the chosen one
                            ' does not follow field numbering.
                            If Not KeyValue.Key.StartsWith("BARCODENUOVOMASTERBOX") AndAlso KeyValue.Key.StartsWith("BARCODENUOVO") AndAlso KeyValue.Value.trim = "" Then
                                Dim strSql As String = "UPDATE an_prod_pa SET " & KeyValue.Key & " = ? WHERE CODICE = ?"
                                Dim cmdUpdate As New OdbcCommand(strSql, _DBAzienda1, _DBAzienda1Trans)
                                cmdUpdate.Parameters.AddWithValue("@Barcode", Barcode)
                                cmdUpdate.Parameters.AddWithValue("@Codice", ObjProdotto.Codice)
                                If Not cmdUpdate.ExecuteNonQuery() = 1 Then Throw New Exception("er_UPDATE_associaprod_" & ObjProdotto.Codice & "_" & Barcode)
                                BarcodeAssociato = True
                                Exit For
                            End If
                        End If
                    Next
                Next
                ' No blank field of the wanted kind was found, so the barcode cannot be stored.
                If Not BarcodeAssociato Then
                    _codiceErrore = "er_no_barcode_disponibili"
                    Throw New Exception("er_no_barcode_disponibili")
                End If
            Else
                ' A blank or missing barcode is rejected before any write.
                _codiceErrore = "er_barcode_vuoto"
                Throw New Exception("er_Barcode_empty")
            End If
            ' Reaching here means a field was written and _codiceErrore is still empty, so the
            ' empty string is returned as success.
            _DBAzienda1Trans.Commit()
            _DBAzienda1.Close()
            _DBAzienda2.Close()
            Return _codiceErrore
        Catch ex As Exception
            ' A code set before the exception is returned as it is; only failures without one
            ' become er_generico.
            If _codiceErrore = "" Then _codiceErrore = "er_generico"
            Utility.LogRecord(ex, "WebService")
            If _DBAzienda1Trans IsNot Nothing Then _DBAzienda1Trans.Rollback()
            Return _codiceErrore
        Finally
            If _DBAzienda1.State <> ConnectionState.Closed Then _DBAzienda1.Close()
            If _DBAzienda2.State <> ConnectionState.Closed Then _DBAzienda2.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a fixed-width label into bracketed form: characters 0-10 hold the article, 11-16
    ''' the lot, 17-21 the quantity and 22-24 the serial. Example: ABC12345678L0000100012007 becomes
    ''' (240)ABC12345678(10)L00001(30)12(21)7, because Integer.Parse drops leading zeros. A
    ''' 13-character label returns Nothing. A label shorter than 25 characters, or one with a
    ''' non-numeric quantity or serial, is logged with the user and returns Nothing.
    ''' </summary>
    Private Function Lorrenix_ConvertLabel(Label As String, User As String) As String Implements IWarehouse.Lorrenix_ConvertLabel
        Try
            If Not Label.Length = 13 Then
                Dim LabelConvertita As String = ""
                Dim CodiceArticolo As String = Label.Substring(0, 11).Trim
                Dim Lotto As String = Label.Substring(11, 6).Trim
                Dim Quantita As String = Label.Substring(17, 5).Trim
                Dim Seriale As String = Label.Substring(22, 3).Trim
                LabelConvertita = "(240)" & CodiceArticolo
                LabelConvertita = LabelConvertita & "(10)" & Lotto
                LabelConvertita = LabelConvertita & "(30)" & Integer.Parse(Quantita)
                LabelConvertita = LabelConvertita & "(21)" & Integer.Parse(Seriale)
                Return LabelConvertita
            End If
            Return Nothing
        Catch ex As Exception
            Utility.LogRecord("WebService", "User: " & User & " Label: " & Label & Environment.NewLine & ex.Message, TelnoVan.TelnoVan.LogLevel.Error, User)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Metodi Servizi in Rest"

    ''' <summary>
    ''' A Nothing header makes the property access throw; this is logged and returns False.
    ''' </summary>
    Private Function CheckAuthentication(userpwd As AuthenticationHeaderValue) As Boolean
        Try
            Return CheckAuthentication(userpwd.Scheme, userpwd.Parameter)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits a raw header such as "Basic abc" at spaces into scheme and parameter. Without a space
    ''' both stay empty and the check fails; with two spaces after Basic the parameter is empty.
    ''' </summary>
    Private Function CheckAuthentication(userpwd As String) As Boolean
        Try
            Dim Scheme = ""
            Dim Parameter = ""
            If If(userpwd, "").Trim <> "" Then
                If userpwd.IndexOf(" ") <> -1 Then
                    Scheme = If(userpwd.Split(" "c)(0), "").Trim
                    Parameter = If(userpwd.Split(" "c)(1), "").Trim
                End If
            End If
            Return CheckAuthentication(Scheme, Parameter)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts only the scheme Basic, trimmed and case-sensitive, with a parameter equal to the
    ''' Base64 of the UTF-8 text Username:SharedSecret. Any mismatch is logged and returns False.
    ''' </summary>
    Private Function CheckAuthentication(scheme As String, userpwd As String) As Boolean
        Try
            If If(scheme, "").Trim <> "Basic" Then Throw New Exception("er_Scheme_" & scheme)
            Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Username & ":" & SharedSecret)
            Dim encodedcredential As String = Convert.ToBase64String(plainTextBytes)
            If If(userpwd, "").Trim <> If(encodedcredential, "").Trim Then Throw New Exception("er_Parameter")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives an outgoing HttpClient the same Basic credential that this service checks and forwards
    ''' the Company header of the incoming request. Outside a web operation context Current is
    ''' Nothing, so forwarding throws and is only logged; the Authorization header is already set by
    ''' then.
    ''' </summary>
    Private Sub AggiungiHeaderARichiesta(ByRef client As HttpClient, aggTimeout As Boolean)
        Try
            Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Username & ":" & SharedSecret)
            Dim encodedcredential As String = Convert.ToBase64String(plainTextBytes)
            client.DefaultRequestHeaders.Accept.Clear()
            'añadimos el usuario y password a la cabecera
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", encodedcredential)
            Dim oContext As WebOperationContext = WebOperationContext.Current
            client.DefaultRequestHeaders.Add("Company", oContext.IncomingRequest.Headers.Item("Company"))
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
        End Try
    End Sub

#End Region

End Class
