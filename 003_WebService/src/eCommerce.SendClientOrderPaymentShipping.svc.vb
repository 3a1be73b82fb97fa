' Receives e-commerce client orders, payment notifications and shipping details as web service
' calls and records them in the company database over ODBC. Each public entry point authenticates
' from request headers, opens its connections, and hands the payload to a private worker, which
' validates it and queues it with InserisciRichiestaOrdineWS. Any exception becomes a failed
' OperationResult, or False, after the error is mailed and logged. The order and payment workers
' collect most validation messages in a list and throw once, so several problems can be reported
' together. The client-order worker uses a transaction opened and committed by its caller, while
' the payment worker begins and commits its own.
Imports TelnoVanWS.eCommerce
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports TelnoVan.Extensions
Imports System.Web
Imports PWReport
Imports GestioneOrdiniProduzione.Classi
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class eCommerce : Implements IeCommerce

#Region "Param"

    Private FunzioniModalitaPagamento As FunzioniModalitaPagamento

    ''' <summary>
    ''' Maps a holder code, read from a registered order header's IntestatarioOriginale, to its
    ''' OrderType, so a payment notification on a registered order can pick a payment code; a code
    ''' not in the map leaves the type at its default.
    ''' </summary>
    Private reverseHashClieDef As Dictionary(Of String, OrderType)

#End Region

#Region "Implements"

    ''' <summary>
    ''' Entry point for a JSON-encoded client order. The steps run in a fixed order: authenticate
    ''' from the Crypt1 and Crypt2 headers, open a write connection with a transaction and a
    ''' separate read connection, deserialize, call SendClientOrder_OBJ, then commit. The worker's
    ''' result is returned as is, and the commit runs whenever that call returns, whether its Result
    ''' is True or False.
    ''' </summary>
    Public Function SendClientOrder_STR(SerializedClientOrder As String) As TelnoVanWS.eCommerce.OperationResult Implements IeCommerce.SendClientOrder_STR
        Dim DBDataConnection As New OdbcConnection
        Dim DBDataReadConnection As New OdbcConnection
        ' Declared outside the Try so the Catch can reach it; it stays Nothing when the failure
        ' comes before BeginTransaction, which is why the rollback tests for it.
        Dim DBDataTran As OdbcTransaction = Nothing
        ' Only the authentication and format failures set this; any other exception leaves it
        ' empty, so the returned ErrorList then holds a single empty string.
        Dim sErrore As String = ""

        Try
            Dim ctx As WebOperationContext = WebOperationContext.Current
            Dim CryptData1 As String = ctx.IncomingRequest.Headers.Item("Crypt1")
            Dim CryptData2 As String = ctx.IncomingRequest.Headers.Item("Crypt2")

            ' Authentication runs before any connection is opened, so a rejected call does no
            ' database work; unlike the payment endpoints, this check also runs when IsDebug is
            ' set.
            If Not CheckAuthentication(CryptData1, CryptData2) Then
                sErrore = "Authentication Error"
                Throw New Exception("er_SendClientOrder_STR_CheckAuthentication")
            End If

            DBDataConnection.ConnectionString = Login.DBAziendaString
            DBDataConnection.Open()

            ' A second connection to the same database, outside the transaction, is given to
            ' lookups that only read.
            DBDataReadConnection.ConnectionString = Login.DBAziendaString
            DBDataReadConnection.Open()

            ' Only the write connection joins the transaction, so the Rollback in the Catch undoes
            ' only what was written through DBDataConnection.
            DBDataTran = DBDataConnection.BeginTransaction

            Dim ClientOrder As New OrderHeaderInsert
            ' Json_ReadToObject fills ClientOrder in place and reports success as a Boolean; the
            ' raw text goes into the exception message so it reaches the support mail and the log.
            If Not Json_ReadToObject(SerializedClientOrder, ClientOrder) Then
                sErrore = "Incorrect data format"
                Throw New Exception("er_ReadToObject_JSON " & SerializedClientOrder)
            End If

            Dim Result = SendClientOrder_OBJ(DBDataConnection, DBDataTran, DBDataReadConnection, ClientOrder)

            ' The commit must come before the close; closing first would end the connection with
            ' the transaction still open.
            DBDataTran.Commit()

            DBDataConnection.Close()
            DBDataReadConnection.Close()

            Return Result

        Catch ex As Exception

            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()

            ' Two mails are sent: the technical message to support, and the HTML-encoded request
            ' text to the order staff.
            If Not IsDebug Then Utility.SendMail("notify@customer.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, HttpUtility.HtmlEncode(ex.Message), True, "Errore WebService ECommerce")
            If Not IsDebug Then Utility.SendMail("notify@customer.example", "orders@customer.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, "Errore durante la registrazione della richiesta " & HttpUtility.HtmlEncode(SerializedClientOrder), True, "Errore WebService: - SendClientOrder_STR")

            ' LogRequest keeps the raw request with the operation name and error text, and
            ' Utility.LogRecord then records the exception itself.
            LogRequest(SerializedClientOrder, "SendClientOrder_STR", ex.Message)

            Utility.LogRecord(ex, "WebService")
            Return New TelnoVanWS.eCommerce.OperationResult() With {
                .Result = False,
                .ErrorList = New List(Of String)() From {
                    sErrore
                }
            }
        Finally
            ' Closes whatever is still open on every exit, including the return from the Catch; on
            ' the success path both connections are already closed, so these tests do nothing.
            If Not DBDataConnection.State = ConnectionState.Closed Then DBDataConnection.Close()
            If Not DBDataReadConnection.State = ConnectionState.Closed Then DBDataReadConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Validates a deserialized client order and, when it passes and the order is new, queues it on
    ''' the caller's transaction. It never throws: on failure it returns Result False with the
    ''' gathered messages, or with "Error on data validation" when a check threw before adding one.
    ''' An unknown client, payment term, customer record or billing record throws at once; the other
    ''' checks accumulate and are raised together after the rows.
    ''' </summary>
    Private Function SendClientOrder_OBJ(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ClientOrder As OrderHeaderInsert) As TelnoVanWS.eCommerce.OperationResult
        Dim ErrorList As New List(Of String)

        Try
            Dim Referente As String = ""
            Dim Telefono As String = ""
            Dim ClienteRadice As String

            ' The order is serialized again, so the stored request is the output of
            ' Json_WriteFromObject for the parsed object, not the text the client sent.
            Dim SerializedClientOrder As String = Json_WriteFromObject(ClientOrder)

            If Trim(SerializedClientOrder) = "" Then ErrorList.Add("Could not parse request")

            ' Only these six catalogue types are accepted, and each has its own default payment
            ' code in the Select Case below.
            Dim ValidOrderTypes As New List(Of OrderType) From {
                OrderType.CATALOGO_CICLISMO,
                OrderType.CATALOGO_MOUNTAINBIKE,
                OrderType.CATALOGO_MOUNTAINBIKE_2,
                OrderType.CATALOGO_MOUNTAINBIKE_3,
                OrderType.CATALOGO_MOUNTAINBIKE_4,
                OrderType.CATALOGO_MOUNTAINBIKE_5
            }

            If Not ValidOrderTypes.Contains(ClientOrder.OrdType) Then ErrorList.Add("Order Type not valid")
            ' The limit applies after trimming, so "  ABC123  " passes with a length of 6.
            If Trim(ClientOrder.OrdNumber).Length > 10 Then ErrorList.Add("Order Number too long")
            If Not Utility.IsDate(ClientOrder.OrdDate) Then ErrorList.Add("Order Date not valid")

            Dim msgResult As String = ""
            ' CheckClient resolves the client code from the order type and nominee. An empty code
            ' stops processing at once, while a non-empty msgResult is only collected. Referente
            ' and Telefono start empty here and are later stored with the request.
            Dim ClieDef As String = CheckClient(DBData, DBDataTran, DBDataRead, ClientOrder.OrdType, ClientOrder.Nominee, Referente, Telefono, msgResult)
            If Trim(ClieDef) = "" Then Throw New Exception("er_CheckClient_" & ClientOrder.Nominee.Code)
            If Trim(msgResult) <> "" Then ErrorList.Add(msgResult)

            Dim drModPag As String = ""

            ' Default payment code for each order type; for example, CATALOGO_MOUNTAINBIKE_3 gives
            ' "CCMP3". Every type in ValidOrderTypes has a case here, so only a rejected type
            ' leaves drModPag empty.
            Select Case ClientOrder.OrdType
                Case OrderType.CATALOGO_CICLISMO
                    drModPag = "CC"
                Case OrderType.CATALOGO_MOUNTAINBIKE
                    drModPag = "CCMP"
                Case OrderType.CATALOGO_MOUNTAINBIKE_2
                    drModPag = "CCMP2"
                Case OrderType.CATALOGO_MOUNTAINBIKE_3
                    drModPag = "CCMP3"
                Case OrderType.CATALOGO_MOUNTAINBIKE_4
                    drModPag = "CCMP4"
                Case OrderType.CATALOGO_MOUNTAINBIKE_5
                    drModPag = "CCMP5"
            End Select

            ' A code derived from the payment type wins, and the default for the order type is
            ' used only when RecuperaModPagDaTipo returns blank. For example, a CATALOGO_CICLISMO
            ' order whose payment type yields "" is looked up as "CC".
            Dim DrModPagCanale As String = RecuperaModPagDaTipo(ClientOrder.PaymentType, ClientOrder.OrdType)
            If Trim(DrModPagCanale) = "" Then
                DrModPagCanale = drModPag
            End If

            Dim ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBDataRead, Trim(DrModPagCanale))

            ' A blank Codice means the payment code is unknown; this stops validation at once
            ' instead of being gathered with the other errors.
            If Trim(ModalitaPagamento.Codice) = "" Then
                ErrorList.Add("Payment Term not found")
                Throw New Exception("er_RecuperaModalitaPagamento_" & Trim(DrModPagCanale))
            End If

            ' Loads the client's record with its default address, on the write connection and
            ' transaction.
            Dim DrEle As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, ClieDef, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperoIndirizzoPredefinito, False, True, False, False)
            If Trim(DrEle.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ClieDef)

            Dim DrEleFatt As AnagraficaElementi = DrEle

            ' When the client bills to another account, the billing record is loaded separately;
            ' otherwise DrEleFatt is the same object as DrEle.
            If DrEle.Codice <> DrEle.ClienteFatturazione Then

                DrEleFatt = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, DrEle.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperoIndirizzoPredefinito, False, False, False, False)

                If Trim(DrEleFatt.Codice) = "" Then Throw New Exception("er_Clientefatt_" & DrEle.ClienteFatturazione)

            End If

            ClienteRadice = FunzioniElementi.RecuperaMegaConsorzio(DBData, DBDataTran, DrEleFatt)

            ' Only a Nothing result is treated as failure; an empty string passes.
            If ClienteRadice Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & DrEleFatt.Codice)

            ' The duplicate check uses the order number, date and resolved client. Only NonEsiste
            ' goes on to the row checks and insertion; InCoda and Registrato both reject the
            ' order.
            Dim EsistenzaOrdine As EsistenzaOrdine = CheckEsistenzaOrdine(DBData, DBDataTran, ClientOrder.OrdNumber, ClientOrder.OrdDate, ClieDef)

            If EsistenzaOrdine = EsistenzaOrdine.NonEsiste Then

                Dim Prod As Prodotto = Nothing
                Dim VoceDiSpesa As VoceDiSpesa = Nothing

                If ClientOrder.Rows.Count > 0 Then

                    For Each r As OrderRow In ClientOrder.Rows
                        ' Each row starts as a spare part. It becomes a cost item only when its
                        ' quantity is exactly zero and its trimmed, upper-cased code is TR01, SC01
                        ' or SC02. For example, " sc01 " with quantity 0 is a cost item, while
                        ' "SC01" with quantity 1 is checked as a product.
                        Dim TipoRigaListino As TipoRigaCicloAttivo = TipoRigaCicloAttivo.RICAMBI

                        If r.Quantity = 0 Then
                            If (Trim(r.ProdCode).ToUpper = "TR01") Then
                                TipoRigaListino = TipoRigaCicloAttivo.VOCE_DI_SPESA
                            End If
                            If (Trim(r.ProdCode).ToUpper = "SC01") Then
                                TipoRigaListino = TipoRigaCicloAttivo.VOCE_DI_SPESA
                            End If
                            If (Trim(r.ProdCode).ToUpper = "SC02") Then
                                TipoRigaListino = TipoRigaCicloAttivo.VOCE_DI_SPESA
                            End If
                        End If

                        Select Case TipoRigaListino
                            Case TipoRigaCicloAttivo.RICAMBI
                                ' Spare-part rows need a positive quantity. A zero-quantity row
                                ' with any other code fails here, and the product lookup still
                                ' runs, so both messages can appear for one row.
                                If Not r.Quantity > 0 Then ErrorList.Add("Row " & r.Key & " - Quantity equal or less than zero")
                                ' The lookup uses the code exactly as sent, while the message
                                ' shows it trimmed and upper-cased.
                                Prod = FunzioniProdotti.PrelevaProdotto(DBDataRead, r.ProdCode)
                                If Trim(Prod.Codice) = "" Then ErrorList.Add("Row " & r.Key & " - Product not found: " & Trim(r.ProdCode).ToUpper)

                            Case TipoRigaCicloAttivo.VOCE_DI_SPESA
                                ' Cost items are looked up by the trimmed code, without
                                ' upper-casing.
                                VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBDataRead, Trim(r.ProdCode))
                                If Trim(VoceDiSpesa.Codice) = "" Then ErrorList.Add("Row " & r.Key & " - Cost Item not found: " & Trim(r.ProdCode).ToUpper)

                        End Select

                    Next

                Else
                    ' An order with no rows is collected instead of thrown, so the header messages
                    ' still reach the caller with it.
                    ErrorList.Add("Order " & ClientOrder.OrdNumber & " with no rows")
                End If

                ' Every collected message, including the header checks made before the client
                ' lookup, leads to a single throw here; nothing is queued unless the list is
                ' empty.
                If ErrorList IsNot Nothing AndAlso ErrorList.Count > 0 Then Throw New Exception("er_ControlloOrdini_" & String.Join(",", ErrorList))

                ' Stores the request with its payment code, client, contact fields and serialized
                ' JSON; a False return is turned into an exception so it is reported through the
                ' Catch.
                If Not InserisciRichiestaOrdineWS(DBData, DBDataTran, "SendClientOrder", ClientOrder.OrdNumber, ClientOrder.OrdDate, ModalitaPagamento.Codice, DrEle.Codice, Referente, Telefono, SerializedClientOrder) Then
                    Throw New Exception("er_InserisciRichiestaOrdineWS_SendClientOrder_" & ClientOrder.OrdNumber)
                End If

            Else

                ' The matching message is added before the throw, so the caller can tell a queued
                ' duplicate from an order that is already registered.
                Select Case EsistenzaOrdine
                    Case EsistenzaOrdine.InCoda
                        ErrorList.Add("Order in processing queue")
                    Case EsistenzaOrdine.Registrato
                        ErrorList.Add("Order already registered")
                End Select

                Throw New Exception("er_CheckEsistenzaOrdine_" & ClientOrder.OrdNumber & "_" & ClientOrder.OrdDate & "_" & ClieDef)

            End If

            Return New TelnoVanWS.eCommerce.OperationResult() With
                {
                    .Result = True,
                    .ErrorList = Nothing
                }

        Catch ex As Exception

            ' The support mail gives the exception message followed by each collected message,
            ' separated by <br>.
            If Not IsDebug Then Utility.SendMail("notify@customer.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message & "<br>" & String.Join("<br>", ErrorList), True, "Errore WebService ECommerce")

            Utility.LogRecord(ex, "WebService")

            ' When a check threw before adding anything, the caller gets the generic message
            ' instead of an empty list.
            Return New TelnoVanWS.eCommerce.OperationResult() With
                {
                    .Result = False,
                    .ErrorList = If(ErrorList Is Nothing OrElse ErrorList.Count = 0, New List(Of String) From {"Error on data validation"}, ErrorList)
                }
        End Try

    End Function

    ''' <summary>
    ''' Entry point for a payment notification sent as an object. Authentication is skipped when
    ''' IsDebug is set. SendPaymentNotify_OBJ opens and commits its own transaction, so this method
    ''' manages only the two connections.
    ''' </summary>
    Public Function SendPaymentNotify(Notify As PaymentNotify) As TelnoVanWS.eCommerce.OperationResult Implements IeCommerce.SendPaymentNotify
        Dim DBDataConnection As New OdbcConnection
        Dim DBDataReadConnection As New OdbcConnection
        Dim sErrore As String = ""

        Try

            Dim ctx As WebOperationContext = WebOperationContext.Current
            Dim CryptData1 As String = ctx.IncomingRequest.Headers.Item("Crypt1")
            Dim CryptData2 As String = ctx.IncomingRequest.Headers.Item("Crypt2")

            If Not IsDebug Then
                If Not CheckAuthentication(CryptData1, CryptData2) Then
                    sErrore = "Authentication Error"
                    Throw New Exception("er_SendPaymentNotify_CheckAuthentication")
                End If
            End If

            DBDataConnection.ConnectionString = Login.DBAziendaString
            DBDataConnection.Open()

            DBDataReadConnection.ConnectionString = Login.DBAziendaString
            DBDataReadConnection.Open()

            Dim Result = SendPaymentNotify_OBJ(DBDataConnection, DBDataReadConnection, Notify)

            DBDataReadConnection.Close()
            DBDataConnection.Close()

            Return Result

        Catch ex As Exception

            If Not IsDebug Then Utility.SendMail("notify@customer.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            ' The mail to the order staff gives only the order number, not the full notification.
            If Not IsDebug Then Utility.SendMail("notify@customer.example", "orders@customer.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, "Errore durante la gestione della notifica di pagamento per l'ordine " & Notify.OrderNumber, True, "Errore WebService: - SendPaymentNotify")

            ' Notify is serialized again for the request log, because this path receives no raw
            ' text.
            LogRequest(Json_WriteFromObject(Notify), "SendPaymentNotify", ex.Message)

            Utility.LogRecord(ex, "WebService")
            Return New TelnoVanWS.eCommerce.OperationResult() With {
                .Result = False,
                .ErrorList = New List(Of String)() From {
                    sErrore
                }
            }
        Finally
            If Not DBDataReadConnection.State = ConnectionState.Closed Then DBDataReadConnection.Close()
            If Not DBDataConnection.State = ConnectionState.Closed Then DBDataConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as SendPaymentNotify, but receives the notification as JSON text,
    ''' which is deserialized after the connections are opened; a parse failure returns "Incorrect
    ''' data format".
    ''' </summary>
    Public Function SendPaymentNotify_STR(SerializedNotify As String) As TelnoVanWS.eCommerce.OperationResult Implements IeCommerce.SendPaymentNotify_STR
        Dim DBDataConnection As New OdbcConnection
        Dim DBDataReadConnection As New OdbcConnection
        Dim sErrore As String = ""

        Try

            Dim ctx As WebOperationContext = WebOperationContext.Current
            Dim CryptData1 As String = ctx.IncomingRequest.Headers.Item("Crypt1")
            Dim CryptData2 As String = ctx.IncomingRequest.Headers.Item("Crypt2")

            If Not IsDebug Then
                If Not CheckAuthentication(CryptData1, CryptData2) Then
                    sErrore = "Authentication Error"
                    Throw New Exception("er_SendPaymentNotify_CheckAuthentication")
                End If
            End If

            DBDataConnection.ConnectionString = Login.DBAziendaString
            DBDataConnection.Open()

            DBDataReadConnection.ConnectionString = Login.DBAziendaString
            DBDataReadConnection.Open()

            Dim Notify As New PaymentNotify
            If Not Json_ReadToObject(SerializedNotify, Notify) Then
                sErrore = "Incorrect data format"
                Throw New Exception("er_ReadToObject_JSON " & SerializedNotify)
            End If

            Dim Result = SendPaymentNotify_OBJ(DBDataConnection, DBDataReadConnection, Notify)

            DBDataReadConnection.Close()
            DBDataConnection.Close()

            Return Result

        Catch ex As Exception

            If Not IsDebug Then Utility.SendMail("notify@customer.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, HttpUtility.HtmlEncode(ex.Message), True, "Errore WebService ECommerce")
            If Not IsDebug Then Utility.SendMail("notify@customer.example", "orders@customer.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, "Errore durante la gestione della notifica di pagamento per la richiesta " & HttpUtility.HtmlEncode(SerializedNotify), True, "Errore WebService: - SendPaymentNotify_STR")

            LogRequest(SerializedNotify, "SendPaymentNotify_STR", ex.Message)

            Utility.LogRecord(ex, "WebService")
            Return New TelnoVanWS.eCommerce.OperationResult() With {
                .Result = False,
                .ErrorList = New List(Of String)() From {
                    sErrore
                }
            }
        Finally
            If Not DBDataReadConnection.State = ConnectionState.Closed Then DBDataReadConnection.Close()
            If Not DBDataConnection.State = ConnectionState.Closed Then DBDataConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks a payment notification against the existing payment and order state, resolves the
    ''' payment term when Paid is set, and queues the notification inside a transaction it owns. Any
    ''' failure rolls back and returns the collected messages with Result False. The support mail
    ''' and LogRecord are skipped when the payment was already queued or applied. Unlike the order
    ''' worker, the returned ErrorList can be empty when a check threw without adding a message.
    ''' </summary>
    Private Function SendPaymentNotify_OBJ(ByRef DBData As OdbcConnection, ByRef DBDataRead As OdbcConnection, Notify As PaymentNotify) As TelnoVanWS.eCommerce.OperationResult

        Dim DBDataTran As OdbcTransaction = Nothing

        Dim ErrorList As New List(Of String)
        Dim LogErrors As Boolean = True

        Try

            ' The transaction is begun on the caller's write connection and committed or rolled
            ' back here, so the public wrappers never handle it.
            DBDataTran = DBData.BeginTransaction

            Dim SerializedNotify As String = Json_WriteFromObject(Notify)

            If Trim(SerializedNotify) = "" Then ErrorList.Add("Could not parse request")

            ' A blank order number is the only check that throws before any lookup.
            If Trim(Notify.OrderNumber) = "" Then
                ErrorList.Add("Order number not provided")
                Throw New Exception("er_Notify.OrderNumber")
            End If

            ' A payment already queued or applied sets LogErrors to False, so the rejection is
            ' returned without a support mail or log entry. This lookup runs on the read
            ' connection with no transaction.
            Select Case CheckPresenzaPagamento(DBDataRead, Nothing, Notify.OrderNumber)
                Case EsistenzaOrdine.InCoda
                    LogErrors = False
                    ErrorList.Add("Order payment review for order " & Notify.OrderNumber & " in processing queue")
                Case EsistenzaOrdine.Registrato
                    LogErrors = False
                    ErrorList.Add("Order payment review for order " & Notify.OrderNumber & " already applied")
            End Select

            ' Assigning Nothing to an enum gives its zero value, which is what
            ' RecuperaModPagDaTipo receives when no order type is found below.
            Dim OrderType As OrderType = Nothing
            ' The order is looked up with a zero date and an empty client, unlike the client-order
            ' path, which passes both.
            Select Case CheckEsistenzaOrdine(DBDataRead, Nothing, Notify.OrderNumber, 0, "")

                Case EsistenzaOrdine.NonEsiste
                    ' An unknown order is an error only for a paid notification; an unpaid one for
                    ' an unknown order can still be queued.
                    If Notify.Paid Then ErrorList.Add("Order " & Notify.OrderNumber & " not found")

                Case EsistenzaOrdine.InCoda

                    ' For a queued order the type comes from the stored request; an empty
                    ' OrdNumber in the result means the request could not be read back.
                    Dim RowNewOrder As OrderHeaderInsert = RecuperaOrdineInCoda(DBDataRead, Nothing, Notify.OrderNumber, 0, "")
                    If RowNewOrder.OrdNumber.IsEmpty Then
                        ErrorList.Add("Unable to analyze order " & Notify.OrderNumber)
                        Throw New Exception("er_RecuperaOrdineInCoda " & Notify.OrderNumber)
                    End If

                    OrderType = RowNewOrder.OrdType

                Case EsistenzaOrdine.Registrato
                    Dim Testata As TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBDataRead, Notify.OrderNumber)

                    ' A missing header, with a key of zero or less, is fatal only when Paid is
                    ' set.
                    If Notify.Paid AndAlso Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVenditaDaNumOrdine_" & Notify.OrderNumber)

                    ' Any nonzero AvanzamentoAllestimento rejects the notification, whether or not
                    ' it is paid.
                    If Testata.AvanzamentoAllestimento <> 0 Then
                        ErrorList.Add("Order " & Notify.OrderNumber & " already paid")
                        Throw New Exception("er_OrdineGiaAllestito_" & Testata.Chiave)
                    End If

                    ' The order type of a registered order is looked up from its original holder;
                    ' a holder not in reverseHashClieDef leaves the enum default.
                    If reverseHashClieDef.ContainsKey(Testata.IntestatarioOriginale) Then OrderType = reverseHashClieDef(Testata.IntestatarioOriginale)

            End Select

            ' Stays a blank record when Paid is False, so an unpaid notification is queued with an
            ' empty payment code.
            Dim ModalitaPagamento As New FunzioniModalitaPagamento.ModalitaPagamento

            If Notify.Paid Then

                ' Unlike the order path, there is no fallback by order type here: a blank code is
                ' fatal.
                Dim drModPag As String = RecuperaModPagDaTipo(Notify.PaymentType, OrderType)

                If Trim(drModPag) = "" Then
                    ErrorList.Add("Payment term not found")
                    Throw New Exception("er_RecuperaModPagDaTipo_" & Notify.PaymentType)
                End If

                ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBDataRead, Trim(drModPag))

                If Trim(ModalitaPagamento.Codice) = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_" & Trim(drModPag))
                End If

                ' MyBank payments also need the payment term to carry a company bank.
                If Notify.PaymentType = TipoPagamento.MyBank Then
                    Dim BancaAppoggio As String = Trim(ModalitaPagamento.BancaAppoggio)

                    If Trim(BancaAppoggio) = "" Then
                        ErrorList.Add("Company Bank not set for MyBank payment type")
                        Throw New Exception("er_BancaAppoggioModalitaPagamento_" & ModalitaPagamento.Codice)
                    End If
                End If

            End If

            ' The collected messages, including the duplicate-payment and missing-order ones, are
            ' raised together here; when LogErrors is False they are returned without a mail or
            ' log.
            If ErrorList IsNot Nothing AndAlso ErrorList.Count > 0 Then Throw New Exception("er_ControlloOrdini_SendPaymentNotify_" & String.Join(",", ErrorList))

            ' The request is stored with a date of 0 and empty client and contact fields, so only
            ' the order number, payment code and JSON identify it.
            If Not InserisciRichiestaOrdineWS(DBData, DBDataTran, "SendPaymentNotify", Notify.OrderNumber, 0, ModalitaPagamento.Codice, "", "", "", SerializedNotify) Then Throw New Exception("er_InserisciRichiestaOrdineWS_SendPaymentNotify_" & Notify.OrderNumber)

            DBDataTran.Commit()

            Return New TelnoVanWS.eCommerce.OperationResult() With
                {
                    .Result = True,
                    .ErrorList = Nothing
                }

        Catch ex As Exception

            If LogErrors Then
                If Not IsDebug Then Utility.SendMail("notify@customer.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message & "<br>" & String.Join("<br>", ErrorList),
                                                     True, "Errore WebService ECommerce")
            End If

            ' Undoes whatever was written, including a partial insert; DBDataTran is Nothing only
            ' when BeginTransaction itself failed.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()

            If LogErrors Then
                Utility.LogRecord(ex, "WebService")
            End If

            Return New TelnoVanWS.eCommerce.OperationResult() With
                {
                    .Result = False,
                    .ErrorList = ErrorList
                }

        End Try
    End Function

    ''' <summary>
    ''' Receives shipping details for a preparation and returns a plain Boolean instead of an
    ''' OperationResult, so the caller gets no message text. The connection is opened before
    ''' authentication, which reads the Authorization header, uses CheckAuthenticationTrasgo, and is
    ''' skipped when IsDebug is set.
    ''' </summary>
    Public Function SendShippingDetails(ShippingPreparation As ShippingPreparationHead) As Boolean Implements IeCommerce.SendShippingDetails
        Dim DBDataConnection As New OdbcConnection

        Try

            DBDataConnection.ConnectionString = Login.DBAziendaString
            DBDataConnection.Open()

            If Not IsDebug Then
                Dim ctx As WebOperationContext = WebOperationContext.Current
                Dim CryptData1 As String = ctx.IncomingRequest.Headers.Item("Authorization")

                If Not CheckAuthenticationTrasgo(CryptData1) Then
                    Throw New Exception("er_CheckAuthenticationTrasgo")
                End If

            End If

            Dim sErrore As String = ""

            ' SendShippingDetails_OBJ reports failure by returning False; if sErrore is not blank
            ' afterwards, it becomes the exception message, otherwise a code with the preparation
            ' number is used.
            Dim result As Boolean = SendShippingDetails_OBJ(DBDataConnection, ShippingPreparation, sErrore)

            If Not result Then
                Throw New Exception(If((Trim(sErrore) <> ""), sErrore, "er_SendShippingDetails_OBJ_" & ShippingPreparation.PreparationNumber))
            End If

            DBDataConnection.Close()

            Return True

        Catch ex As Exception

            If Not IsDebug Then Utility.SendMail("notify@customer.example", "support@vendor.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            ' The logistics mail gives the preparation and DDT numbers from the request.
            If Not IsDebug Then Utility.SendMail("notify@customer.example", "logistics1@customer.example;logistics2@customer.example;logistics3@customer.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, "Errore durante la registrazione dei dati spedizione Allestimento: " & ShippingPreparation.PreparationNumber & " DDT: " & ShippingPreparation.DDTNumber, True, "Errore WebService: - Ricezione Dati Spedizione")

            LogRequest(Json_WriteFromObject(ShippingPreparation), "SendShippingDetails", ex.Message)

            Utility.LogRecord(ex, "WebService")
            Return False

        Finally
            ' Closes the connection on the failure path; on success it is already closed.
            If Not DBDataConnection.State = ConnectionState.Closed Then DBDataConnection.Close()
        End Try

    End Function

#End Region

End Class
