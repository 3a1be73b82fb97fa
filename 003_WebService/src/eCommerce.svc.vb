' Exposes web service operations over the company ERP database through ODBC: reading a customer's
' sales orders, reading one product or recently changed products, counting sales orders, and
' registering a new customer order. Each operation reads the Crypt1 and Crypt2 request headers and
' passes them to CheckAuthentication, which is skipped when IsDebug is set in every operation
' except SendClientOrder. It then opens a connection from Login.DBAziendaString and delegates
' lookups to the kernel helper modules. Any exception becomes a neutral return value: an empty
' list, Nothing, zero or a failed OperationResult. Before returning it, the code mails a notice
' (outside debug mode), writes a request log entry and records the exception. Finally blocks close
' any connection still open, so a throw between Open and Close does not leave connections behind.
Imports TelnoVanWS.eCommerce
Imports System.Data.Odbc
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniAreeMagazzino
Imports PWKernel.FunzioniParametriAggiuntivi
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniDistintePrezzi
Imports PWKernel.FunzioniValute
Imports PWKernel.FunzioniAliquoteIVA
Imports PWKernel.FunzioniRegoleSped
Imports PWKernel.FunzioniMessaggi
Imports PWKernel.FunzioniDDTAcquisto
Imports PWKernel.FunzioniOrdiniAcquisto
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniStatistiche
Imports Newtonsoft.Json
Imports ObnoNo
Imports ObnoNo.DBStorableProperty
Imports ObnoNo.Crypto
Imports PWKernel.FunzioniOrdiniProduzione
Imports TelnoVanWS.eCommerce.FunctionalModels
Partial Public Class eCommerce
    Implements IeCommerce

    ''' <summary>
    ''' Builds one OrderHeader per sales order of the client, with nominee, shipping address,
    ''' progress stage, carrier, tracking number and rows. Any missing registry record, address or
    ''' delivery-note header throws, and the whole call returns an empty list rather than a partial
    ''' one.
    ''' </summary>
    Public Function GetClientOrderList(ClientCode As Integer) As List(Of OrderHeader) Implements IeCommerce.GetClientOrderList
        Dim obConn As OdbcConnection = New OdbcConnection
        Try
            Dim context As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
            Dim crypt1 As String = context.IncomingRequest.Headers("Crypt1")
            Dim crypt2 As String = context.IncomingRequest.Headers("Crypt2")
            If IsDebug OrElse CheckAuthentication(crypt1, crypt2) Then
                obConn.ConnectionString = Login.DBAziendaString
                obConn.Open()
                If CStr(ClientCode).Trim = "" Then
                    Throw New Exception("er_CodCliente")
                End If

                ' Client codes are padded to nine digits and prefixed, so ClientCode 123 becomes
                ' "E000000123". Both this string and the raw number are passed to the order
                ' lookup.
                Dim strCliente As String = "E" & ClientCode.ToString.PadLeft(9, "0")

                Dim refo As OrderHeader = New OrderHeader
                Dim rerow As OrderRow = New OrderRow

                Dim Ordini As ArrayList = FunzioniOrdiniVendita.RecuperaOrdiniVenditaDaClienteOIndirizzo(obConn, strCliente, ClientCode)
                If Ordini Is Nothing Then
                    Throw New Exception("er_RecuperaTestateOrdiniVendita_" & ClientCode)
                Else
                    Dim tempClienteAnagrafica As AnagraficaElementi = New AnagraficaElementi
                    Dim tempIndirizzo As AnagraficaIndirizzo = New AnagraficaIndirizzo
                    ' Caches that live only for this call. DDTHash holds registry records keyed by
                    ' element code, ClientiHash holds carrier records, and IndidizziAlternativi
                    ' holds alternate addresses keyed by address code. Orders that share a holder,
                    ' address or carrier hit the database once.
                    Dim DDTHash As Hashtable = New Hashtable
                    Dim ClientiHash As Dictionary(Of String, AnagraficaElementi) = New Dictionary(Of String, AnagraficaElementi)
                    Dim IndidizziAlternativi As Hashtable = New Hashtable

                    Dim Righe As ArrayList = Nothing

                    ' Nation lookup keyed by the nation code as a string. An empty or missing
                    ' table aborts the call, even though it is only used to append a country
                    ' description.
                    Dim shipsTo As SortedList = FunzioniAnagrafiche.RecuperaHashNazioni(obConn)
                    If shipsTo Is Nothing OrElse Not shipsTo.Count > 0 Then
                        Throw New Exception("er_RecuperaHashNazioni")
                    End If

                    Dim TotalOrderList As List(Of OrderHeader) = New List(Of OrderHeader)

                    For Each tObj As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita In Ordini
                        refo = New OrderHeader
                        ' Orders whose Chiave is not positive are skipped and never appear in the
                        ' returned list.
                        If tObj.Chiave > 0 Then
                            Righe = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(obConn, tObj.Chiave)
                            If Righe Is Nothing Then
                                Throw New Exception("er_RecuperaRigheOrdineVendita_" & tObj.Chiave)
                            End If

                            ' The original holder's record is loaded with primary-address mode. A
                            ' blank Codice in the result is treated as not found and aborts the
                            ' call.
                            If Not DDTHash.ContainsKey(tObj.IntestatarioOriginale) Then
                                tempClienteAnagrafica = FunzioniElementi.PrelevaAnagraficaElementi(obConn, tObj.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Primario, False, False, False, False, False)
                                If tempClienteAnagrafica.Codice.Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & tObj.IntestatarioOriginale)
                                Else

                                    DDTHash.Add(tObj.IntestatarioOriginale, tempClienteAnagrafica)
                                End If
                            Else
                                tempClienteAnagrafica = DDTHash(tObj.IntestatarioOriginale)
                            End If

                            ' An alternate address is used only when the field is non-blank and
                            ' parses to a positive number. A value of "0" falls through to the
                            ' holder's own first address.
                            If Not tObj.IndirizzoAlternativo.Trim = "" AndAlso Integer.Parse(tObj.IndirizzoAlternativo) > 0 Then
                                If Not IndidizziAlternativi.ContainsKey(tObj.IndirizzoAlternativo) Then
                                    tempIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(obConn, tObj.IndirizzoAlternativo)
                                    If Not tempIndirizzo.Codice > 0 Then
                                        Throw New Exception("er_IndirizzoAlternativo")
                                    Else
                                        IndidizziAlternativi.Add(tObj.IndirizzoAlternativo, tempIndirizzo)
                                    End If
                                Else
                                    tempIndirizzo = IndidizziAlternativi(tObj.IndirizzoAlternativo)
                                End If

                                ' When the alternate address belongs to a different element, that
                                ' element becomes the nominee. Its record is loaded with
                                ' shipping-address mode and cached in the same DDTHash as the
                                ' holders.
                                If Not tempIndirizzo.Elemento = tObj.IntestatarioOriginale Then
                                    If Not DDTHash.ContainsKey(tempIndirizzo.Elemento) Then
                                        tempClienteAnagrafica = FunzioniElementi.PrelevaAnagraficaElementi(obConn, tempIndirizzo.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Indirizzoaspedizione, False, False, False, False, False)
                                        If tempClienteAnagrafica.Codice.Trim = "" Then
                                            Throw New Exception("er_ClienteAltSpedizione")
                                        Else
                                            DDTHash.Add(tempIndirizzo.Elemento, tempClienteAnagrafica)
                                        End If
                                    Else
                                        tempClienteAnagrafica = DDTHash(tempIndirizzo.Elemento)
                                    End If
                                End If
                            Else
                                ' Without an alternate address, the first address of the holder's
                                ' record is used. If the record has no addresses, an empty address
                                ' is used, which yields a nearly blank ShippAddr.
                                tempIndirizzo = New AnagraficaIndirizzo
                                If tempClienteAnagrafica.Indirizzi.Count > 0 Then
                                    tempIndirizzo = tempClienteAnagrafica.Indirizzi.Item(0)
                                End If
                            End If

                            refo.Key = tObj.Chiave
                            refo.State = tObj.Stato
                            refo.DocumentID = tObj.IDEsterno.Trim
                            refo.OrdNumber = tObj.NumeroOrdine.Trim
                            refo.OrdDate = tObj.DataOrdine
                            refo.Nominee = tempClienteAnagrafica.Codice.Trim
                            ' Fields are joined with one comma and spaces. Via "Roma", Civico "5",
                            ' CAP "20100", Localita "Milano" and Provincia "MI" give "Roma,5 20100
                            ' Milano MI", and the country description may be appended after that.
                            refo.ShippAddr = tempIndirizzo.Via & "," & tempIndirizzo.Civico & " " & tempIndirizzo.CAP & " " & tempIndirizzo.Localita & " " & tempIndirizzo.Provincia
                            ' A nation code of zero, or a code absent from shipsTo, leaves the
                            ' address without a country.
                            If tempIndirizzo.Nazione > 0 Then
                                If shipsTo.ContainsKey(CStr(tempIndirizzo.Nazione)) Then
                                    refo.ShippAddr &= " " & shipsTo(CStr(tempIndirizzo.Nazione)).Descrizione
                                End If

                            End If

                            ' Picks the most advanced completed stage: invoicing first, then
                            ' delivery note, then picking. Only a Completo value counts, so
                            ' partial invoicing still reports the lower stage, and with nothing
                            ' complete the order is Acquisito.
                            If tObj.AvanzamentoFatturazione = PWKernel.FunzioniOrdiniVendita.Avanzamento.Completo Then
                                refo.ShippProgress = ShippingProgress.Fatturato
                            Else
                                If tObj.AvanzamentoBolletazione = PWKernel.FunzioniOrdiniVendita.Avanzamento.Completo Then
                                    refo.ShippProgress = ShippingProgress.Bolletato
                                Else
                                    If tObj.AvanzamentoAllestimento = PWKernel.FunzioniOrdiniVendita.Avanzamento.Completo Then
                                        refo.ShippProgress = ShippingProgress.Allestito
                                    Else
                                        refo.ShippProgress = ShippingProgress.Acquisito
                                    End If
                                End If
                            End If

                            ' Delivery-note rows linked to the order. Only the header of the first
                            ' returned row supplies carrier and tracking, so an order shipped on
                            ' several notes reports just that one.
                            Dim ZERA As ArrayList = FunzioniDDTVendita.RecuperaRigheDDTVenditaDaChiaveOrdine(obConn, Nothing, tObj.Chiave)
                            If ZERA Is Nothing Then
                                Throw New Exception("er_RecuperaRigheDDTVenditaDaChiaveOrdine_" & tObj.Chiave)
                            Else
                                If ZERA.Count > 0 Then
                                    Dim zera1 As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(obConn, ZERA(0).ChiaveDDT)
                                    If Not zera1.Chiave > 0 Then
                                        Throw New Exception("er_RecuperaTestataDDTVendita_" & ZERA(0).Chiave)
                                    End If

                                    ' The carrier comes from Vettore, falling back to Vettore2,
                                    ' and is blank when both are blank. Carrier records are cached
                                    ' in ClientiHash across orders.
                                    If Not zera1.Vettore.Trim = "" Then
                                        If Not ClientiHash.ContainsKey(zera1.Vettore) Then

                                            Dim tempvettore As AnagraficaElementi = (FunzioniElementi.PrelevaAnagraficaElementi(obConn, zera1.Vettore, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Primario, False, False, False, False, False))
                                            If tempvettore.Codice.Trim = "" Then
                                                Throw New Exception("er_PrelevaAnagraficaElementi_" & zera1.Vettore)
                                            Else
                                                ClientiHash.Add(zera1.Vettore, tempvettore)
                                            End If
                                        End If

                                        ' The carrier is reported by company name, not by code.
                                        refo.Carrier = ClientiHash(zera1.Vettore).RagioneSociale

                                    Else
                                        If Not zera1.Vettore2.Trim = "" Then
                                            If Not ClientiHash.ContainsKey(zera1.Vettore2) Then
                                                Dim tempvettore As AnagraficaElementi = (FunzioniElementi.PrelevaAnagraficaElementi(obConn, zera1.Vettore2, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Primario, False, False, False, False, False))
                                                If tempvettore.Codice.Trim = "" Then
                                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & zera1.Vettore2)
                                                Else
                                                    ClientiHash.Add(zera1.Vettore2, tempvettore)
                                                End If
                                            End If
                                            refo.Carrier = ClientiHash(zera1.Vettore2).RagioneSociale

                                        Else
                                            refo.Carrier = ""
                                        End If

                                    End If

                                    ' The tracking number is the TRACKNUM additional parameter
                                    ' stored against the delivery-note header key. Appending ""
                                    ' turns a Nothing result into an empty string before Trim.
                                    refo.TrackingNumber = (FunzioniParametriAggiuntivi.recuperaValoreParametro(obConn, "dt_ddtven_head_pa", 0, zera1.Chiave, "TRACKNUM", 1) & "").trim
                                Else
                                    ' Orders without any delivery-note rows report blank tracking
                                    ' and carrier.
                                    refo.TrackingNumber = ""
                                    refo.Carrier = ""

                                End If
                            End If
                            ' Rows whose Chiave is not positive are dropped. Codes and
                            ' descriptions are trimmed, while quantity, price and the nine
                            ' discounts are copied unchanged.
                            refo.Rows = New List(Of OrderRow)
                            For Each tObj2 As PWKernel.FunzioniOrdiniVendita.RigaOrdine In Righe
                                If tObj2.Chiave > 0 Then
                                    rerow = New OrderRow
                                    rerow.Key = tObj2.Chiave
                                    rerow.ProdCode = tObj2.Prodotto.Trim
                                    rerow.ProdDesc = tObj2.DescrizioneProdotto.Trim
                                    rerow.FreeSample = tObj2.Omaggio
                                    rerow.Quantity = tObj2.Quantita
                                    rerow.Price = tObj2.Prezzo
                                    rerow.Disc1 = tObj2.Sconto1
                                    rerow.Disc2 = tObj2.Sconto2
                                    rerow.Disc3 = tObj2.Sconto3
                                    rerow.Disc4 = tObj2.Sconto4
                                    rerow.Disc5 = tObj2.Sconto5
                                    rerow.Disc6 = tObj2.Sconto6
                                    rerow.Disc7 = tObj2.Sconto7
                                    rerow.Disc8 = tObj2.Sconto8
                                    rerow.Disc9 = tObj2.Sconto9
                                    refo.Rows.Add(rerow)
                                End If


                            Next
                            ' The header is added only after all of its rows are built, so a throw
                            ' inside the row loop leaves no half-filled order in the list.
                            TotalOrderList.Add(refo)
                        End If
                    Next
                    obConn.Close()

                    Return TotalOrderList
                End If
            Else
                Throw New Exception("er_GetClientOrderList_CheckAuthentication")
            End If

        Catch ex As Exception
            ' The mail goes out only outside debug mode, while logging always happens. The empty
            ' list returned here looks the same to a caller as a client with no orders.
            If Not IsDebug Then Utility.SendMail("notify@shop.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            LogRequest(ClientCode, "GetClientOrderList", ex.Message)
            Utility.LogRecord(ex, "WebService")
            Return New List(Of OrderHeader)

        Finally
            If obConn.State <> ConnectionState.Closed Then
                obConn.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Looks up a single product by its EAN13 barcode and converts it with
    ''' RiempiStrutturaERPProduct, the same conversion GetLastUpdatedProducts uses.
    ''' </summary>
    Public Function GetProduct(EAN13 As String) As ERPProduct Implements IeCommerce.GetProduct
        Dim obConn As OdbcConnection = New OdbcConnection
        Try
            Dim context As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
            Dim crypt1 As String = context.IncomingRequest.Headers("Crypt1")
            Dim crypt2 As String = context.IncomingRequest.Headers("Crypt2")
            If IsDebug OrElse CheckAuthentication(crypt1, crypt2) Then
                obConn.ConnectionString = Login.DBAziendaString
                obConn.Open()

                Dim RS As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.RecuperaProdottoDaEan13(obConn, EAN13)
                ' Appending "" guards against a Nothing code. A blank code means no product
                ' matched the barcode, and that is reported as an error.
                If (RS.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaProdottoDaEan13_" & EAN13)
                End If

                Dim Prodotto As ERPProduct = RiempiStrutturaERPProduct(obConn, RS, True)

                obConn.Close()
                Return Prodotto
            Else
                Throw New Exception("er_GetProduct_CheckAuthentication")
            End If


        Catch ex As Exception
            If Not IsDebug Then Utility.SendMail("notify@shop.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            LogRequest(EAN13, "GetProduct", ex.Message)
            Utility.LogRecord(ex, "WebService")
            ' Every failure path, including a barcode that is not found or failed authentication,
            ' returns Nothing.
            Return Nothing
        Finally
            If obConn.State <> ConnectionState.Closed Then obConn.Close()

        End Try
    End Function

    ''' <summary>
    ''' Returns the products updated since a given day, each converted through
    ''' RiempiStrutturaERPProduct.
    ''' </summary>
    Public Function GetLastUpdatedProducts(since As String) As List(Of ERPProduct) Implements IeCommerce.GetLastUpdatedProducts
        Dim obConn As OdbcConnection = New OdbcConnection
        Try
            Dim context As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
            Dim crypt1 As String = context.IncomingRequest.Headers("Crypt1")
            Dim crypt2 As String = context.IncomingRequest.Headers("Crypt2")
            If IsDebug OrElse CheckAuthentication(crypt1, crypt2) Then
                obConn.ConnectionString = Login.DBAziendaString
                obConn.Open()

                Dim totalList As List(Of ERPProduct) = New List(Of ERPProduct)

                ' The default is yesterday at midnight. The since value replaces it only when it
                ' exactly matches yyyy-MM-dd, so a value with slashes or a time part silently
                ' falls back to the default instead of failing.
                Dim sinceD As DateTime = Date.Today.AddDays(-1)
                If since IsNot Nothing AndAlso Not String.IsNullOrEmpty(since.Trim) AndAlso Date.TryParseExact(since, "yyyy-MM-dd", Nothing, Nothing, Nothing) Then
                    ' Parsing is repeated with the same format because TryParseExact above
                    ' discards its result. Both calls therefore accept exactly the same strings.
                    sinceD = DateTime.ParseExact(since, "yyyy-MM-dd", Nothing, System.Globalization.DateTimeStyles.None)
                End If

                ' The remaining filter arguments are fixed here, so every caller gets the same
                ' selection apart from the date.
                Dim products As ArrayList = FunzioniProdotti.RecuperaUltimiProdottiAggiornati(obConn, sinceD, False, False, "", True, "")

                ' Each product is expanded one by one on the open connection, so the cost of the
                ' call grows with the number of updated products.
                For Each tObj As PWKernel.FunzioniProdotti.Prodotto In products
                    totalList.Add(RiempiStrutturaERPProduct(obConn, tObj, True))
                Next

                obConn.Close()
                Return totalList
            Else
                Throw New Exception("er_GetLastUpdatedProducts_CheckAuthentication")
            End If


        Catch ex As Exception
            If Not IsDebug Then Utility.SendMail("notify@shop.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            LogRequest("", "GetLastUpdatedProducts", ex.Message)
            Utility.LogRecord(ex, "WebService")
            ' A failure while converting any one product discards the whole list and returns it
            ' empty.
            Return New List(Of ERPProduct)
        Finally
            If obConn.State <> ConnectionState.Closed Then
                obConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts sales order headers for the current company, optionally limited by a date range and
    ''' by order type.
    ''' </summary>
    Public Function GetNumberOfOrders(DateFrom As Integer, DateTo As Integer, OrderType As OrderType) As Integer Implements IeCommerce.GetNumberOfOrders
        Dim obConn As OdbcConnection = New OdbcConnection
        Dim Query As String = ""
        Try
            Dim context As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
            Dim crypt1 As String = context.IncomingRequest.Headers("Crypt1")
            Dim crypt2 As String = context.IncomingRequest.Headers("Crypt2")
            If IsDebug OrElse CheckAuthentication(crypt1, crypt2) Then
                obConn.ConnectionString = Login.DBAziendaString
                obConn.Open()
                ' A row matches the company when DITTA is null, blank, or equal to Login.Azienda.
                ' The value is bound to the positional ? placeholder; ODBC ignores the parameter's
                ' name and binds by order.
                Query = "SELECT COUNT(*) FROM dt_ordven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
                ' Each bound is added only when Utility.IsDate accepts its text form, so an
                ' unaccepted DateFrom or DateTo simply removes that side of the range. The values
                ' are Integers, so only digits and a sign reach the SQL text.
                If Utility.IsDate(CStr(DateFrom)) Then
                    Query &= " AND DATAORDINE >=" & DateFrom
                End If
                If Utility.IsDate(CStr(DateTo)) Then
                    Query &= " AND DATAORDINE <=" & DateTo
                End If
                ' Aziende limits the count to the EV, EN, ER and EP causals. Riparazione, Taratura
                ' and the raw values 6, 7 and 8 limit it to RI1 and RP1, and any other type adds
                ' no causal filter at all.
                Select Case OrderType
                    Case TelnoVanWS.eCommerce.OrderType.Aziende
                        Query &= " AND CAUSALE IN ('EV','EN','ER','EP')"
                    Case TelnoVanWS.eCommerce.OrderType.Riparazione, TelnoVanWS.eCommerce.OrderType.Taratura, 6, 7, 8
                        Query &= " AND CAUSALE IN ('RI1','RP1')"
                End Select

                ' Orders from one fixed origin are always excluded from the count, whatever the
                ' order type.
                Query &= " AND ORIGINE <> 'PEGASOWEB'"
                Dim cmd As OdbcCommand = New OdbcCommand(Query, obConn)
                cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' ExecuteScalar returns the COUNT(*) value, which is converted to Integer.
                Dim result As Integer = CInt(cmd.ExecuteScalar)
                obConn.Close()
                Return result
            Else
                Throw New Exception("er_GetNumberOfOrders_CheckAuthentication")
            End If


        Catch ex As Exception
            If Not IsDebug Then Utility.SendMail("notify@shop.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            ' The assembled SQL goes into the log so the exact filters applied can be checked.
            ' Zero is then returned, which looks the same as having no matching orders.
            LogRequest("", "GetNumberOfOrders", ex.Message & System.Environment.NewLine & "SQL: " & Query)
            Utility.LogRecord(ex, "WebService")
            Return 0
        Finally
            If obConn.State <> ConnectionState.Closed Then
                obConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Registers an order through SendClientOrder_OBJ. Work on obConn runs inside a transaction,
    ''' while obConn2 is passed along outside it. Unlike the read operations, authentication is
    ''' always checked here, even in debug mode.
    ''' </summary>
    Public Function SendClientOrder(ClientOrder As OrderHeaderInsert) As OperationResult Implements IeCommerce.SendClientOrder
        Dim obConn As OdbcConnection = New OdbcConnection
        Dim obConn2 As OdbcConnection = New OdbcConnection
        Dim obTrans As OdbcTransaction = Nothing
        Dim ErrorString As String = ""
        Try
            Dim context As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
            Dim crypt1 As String = context.IncomingRequest.Headers("Crypt1")
            Dim crypt2 As String = context.IncomingRequest.Headers("Crypt2")

            If CheckAuthentication(crypt1, crypt2) Then

                obConn.ConnectionString = Login.DBAziendaString
                obConn.Open()

                obConn2.ConnectionString = Login.DBAziendaString
                obConn2.Open()
                ' The transaction begins only after both connections are open, so a failure while
                ' opening leaves obTrans as Nothing and the handler skips the rollback.
                obTrans = obConn.BeginTransaction()

                ' Commit follows whenever SendClientOrder_OBJ returns without throwing. That
                ' happens even if the returned Result reports failure, and that Result is passed
                ' back to the caller unchanged.
                Dim Result As OperationResult = SendClientOrder_OBJ(obConn, obTrans, obConn2, ClientOrder)

                obTrans.Commit()

                obConn.Close()
                obConn2.Close()

                Return Result
            Else
                ' ErrorString is set only for authentication failures. Any other exception returns
                ' an ErrorList holding one empty string.
                ErrorString = "Authentication Error"
                Throw New Exception("er_SendClientOrder_CheckAuthentication")
            End If

        Catch ex As Exception
            ' Rollback undoes only the work on obConn. Anything written through obConn2 is not
            ' part of the transaction and stays.
            If obTrans IsNot Nothing Then obTrans.Rollback()
            If Not IsDebug Then
                Utility.SendMail("notify@shop.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
                ' A second notice goes to the order mailbox and names the order number, so the
                ' failed order can be followed up.
                Utility.SendMail("notify@shop.example", "orders@shop.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, "Errore durante la registrazione dell'ordine numero " & ClientOrder.OrdNumber, True, "Errore WebService: - SendClientOrder", Nothing, False, False)
            End If
            ' The whole incoming order is logged as JSON, so the request can be inspected or
            ' resent.
            LogRequest(Json_WriteFromObject(ClientOrder), "SendClientOrder", ex.Message)
            Utility.LogRecord(ex, "WebService")
            Dim opResult As OperationResult = New OperationResult
            opResult.Result = False
            opResult.ErrorList = New List(Of String) From {ErrorString}
            Return opResult

        Finally
            ' Both connections are closed independently, since either one may still be open
            ' depending on where the failure happened.
            If obConn.State <> ConnectionState.Closed Then
                obConn.Close()
            End If


            If obConn2.State <> ConnectionState.Closed Then
                obConn2.Close()

            End If
        End Try
    End Function

End Class
