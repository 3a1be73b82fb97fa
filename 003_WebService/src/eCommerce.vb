' Receives e-commerce callbacks over a WCF web endpoint and writes them into the company database
' through kernel helper objects built from one shared login. Shipping preparations arrive as JSON
' and are checked against the stored preparation, then queued for later processing. Returns are
' resolved from order to delivery note to invoice, and a negative invoice is built whose rows copy
' the matched original invoice rows. Each public method follows the same path. It authenticates,
' opens its own ODBC connections, and hands the data to a private worker that returns False
' instead of throwing. On any failure it mails a notice unless in debug mode, logs, and returns
' False.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.Runtime.Serialization.Json
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Newtonsoft.Json

<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.PerCall)>
Partial Public Class eCommerce
    Implements TelnoVanWS.eCommerce.IeCommerce

    ''' <summary>
    ''' The service is per-call, so every request runs the constructor below and gets fresh helpers,
    ''' configuration and dictionaries; no state survives between requests.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Holds the connection strings and SMTP settings loaded from web.config. Every helper and
    ''' every database connection in this class is built from it.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    Private FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniAllestimentiVendita As PWKernel.FunzioniAllestimentiVendita
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita

    ''' <summary>
    ''' True only when the appSetting ECOMMERCE_DEBUG is exactly "1". Debug mode skips mail notices
    ''' and lets the returns endpoints run without header authentication.
    ''' </summary>
    Private IsDebug As Boolean

    ' Occasional-customer code and new-customer association per order type: appSettings
    ' ECOMMERCE_CLIEDEF_<OrderType> and ECOMMERCE_ASSOC_<OrderType>.
    Private hashClieDef As New Dictionary(Of TelnoVanWS.eCommerce.OrderType, String)
    ''' <summary>
    ''' Filled in the constructor for every OrderType name, with an empty string when no association
    ''' is configured.
    ''' </summary>
    Private hashAssociazioni As New Dictionary(Of TelnoVanWS.eCommerce.OrderType, String)

    ''' <summary>
    ''' Order matters here: the login must be loaded before any helper is built, because each helper
    ''' captures the Login value it is given.
    ''' </summary>
    Public Sub New()
        Dim S As Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        ' The first Utility is built on an empty login only so that CaricaLoginWebConfig can be
        ' called. It is then rebuilt on the loaded login, so SendMail and LogRecord use the real
        ' SMTP settings.
        Login = New TelnoVan.TelnoVan.StrutturaLogin
        Utility = New TelnoVan.TelnoVan(Login)
        Login = Utility.CaricaLoginWebConfig(S)
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login)
        FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniMagazzino = New PWKernel.FunzioniMagazzino(Login)
        FunzioniParametriAggiuntivi = New PWKernel.FunzioniParametriAggiuntivi(Login)
        FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
        IsDebug = S("ECOMMERCE_DEBUG") = "1"
        Username = S("ECOMMERCE_USER") : Password = S("ECOMMERCE_PASSWORD") : SharedSecret = S("ECOMMERCE_SHAREDSECRET")
        UrlNuovoOrdineTrasgo = S("TRASGO_URL") : UserTrasgo = S("TRASGO_USER") : PassTrasgo = S("TRASGO_PASSWORD")
        ' Maps a configured customer code back to its order type. When several names share a code,
        ' the first name in enum order keeps the mapping, because later ones are skipped by the
        ' ContainsKey test.
        reverseHashClieDef = New Dictionary(Of String, TelnoVanWS.eCommerce.OrderType)
        ' every name of a type is read: the rebuilt names that alias a type (AddClientDisabil) and its own
        For Each N As String In [Enum].GetNames(GetType(TelnoVanWS.eCommerce.OrderType))
            ' Several names can parse to the same enum value, so the loop can visit one key T more
            ' than once.
            Dim T As TelnoVanWS.eCommerce.OrderType = [Enum].Parse(GetType(TelnoVanWS.eCommerce.OrderType), N)
            Dim C As String = S("ECOMMERCE_CLIEDEF_" & N)
            If Not String.IsNullOrEmpty(C) Then
                ' A later alias with a non-empty setting overwrites an earlier one for the same
                ' value; an empty or missing setting never clears an entry.
                hashClieDef(T) = C
                If Not reverseHashClieDef.ContainsKey(C) Then reverseHashClieDef(C) = T
            End If
            ' An association is written when its setting exists or T has no entry yet. Example:
            ' names A and B both equal 3, A has "X" and B has no setting. After A the entry is
            ' "X", and B leaves it alone. If B had "Y", the entry would become "Y".
            If S("ECOMMERCE_ASSOC_" & N) IsNot Nothing OrElse Not hashAssociazioni.ContainsKey(T) Then hashAssociazioni(T) = If(S("ECOMMERCE_ASSOC_" & N), "")
        Next
    End Sub


#Region "Test Connection"
#End Region

#Region "Write/Read Json"
#End Region

#Region "Shipping Details"

    ''' <summary>
    ''' Entry point for shipping preparation data sent as a JSON string. It returns True only when
    ''' the preparation was queued and its transaction committed. Every failure is reported by mail
    ''' and log and returns False to the caller, never an exception.
    ''' </summary>
    Function SendShippingDetails_STR(SerializedShippingPreparation As String) As Boolean Implements TelnoVanWS.eCommerce.IeCommerce.SendShippingDetails_STR

        Dim DBData As New OdbcConnection
        Try
            ' This connection is handed to SendShippingDetails_OBJ, where the queue transaction is
            ' opened on it.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Authentication reads only the Authorization header, unlike the returns endpoints,
            ' which use Crypt1 and Crypt2.
            If Not IsDebug Then
                Dim myRequestAHeader As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
                Dim Crypt1 As String = myRequestAHeader.IncomingRequest.Headers("Authorization")
                If Not CheckAuthenticationTrasgo(Crypt1) Then
                    Throw New Exception("er_CheckAuthenticationTrasgo")
                End If
            End If

            Dim ShippingPreparatRecieved As New TelnoVanWS.eCommerce.ShippingPreparationHead

            ' Malformed JSON aborts with the raw payload in the message, so it reaches the support
            ' mail and the log.
            If Not Json_ReadToObject(SerializedShippingPreparation, ShippingPreparatRecieved) Then
                Throw New Exception("er_Json_ReadToObject_" & SerializedShippingPreparation)
            End If

            Dim ShippingPreparatRecieved_msg As String = ""
            If Not SendShippingDetails_OBJ(DBData, ShippingPreparatRecieved, ShippingPreparatRecieved_msg) Then
                ' ErrPW is set only for the business refusals (already billed, already queued or
                ' failing queue check, missing mandatory fields). Other failures leave it blank,
                ' so the message falls back to the generic code carrying the preparation number.
                Throw New Exception(If(Not ShippingPreparatRecieved_msg Is Nothing AndAlso Not ShippingPreparatRecieved_msg.Trim = "", ShippingPreparatRecieved_msg, "er_SendShippingDetails_OBJ_" & ShippingPreparatRecieved.PreparationNumber))
            End If

            DBData.Close()
            Return True

        Catch Ex As Exception
            ' Two notices go out: support gets the exception text, and the operational recipients
            ' get the full request body.
            If Not IsDebug Then Utility.SendMail("notify.pegaso@company.example", "assistenza@support.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, Ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            If Not IsDebug Then Utility.SendMail("notify.pegaso@company.example", "user1@company.example;user2@company.example;user3@company.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, "Errore durante la registrazione dei dati spedizione: " & SerializedShippingPreparation, True, "Errore WebService: - Ricezione Dati Spedizione", Nothing, False, False)
            ' The raw request is logged together with the error text so the call can be replayed.
            LogRequest(SerializedShippingPreparation, "SendShippingDetails_STR", Ex.Message)
            Utility.LogRecord(Ex, "WebService")
            Return False
        Finally
            ' Closes the connection on every exit path, including the early throws before the
            ' explicit Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Validates one shipping preparation and inserts it into the receive queue inside a
    ''' transaction. Lookups use a second connection, DBData2, while the transaction and the queue
    ''' insert run on the caller's connection. It catches its own errors and returns False, putting
    ''' a refusal code in ErrPW for the caller's message.
    ''' </summary>
    Private Function SendShippingDetails_OBJ(ByRef DBData As OdbcConnection, ShippingPreparation As TelnoVanWS.eCommerce.ShippingPreparationHead, ByRef ErrPW As String) As Boolean

        Dim DBData2 As New OdbcConnection
        Dim DBDataTran2 As OdbcTransaction = Nothing
        Try

            DBData2.ConnectionString = Login.DBAziendaString
            DBData2.Open()
            ' The transaction is begun on the caller's DBData, not on DBData2, so
            ' InserisciAllVenInCodaRicezione must receive DBData with it.
            DBDataTran2 = DBData.BeginTransaction()

            ' What is queued is the CloneToDB form of the preparation, not the received JSON. An
            ' empty serialization is treated as a failure before any lookup runs.
            Dim SerializedShippingPreparation As String = Json_WriteFromObject(ShippingPreparation.CloneToDB())

            If (SerializedShippingPreparation Is Nothing OrElse SerializedShippingPreparation.Trim = "") Then Throw New Exception("er_Json_WriteFromObject_" & ShippingPreparation.PreparationNumber)

            Dim TestataPreparazione As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVenditaDaNumeroAllestimento(DBData2, ShippingPreparation.PreparationNumber)
            ' A key of zero or less means no preparation exists with that number.
            If TestataPreparazione.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVenditaDaNumeroAllestimento_" & ShippingPreparation.PreparationNumber)
            ' Any non-zero billing progress means a delivery note was already generated, so the
            ' preparation is refused rather than queued again.
            If TestataPreparazione.AvanzamentoBollettazione <> 0 Then
                ErrPW = "er_AllestimentoGiaBollettato_" & TestataPreparazione.Chiave
                Throw New Exception("er_AllestimentoGiaBollettato_" & TestataPreparazione.Chiave)
            End If

            ' Result 2 means the queue check itself failed and 1 means the preparation is already
            ' queued; both refuse. Any other result lets the request continue.
            Dim Res As TelnoVan.TelnoVan.stResult = FunzioniAllestimentiVendita.ControllaPresenzaAllVenInCodaRicezione(DBData2, TestataPreparazione.Chiave)
            If Res = 2 Then
                ErrPW = "er_ControllaPresenzaAllVenInCodaRicezione_" & TestataPreparazione.Chiave
                Throw New Exception("er_ControllaPresenzaAllVenInCodaRicezione_" & TestataPreparazione.Chiave)
            End If
            If Res = 1 Then
                ErrPW = "er_AllestimentoGiaInCoda_" & TestataPreparazione.Chiave
                Throw New Exception("er_AllestimentoGiaInCoda_" & TestataPreparazione.Chiave)
            End If

            ' The mandatory-field check returns an error text, and blank means all fields are
            ' present. Its text is kept in ErrPW so the caller reports exactly which fields
            ' failed.
            ErrPW = CheckCampiObbligatoriShippingDetails(ShippingPreparation)
            If Not ErrPW Is Nothing AndAlso Not ErrPW.Trim = "" Then Throw New Exception("er_CheckCampiObbligatoriShippingDetails_" & TestataPreparazione.Chiave & "_" & ErrPW)

            ' The queue row stores the serialized preparation with the current time; a False
            ' result aborts before the commit.
            If Not FunzioniAllestimentiVendita.InserisciAllVenInCodaRicezione(DBData, DBDataTran2, TestataPreparazione.Chiave, SerializedShippingPreparation, DateTime.Now) Then Throw New Exception("er_InserisciAllVenInCodaRicezione_" & TestataPreparazione.Chiave & "_" & SerializedShippingPreparation & "_" & DateTime.Now)

            DBDataTran2.Commit()

            DBData2.Close()
            Return True

        Catch Ex As Exception

            If Not IsDebug Then Utility.SendMail("notify.pegaso@company.example", "assistenza@support.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, Ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            Utility.LogRecord(Ex, "WebService")

            ' Rolls back only if the transaction was started. Failures before BeginTransaction
            ' (for example DBData2.Open) leave it Nothing.
            If Not DBDataTran2 Is Nothing Then DBDataTran2.Rollback()

            Return False
        Finally
            If DBData2.State <> ConnectionState.Closed Then DBData2.Close()
        End Try

    End Function

#End Region

#Region "Returns"

    ''' <summary>
    ''' Object-typed entry point for a return. It authenticates with the Crypt1 and Crypt2 headers,
    ''' unless in debug mode, and runs the return inside one transaction. It commits only when
    ''' SendReturnsDetails_OBJ succeeds; any failure rolls back and returns False.
    ''' </summary>
    Function SendReturnsDetails(ReturnsDetails As TelnoVanWS.eCommerce.ReturnDetail) As Boolean Implements TelnoVanWS.eCommerce.IeCommerce.SendReturnsDetails

        ' Two connections are used. DBDataRead has no transaction and is passed to helpers for
        ' side reads, while every write goes through DBData and DBDataTran so a failed return
        ' leaves nothing behind.
        Dim DBDataRead As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            Dim myRequestAHeader As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
            Dim Crypt1 As String = myRequestAHeader.IncomingRequest.Headers("Crypt1")
            Dim Crypt2 As String = myRequestAHeader.IncomingRequest.Headers("Crypt2")

            If IsDebug OrElse CheckAuthentication(Crypt1, Crypt2) Then

                DBDataRead.ConnectionString = Login.DBAziendaString
                DBDataRead.Open()

                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                DBDataTran = DBData.BeginTransaction()

                ' The worker returns False instead of throwing. The throw here turns that into the
                ' shared rollback, mail and log path.
                If Not SendReturnsDetails_OBJ(DBDataRead, DBData, DBDataTran, ReturnsDetails) Then Throw New Exception("er_SendReturnsDetails_OBJ_" & ReturnsDetails.OrderNumber)

                DBDataTran.Commit()
                DBData.Close()
                DBDataRead.Close()

                Return True
            Else
                Throw New Exception("er_SendReturnsDetails_CheckAuthentication")
            End If

        Catch ex As Exception

            ' This rollback is the only undo for the worker's writes, because
            ' SendReturnsDetails_OBJ does not roll back itself.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            If Not IsDebug Then Utility.SendMail("notify.pegaso@company.example", "assistenza@support.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            ' The request object is serialized back to JSON so both return endpoints log in the
            ' same format.
            LogRequest(Json_WriteFromObject(ReturnsDetails), "SendReturnsDetails", ex.Message)
            Utility.LogRecord(ex, "WebService")

            Return False
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same flow as SendReturnsDetails, but the return arrives as a JSON string. It is deserialized
    ''' only after authentication and after the transaction is open, so a parse failure still goes
    ''' through the rollback path.
    ''' </summary>
    Function SendReturnsDetails_STR(SerializedReturnsDetails As String) As Boolean Implements TelnoVanWS.eCommerce.IeCommerce.SendReturnsDetails_STR

        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            Dim myRequestAHeader As System.ServiceModel.Web.WebOperationContext = System.ServiceModel.Web.WebOperationContext.Current
            Dim Crypt1 As String = myRequestAHeader.IncomingRequest.Headers("Crypt1")
            Dim Crypt2 As String = myRequestAHeader.IncomingRequest.Headers("Crypt2")


            If IsDebug OrElse CheckAuthentication(Crypt1, Crypt2) Then

                DBDataRead.ConnectionString = Login.DBAziendaString
                DBDataRead.Open()

                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                DBDataTran = DBData.BeginTransaction()

                Dim ReturnsDetailsRecieved As New TelnoVanWS.eCommerce.ReturnDetail
                ' A parse failure puts the raw payload into the exception text.
                If Not Json_ReadToObject(SerializedReturnsDetails, ReturnsDetailsRecieved) Then Throw New Exception("er_ReadToObject_JSON " & SerializedReturnsDetails)

                If Not SendReturnsDetails_OBJ(DBDataRead, DBData, DBDataTran, ReturnsDetailsRecieved) Then Throw New Exception("er_SendReturnsDetails_OBJ_" & ReturnsDetailsRecieved.OrderNumber)

                DBDataTran.Commit()

                DBData.Close()
                DBDataRead.Close()

                Return True
            Else
                Throw New Exception("er_SendClientOrder_STR_CheckAuthentication")
            End If

        Catch ex As Exception

            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            If Not IsDebug Then Utility.SendMail("notify.pegaso@company.example", "assistenza@support.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            LogRequest(SerializedReturnsDetails, "SendReturnsDetails_STR", ex.Message)
            Utility.LogRecord(ex, "WebService")

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds a negative sales invoice for a returned order. It follows links order → first linked
    ''' delivery note → first linked invoice, and copies the header of that invoice with the
    ''' negative causal. Each returned row is matched to an original invoice row before being
    ''' inserted. All writes use DBData and DBDataTran; the caller owns commit and rollback.
    ''' </summary>
    Private Function SendReturnsDetails_OBJ(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ReturnDetails As TelnoVanWS.eCommerce.ReturnDetail) As Boolean

        Try

            Dim FunzioniLegami As New PWKernel.FunzioniLegami(Login)

            ' The order number is trimmed before lookup, so surrounding spaces in the request do
            ' not matter.
            If (ReturnDetails.OrderNumber Is Nothing OrElse ReturnDetails.OrderNumber.Trim = "") Then Throw New Exception("er_NumeroOrdineVuoto")

            Dim TestataOrdV As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, DBDataTran, ReturnDetails.OrderNumber.Trim)
            If TestataOrdV.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVenditaDaNumOrdine_" & ReturnDetails.OrderNumber.Trim)

            ' The negative causal is derived from the order's causal. A blank code means none is
            ' configured, and the return cannot be invoiced.
            Dim TestataCausaleNegativa As PWKernel.FunzioniAnagrafiche.CausaleVendita = RecuperaCausaleNegativa(DBData, DBDataTran, TestataOrdV.Causale)
            If Trim(TestataCausaleNegativa.Codice) = "" Then Throw New Exception("er_RecuperaCausaleNegativa_" & TestataOrdV.Causale)

            ' Link type recorded on every inserted invoice row.
            Dim TipoLegame As String = "EC"
            Dim LinkCodDaLegarePK_DDT As String = ""
            Dim LinkCodDaLegare_DDT As String = ""
            Dim ListaLegami_DDT As ArrayList = Nothing

            Dim TestataDDTAlValue As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing
            Dim TestataFatturaDaLegami As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = Nothing
            Dim DDTChiave As Integer = 0

            LinkCodDaLegarePK_DDT = "ORDINEVENDITA"
            LinkCodDaLegare_DDT = "DDTVENDITA"
            ListaLegami_DDT = FunzioniLegami.RecuperaLegame(DBData, DBDataTran, "dt_legami", TestataOrdV.Chiave, LinkCodDaLegarePK_DDT, PWKernel.FunzioniLegami.TipiLegami.Contiene, PWKernel.FunzioniLegami.FiltroLegame.TipoDocLegato, LinkCodDaLegare_DDT)
            If ListaLegami_DDT Is Nothing OrElse Not ListaLegami_DDT.Count > 0 Then Throw New Exception("er_RecuperaLegame dt_legami " & LinkCodDaLegarePK_DDT & "_" & TestataOrdV.Chiave)
            Dim Leg_DDT As PWKernel.FunzioniLegami.Legame
            ' Codes that are blank, non-numeric or not positive are skipped. Only the first valid
            ' delivery-note key is loaded; later links are ignored once Chiave is positive.
            For Each RigaLeg In ListaLegami_DDT
                Leg_DDT = DirectCast(RigaLeg, PWKernel.FunzioniLegami.Legame)
                If (Leg_DDT.Codice Is Nothing OrElse Leg_DDT.Codice.Trim = "") OrElse Not Int32.TryParse(Leg_DDT.Codice.Trim, DDTChiave) OrElse DDTChiave <= 0 Then Continue For
                If TestataDDTAlValue.Chiave <= 0 Then
                    TestataDDTAlValue = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, DBDataTran, DDTChiave)
                    If TestataDDTAlValue.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & DDTChiave)
                End If
            Next

            ' Fails when no link yielded a usable delivery note, for example when every link code
            ' was non-numeric.
            If TestataDDTAlValue.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVenditaDaLegami_" & TestataOrdV.Chiave)

            Dim FatturaChiave As Integer = 0

            LinkCodDaLegarePK_DDT = "DDTVENDITA"
            LinkCodDaLegare_DDT = "FATTURAVENDITA"
            ' The same link table is read again, this time from the delivery note to its invoice,
            ' reusing the same variables.
            ListaLegami_DDT = FunzioniLegami.RecuperaLegame(DBData, DBDataTran, "dt_legami", TestataDDTAlValue.Chiave, LinkCodDaLegarePK_DDT, PWKernel.FunzioniLegami.TipiLegami.Contiene, PWKernel.FunzioniLegami.FiltroLegame.TipoDocLegato, LinkCodDaLegare_DDT)
            If ListaLegami_DDT Is Nothing OrElse Not ListaLegami_DDT.Count > 0 Then Throw New Exception("er_RecuperaLegame dt_legami " & LinkCodDaLegarePK_DDT & "_" & TestataDDTAlValue.Chiave)
            Dim Leg_Fat As PWKernel.FunzioniLegami.Legame
            For Each RigaLeg In ListaLegami_DDT
                Leg_Fat = DirectCast(RigaLeg, PWKernel.FunzioniLegami.Legame)
                ' As with the delivery notes, only the first valid linked invoice is used as the
                ' source of the negative invoice.
                If (Leg_Fat.Codice Is Nothing OrElse Leg_Fat.Codice.Trim = "") OrElse Not Int32.TryParse(Leg_Fat.Codice.Trim, FatturaChiave) OrElse FatturaChiave <= 0 Then Continue For
                If TestataFatturaDaLegami.Chiave <= 0 Then
                    TestataFatturaDaLegami = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, FatturaChiave)
                    If TestataFatturaDaLegami.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & FatturaChiave)
                End If
            Next

            If TestataFatturaDaLegami.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVenditaDaLegami_" & TestataDDTAlValue.Chiave)

            ' The sales element VT0020 must exist. Its code is passed into the new invoice header.
            Dim CodElementoCausaleVendita As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, "VT0020", Nothing, False, False, False, False, False)
            If Trim(CodElementoCausaleVendita.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_VT0020")

            Dim TipoDoc As String = "FATVEN"
            Dim NumDocProg As ArrayList = Nothing
            ' The document number is computed for an invoice under the negative causal, dated on
            ' the delivery note date. NumDocProg is filled here and reused when the counter is
            ' advanced after the rows.
            Dim NumDoc As String = FunzioniPegasoWeb.calcolaNumDoc(DBData, DBDataTran, TipoDoc, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita, TestataCausaleNegativa.TipoCausale, TestataCausaleNegativa.Codice, TestataDDTAlValue.DataDDT, "", Nothing, "", "", NumDocProg, True, False)
            If NumDoc Is Nothing OrElse NumDoc.Trim = "" Then Throw New Exception("er_calcolaNumDoc_" & TipoDoc & "_" & TestataCausaleNegativa.Codice)
            ' The return date is converted to text and checked before it is used as the new
            ' invoice date.
            If Not Utility.IsDate(CStr(ReturnDetails.ReturnDate)) Then Throw New Exception("er_DataReso_" & ReturnDetails.OrderNumber)
            ' The negative invoice copies customer, addresses, payment, currency, shipping and tax
            ' fields from the original invoice. Only the number, date, causal and element code
            ' come from the return. The original invoice key is passed as the reference.
            Dim ChiaveFatturaNegativa As Integer = FunzioniFattureVendita.CreaTestataFatturaVendita(DBData, DBDataTran, DBDataRead, NumDoc, ReturnDetails.ReturnDate, TestataFatturaDaLegami.IntestatarioOriginale, TestataFatturaDaLegami.ClienteFatturazione, TestataFatturaDaLegami.IndirizzoClieFatt, TestataFatturaDaLegami.RifClieSped, TestataFatturaDaLegami.IndirizzoClieSped, TestataCausaleNegativa.Codice, TestataFatturaDaLegami.ModalitaPagamento, TestataFatturaDaLegami.Valuta, TestataFatturaDaLegami.AspettoEsterioreDeiBeni1, TestataFatturaDaLegami.AspettoEsterioreDeiBeni2, TestataFatturaDaLegami.ModalitaConsegna, TestataFatturaDaLegami.ModalitaSpedizione, CodElementoCausaleVendita.Codice, "", TestataFatturaDaLegami.EsenzioneIva, TestataFatturaDaLegami.ContattoRifFatturazione, TestataFatturaDaLegami.ContattoRiFSpedizione, TestataFatturaDaLegami.BancaAppoggio, TestataFatturaDaLegami.OrigineMerce, TestataFatturaDaLegami.ScontoPagamento, TestataFatturaDaLegami.tipoScontoPag, TestataFatturaDaLegami.ContattoRifIntestatario, TestataFatturaDaLegami.IndirizzoIntestatario, TestataFatturaDaLegami.BancaCliente, False, True, TestataFatturaDaLegami.DataDecorrenzaPag, TestataFatturaDaLegami.PreFattura, TestataFatturaDaLegami.RaggruppaRighe, TestataFatturaDaLegami.Origine, TestataFatturaDaLegami.Chiave, TestataFatturaDaLegami.NumeroDDTRiferimento, TestataFatturaDaLegami.DataDDTRiferimento, TestataFatturaDaLegami.MotivazioneDoc, TestataFatturaDaLegami.Cambio, TestataFatturaDaLegami.BolloVirtuale, TestataFatturaDaLegami.RifFattEle, TestataFatturaDaLegami.FattDaEmettere, TestataFatturaDaLegami.DataFattDaEmettere)
            If ChiaveFatturaNegativa <= 0 Then Throw New Exception("er_CreaTestataFatturaVendita_" & ReturnDetails.OrderNumber)
            ' The header is re-read so the row inserts use the stored number, date, causal and
            ' amounts rather than locally assumed values.
            Dim TestataFatturaNegativa As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveFatturaNegativa)
            If TestataFatturaNegativa.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFatturaNegativa)


            If ReturnDetails.Rows Is Nothing OrElse Not ReturnDetails.Rows.Count > 0 Then Throw New Exception("er_NessunaRigaPresente_" & ReturnDetails.OrderNumber)

            ' Original invoice rows are the only source of discounts, VAT code, agents and cost
            ' centres for the returned rows.
            Dim ListaRighePresentiTestata As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, TestataFatturaDaLegami.Chiave, "", False, Nothing, 1, "")
            If ListaRighePresentiTestata Is Nothing OrElse Not ListaRighePresentiTestata.Count > 0 Then Throw New Exception("er_RecuperaRigheFatturaVendita_" & TestataFatturaDaLegami.Chiave)

            Dim RigaFatto As PWKernel.FunzioniFattureVendita.RigaFattura
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto
            Dim MadeIn_Salvato As String = ""
            Dim OriPref_Salvato As PWKernel.FunzioniProdotti.OriginePreferenziale = -1
            ' The per-row state is reset on each pass so that a match or origin data from the
            ' previous row cannot leak into this one.
            For Each RigaPreInCarrello As TelnoVanWS.eCommerce.ReturnRow In ReturnDetails.Rows

                MadeIn_Salvato = ""
                OriPref_Salvato = -1
                RigaFatto = Nothing
                If (RigaPreInCarrello.ProdCode Is Nothing OrElse RigaPreInCarrello.ProdCode.Trim = "") Then Throw New Exception("er_NessunProdotto_" & ReturnDetails.OrderNumber)
                Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, RigaPreInCarrello.ProdCode.Trim, False, False)
                If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then Throw New Exception("er_PrelevaProdotto_" & RigaPreInCarrello.ProdCode.Trim)

                For Each RigaFatTest As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighePresentiTestata
                    ' Takes the first original row with the same trimmed product code, exactly the
                    ' same price and a quantity at least the returned one. Example: an original
                    ' row with quantity 3 at price 10 accepts a return of 2 at 10. A return of 4
                    ' at 10, or 2 at 10.5, finds no row.
                    If RigaFatto.Chiave <= 0 AndAlso Trim(RigaFatTest.Prodotto) = Prodotto.Codice.Trim AndAlso RigaFatTest.Prezzo = RigaPreInCarrello.Price AndAlso RigaFatTest.Quantita >= RigaPreInCarrello.Quantity Then RigaFatto = RigaFatTest
                Next

                ' A returned row with no matching original row aborts the whole return, and the
                ' caller rolls back every row inserted so far.
                If Not RigaFatto.Chiave > 0 Then Throw New Exception("er_RecuperaRigaFatturaOrdine_" & TestataFatturaDaLegami.Chiave)

                ' Made-in and preferential-origin data are read only for product rows. Other row
                ' types are inserted with an empty made-in and -1.
                If RigaFatto.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(DBDataRead, Prodotto, MadeIn_Salvato, OriPref_Salvato) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & Prodotto.Codice)
                End If

                ' Returned quantity, price, weight and packings come from the request, while every
                ' other attribute is copied from the matched original row. A result of zero or
                ' less is treated as a failed insert.
                If Not (FunzioniFattureVendita.InserisciRigaFatturaVendita(DBDataRead, DBData, DBDataTran, TestataFatturaNegativa.Chiave, TestataFatturaNegativa.NumeroFattura, TestataFatturaNegativa.DataFattura, Nothing, Nothing, 0, 0, TestataFatturaNegativa.Causale, TipoLegame, TestataFatturaNegativa.IntestatarioOriginale, TestataFatturaNegativa.ClienteFatturazione, TestataFatturaNegativa.IntestatarioOriginale, TestataFatturaNegativa.Valuta, ReturnDetails.ReturnDate, RigaFatto.TipoProdotto, RigaFatto.TipoRiga, If(Prodotto.Codice, ""), RigaFatto.UnitaMisura, RigaPreInCarrello.Quantity, RigaPreInCarrello.Price, RigaFatto.Sconto1, RigaFatto.Sconto2, RigaFatto.Sconto3, RigaFatto.Sconto4, RigaFatto.Sconto5, RigaFatto.Sconto6, RigaFatto.Sconto7, RigaFatto.Sconto8, RigaFatto.Sconto9, RigaFatto.ScontoNC, RigaFatto.Riferimenti, RigaFatto.DataRiferimenti, RigaFatto.CodiceIva, RigaPreInCarrello.Weight, RigaPreInCarrello.Packings, RigaFatto.Capozona, RigaFatto.ProvvigioneCapozona, RigaFatto.Agente, RigaFatto.ProvvigioneAgente, RigaFatto.Negozio, RigaFatto.ProvvigioneNegozio, "", False, RigaFatto.Promozione, RigaFatto.DistintaBase, RigaFatto.Coupon, RigaFatto.Omaggio, False, False, False, False, False, False, RigaFatto.DescrizioneProdotto, RigaFatto.Consorzio, RigaFatto.Associazione, RigaFatto.AreaManager, TestataFatturaNegativa.ScontoPagamento, TestataFatturaNegativa.tipoScontoPag, False, RigaFatto.CentroDiCosto, RigaFatto.VoceDiCosto, RigaFatto.ContoProdotto, TestataFatturaNegativa.Cambio, RigaFatto.kkit, RigaFatto.MegaCons, RigaFatto.Commessa, RigaFatto.UnitaMisura, RigaPreInCarrello.Quantity, RigaPreInCarrello.Price, RigaFatto.EsenteConai, MadeIn_Salvato, OriPref_Salvato, 0, True) > 0) Then Throw New Exception("er_InserisciRigaFatturaVendita_" & TestataFatturaNegativa.Chiave & "_" & Prodotto.Codice)
            Next

            ' The number counter is advanced only after all rows are in. The year passed is the
            ' first four characters of the delivery note date as text; if they are not numeric,
            ' CInt throws and the return fails.
            If Not FunzioniPegasoWeb.SettaContatoreNumeroDoc(DBData, DBDataTran, NumDoc, CInt(Trim(CStr(TestataDDTAlValue.DataDDT)).Substring(0, 4)), NumDocProg) Then Throw New Exception("er_SettaContatoreNumeroDoc_" & ChiaveFatturaNegativa)
            ' The header update runs last so it sees every inserted row; it is tagged with the
            ' user name webservice.
            If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(DBData, DBDataTran, TestataFatturaNegativa.Chiave, False, "webservice", True, True, True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & TestataFatturaNegativa.Chiave)

            Return True
        Catch Ex As Exception

            ' Errors are mailed and logged here, and False is returned without a rollback. The
            ' public caller then throws and rolls back the shared transaction.
            If Not IsDebug Then Utility.SendMail("notify.pegaso@company.example", "assistenza@support.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, Ex.Message, True, "Errore WebService ECommerce", Nothing, False, False)
            Utility.LogRecord(Ex, "WebService")

            Return False
        End Try

    End Function


#End Region

End Class
