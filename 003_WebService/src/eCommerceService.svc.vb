' Exposes a per-call WCF service that turns an e-commerce invoice, received as an object or as a
' JSON string, into a sales invoice in the company database through the PWKernel helpers. Both
' public entry points open a plain read connection and a transactional write connection and pass
' them to SendInvoice_OBJ. SendInvoice_OBJ resolves the causal, creates the invoicing client and
' nominee elements with their addresses and financial parameters, then writes the header, each row
' and a final header update. The private helpers catch their own exceptions and report failure as
' a blank, Nothing or False value, and SendInvoice_OBJ turns those values into exceptions so the
' entry point rolls the whole transaction back. Failures are also logged, mailed and stored as a
' request row on a separate connection, so they outlive the rollback.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Configuration
Imports System.IO
Imports System.Web
''' <summary>
''' PerCall gives each request a new instance, so the constructor and InizializzaValori run once per
''' call. Login, Utility and the kernel helpers are therefore never shared between concurrent
''' requests.
''' </summary>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.PerCall)>
Public Class eCommerceService
    Implements IeCommerceService

    ''' <summary>
    ''' Built around Login and used for logging, error mails, date and string validation, number
    ''' counters, fiscal-code checks and currency exchange.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Holds the connection string, company code and SMTP settings read by every method below, and
    ''' is passed to every kernel helper constructor.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' The four kernel helpers are created once per instance from Login. FunzioniMagazzino and
    ''' FunzioniPegasoWeb are instead created inside SendInvoice_OBJ for each invoice.
    ''' </summary>
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniListini As PWKernel.FunzioniListini

    ''' <summary>
    ''' Set to False during initialisation and not changed by any code here, so the error mail in
    ''' each catch block is sent on every failure.
    ''' </summary>
    Private IsDemo As Boolean

    ''' <summary>
    ''' Loads Login from the web config, overrides some of its fields with fixed values, and only
    ''' then builds the kernel helpers, so that they are built from the final Login.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            IsDemo = False

            Login = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(Login)

            'DATI LOGIN DA WEB CONFIG
            Login = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(Login)
            ' CaricaLoginWebConfig is an instance method, so a TelnoVan built on an empty Login
            ' has to exist before the call. Utility is then rebuilt so that it wraps the loaded
            ' Login and not the empty one.
            Login = Utility.CaricaLoginWebConfig(ConfigurationManager.AppSettings)
            Utility = New TelnoVan.TelnoVan(Login)
            ' These assignments come after the config load, so they replace whatever the config
            ' supplied. ValutaAzienda is the currency that SendInvoice_OBJ compares with the
            ' invoice currency when it decides whether an exchange rate is needed.
            Login.validLicense = True

            'DATI FAKE
            Login.ValutaAzienda = "EUR"
            Login.NazioneAzienda = 82
            Login.IVAAzienda = "22"
            Login.SessionID = "ecommerce_srv"

            ' The helpers are constructed only after every Login field is set, so whatever they
            ' take from Login includes the fixed values above.
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniListini = New PWKernel.FunzioniListini(Login)
        Catch ex As Exception
            ' The exception is only logged. The constructor still finishes, and the failure shows
            ' up only in the log and in whichever later call hits the uninitialised field.
            Utility.LogRecord(ex, "WebService-eCommerceService")
        End Try
    End Sub

    Public Sub New()
        Call InizializzaValori()
    End Sub

    ''' <summary>
    ''' Opens and at once closes a connection with the company connection string. Any failure is
    ''' logged, not thrown, so the caller always receives one of the two fixed texts.
    ''' </summary>
    Public Function GetTest(Company As Company) As String Implements IeCommerceService.GetTest
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBData.Close()

            GetTest = "Connession Test OK"
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            GetTest = "Connession Test Failed"
        Finally
            ' Closes the connection when Open succeeded but the exception came before the Close in
            ' the Try block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Entry point for a header the service framework has already deserialised. It returns True
    ''' only when SendInvoice_OBJ succeeded and the commit went through; every other outcome is
    ''' logged and gives False.
    ''' </summary>
    Public Function SendInvoice(Invoice As InvoiceHeader) As Boolean Implements IeCommerceService.SendInvoice
        Dim DBDataRead As New Odbc.OdbcConnection
        ' DBData carries the transaction and every write. DBDataRead has no transaction and is
        ' passed along for the reads that SendInvoice_OBJ and the kernel helpers run beside it.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' SendInvoice_OBJ reports failure as False and does not roll back, so this throw is
            ' what routes a failed invoice into the rollback below.
            If Not SendInvoice_OBJ(DBDataRead, DBData, DBDataTran, Invoice) Then Throw New Exception("er_SendInvoice_OBJ_" & Invoice.Number)

            ' The commit comes only after SendInvoice_OBJ succeeded, so new elements, addresses,
            ' header and rows are kept together or dropped together.
            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()

            SendInvoice = True

        Catch ex As Exception
            ' DBDataTran is still Nothing when the failure happened before BeginTransaction, for
            ' example when a connection could not open, so there is nothing to roll back in that
            ' case.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "WebService-eCommerceService")
            ' SendInvoice_OBJ already mails and logs its own failures before returning False. A
            ' failure inside it therefore gives two mails and two request rows, one from each
            ' level.
            If Not IsDemo Then Utility.SendMail("notify@sender.example", "support@helpdesk.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce Service", Nothing, False, False)

            ' LogRequest uses its own connection and transaction, so this row survives the
            ' rollback above. The invoice is serialised again here and becomes empty text if
            ' serialisation fails.
            LogRequest(Json_WriteFromObject(Invoice), "SendInvoice", ex.Message)
            SendInvoice = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as SendInvoice, but takes the invoice as raw JSON and deserialises it into an
    ''' InvoiceHeader before any connection is opened.
    ''' </summary>
    Public Function SendInvoice_STR(ByVal SerializedInvoice As String) As Boolean Implements IeCommerceService.SendInvoice_STR
        Dim DBDataRead As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            ' String.Concat turns Nothing into an empty string, so a null, empty or
            ' whitespace-only payload raises this error before any parsing.
            If String.Concat(SerializedInvoice, "").Trim = "" Then Throw New Exception("er_SerializedHeader")

            ' The new instance is required because Json_ReadToObject takes the target type from
            ' the object it receives. If the parse fails, the error message carries the whole
            ' payload.
            Dim ObjInvoice As New InvoiceHeader
            If Not Json_ReadToObject(SerializedInvoice, ObjInvoice) Then Throw New Exception("er_Json_ReadToObject_" & SerializedInvoice)

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not SendInvoice_OBJ(DBDataRead, DBData, DBDataTran, ObjInvoice) Then Throw New Exception("er_SendInvoice_OBJ_" & ObjInvoice.Number)

            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()

            SendInvoice_STR = True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "WebService-eCommerceService")
            If Not IsDemo Then Utility.SendMail("notify@sender.example", "support@helpdesk.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce Service", Nothing, False, False)

            ' The payload is logged exactly as received, not serialised again, so JSON that could
            ' not be parsed is still kept.
            LogRequest(SerializedInvoice, "SendInvoice_STR", ex.Message)
            SendInvoice_STR = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Does all the work inside the caller's transaction and returns False on any failure without
    ''' rolling back. The order matters: causal and nation table, then the invoicing client, then
    ''' the nominee (which links to the client's code), then the carrier and the document number,
    ''' then the duplicate check, the credit-note reference and the exchange rate, then the header,
    ''' the rows that need its key, and the final header update.
    ''' </summary>
    Private Function SendInvoice_OBJ(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjFattura As InvoiceHeader) As Boolean
        Try
            ' The causal code comes from the invoice's CausalType. Any type that
            ' RecuperaCausaleDaTipo does not map makes it return Nothing, and the invoice fails
            ' here.
            Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = RecuperaCausaleDaTipo(DBData, DBDataTran, ObjFattura.Causal)
            If String.Concat(ObjCausale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleDaTipo_" & ObjFattura.Causal)

            ' The nation table is loaded once and reused for every nation match below: client,
            ' nominee, address and goods origin. An empty table stops the invoice.
            Dim IdxCodiceNazione As SortedList = FunzioniAnagrafiche.RecuperaHashNazioni(DBData, DBDataTran)
            If IdxCodiceNazione Is Nothing OrElse IdxCodiceNazione.Count <= 0 Then Throw New Exception("er_RecuperaHashNazioni")

            ' CheckEntita fills this by reference with the key of the address it inserts for the
            ' invoicing client.
            Dim KIndirizzo As Integer = 0

            ' The invoicing client is created with no billing-client code and with Nominee.Code as
            ' the comparison code. The new element is therefore always linked to its own generated
            ' code, whether or not the two codes match.
            Dim CodiceIntesta As String = CheckEntita(DBData, DBDataTran, IdxCodiceNazione, ObjFattura.InvoicingClient, ObjFattura.Causal, KIndirizzo, "", ObjFattura.Nominee.Code)
            If String.Concat(CodiceIntesta, "").Trim = "" Then Throw New Exception("er_CheckEntita_" & ObjFattura.InvoicingClient.Code)

            Dim KIndirizzoCont As Integer = 0
            Dim CodiceIntestaCont As String = ""
            ' The bill-of-sale types skip separate nominee handling. Every other causal gets
            ' either a second element or a second address for the nominee.
            If Not (ObjFattura.Causal = CausalType.BillOfSale OrElse ObjFattura.Causal = CausalType.PassiveBillOfSale) Then
                ' When the two codes differ, the nominee becomes its own element linked to
                ' CodiceIntesta. Passing -1 disables the self-link test inside CheckEntita.
                If Not ObjFattura.InvoicingClient.Code = ObjFattura.Nominee.Code Then
                    CodiceIntestaCont = CheckEntita(DBData, DBDataTran, IdxCodiceNazione, ObjFattura.Nominee, ObjFattura.Causal, KIndirizzoCont, CodiceIntesta, -1)
                    If String.Concat(CodiceIntestaCont, "").Trim = "" Then Throw New Exception("er_CheckEntita_" & ObjFattura.Nominee.Code)
                Else
                    ' When the codes are equal, no second element is made. The nominee's address
                    ' is still inserted as a new address of the invoicing client, and its key goes
                    ' into KIndirizzoCont.
                    CodiceIntestaCont = CodiceIntesta
                    If Not CheckIndirizzo(DBData, DBDataTran, IdxCodiceNazione, True, ObjFattura.Nominee, CodiceIntesta, ObjFattura.Nominee.Address, KIndirizzoCont) Then Throw New Exception("er_CheckIndirizzo_" & ObjFattura.Nominee.Address.Code)
                End If
            Else
                ' For a bill of sale, the single address created for the client moves to the
                ' nominee slot, and the invoicing address key becomes 0 in the header.
                CodiceIntestaCont = CodiceIntesta
                KIndirizzoCont = KIndirizzo
                KIndirizzo = 0
            End If

            ' Master data of the nominee element. Its code fills the entity slots of the header
            ' and is passed to CalcolaContiCont, and its AreaManager goes to each row.
            Dim ObjAnanEntita As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceIntestaCont, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.MioIndirizzo, False, False, False, False, False)
            If String.Concat(ObjAnanEntita.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestaCont)

            Dim CodiceVettore As String = ""
            ' The carrier is matched by business name only. When no match is found, or the lookup
            ' fails, CodiceVettore stays blank and the invoice goes on without a carrier; no
            ' carrier element is created.
            If Not String.Concat(ObjFattura.Carrier, "").Trim = "" Then
                CodiceVettore = CheckEntitaVettore(DBData, DBDataTran, ObjFattura.Carrier)
            End If

            Dim PrefissoDoc As String = ""

            ' The document number is a one-letter prefix, the two-digit year and the invoice
            ' number left-padded to five digits. For example, an invoice in a year ending in 25
            ' with Number "42" gives "R" + "25" + "00042" = "R2500042".
            If ObjFattura.Causal = CausalType.BillOfSale OrElse ObjFattura.Causal = CausalType.PassiveBillOfSale Then
                PrefissoDoc = "S"
            Else
                PrefissoDoc = "R"
            End If

            ' Only the two-digit year of Date is kept. When IsDate rejects Date, the current year
            ' is used instead.
            If Utility.IsDate(ObjFattura.Date) Then
                PrefissoDoc += Date.ParseExact(ObjFattura.Date, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yy")
            Else
                PrefissoDoc += Date.Today.ToString("yy")
            End If

            ' PadLeft never truncates, so a Number longer than five characters is kept whole and
            ' the document number grows past eight characters.
            PrefissoDoc = PrefissoDoc & ObjFattura.Number.PadLeft(5, "0")
            Dim Nazionedest As Integer = 0
            ' Finds the first nation, in SortedList key order, whose two-letter prefix or ISO3166
            ' code equals GoodsOrigin. A blank or unmatched GoodsOrigin leaves Nazionedest at 0,
            ' and that 0 is what the header receives.
            For Each ObjNazione As PWKernel.FunzioniAnagrafiche.Nazione In IdxCodiceNazione.Values
                If Not String.Concat(ObjFattura.GoodsOrigin, "").Trim = "" AndAlso (String.Concat(ObjNazione.PrefissoNazione2, "").Trim = String.Concat(ObjFattura.GoodsOrigin, "").Trim OrElse String.Concat(ObjNazione.ISO3166, "").Trim = String.Concat(ObjFattura.GoodsOrigin, "").Trim) Then
                    Nazionedest = ObjNazione.Codice
                    Exit For
                End If
            Next

            ' CheckEsistenzaFattura returns False both when a live invoice already has this number
            ' and when its query fails, so both cases end with this "already registered" error.
            If Not CheckEsistenzaFattura(DBData, DBDataTran, PrefissoDoc, ObjFattura.Date) Then Throw New Exception("er_FatturaGiaRegistrata_" & PrefissoDoc)

            ' Filled only for a credit note that names a reference invoice and a reference type.
            ' It is built with the same prefix, year and padding rules as PrefissoDoc, but from
            ' the reference fields.
            Dim PrefissoDocRif As String = ""

            'Aggiungere Nota di Credito inclusione documento di riferimeno
            If ObjFattura.Causal = CausalType.CreditNote AndAlso Not String.Concat(ObjFattura.InvoiceReference, "").Trim = "" AndAlso Not ObjFattura.InvoiceReferenceType = CausalType.[Nothing] Then
                If ObjFattura.InvoiceReferenceType = CausalType.BillOfSale OrElse ObjFattura.InvoiceReferenceType = CausalType.PassiveBillOfSale Then
                    PrefissoDocRif = "S"
                Else
                    PrefissoDocRif = "R"
                End If

                If Utility.IsDate(ObjFattura.InvoiceReferenceDate) Then
                    PrefissoDocRif += Date.ParseExact(ObjFattura.InvoiceReferenceDate, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yy")
                Else
                    PrefissoDocRif += Date.Today.ToString("yy")
                End If

                ' InvoiceReference is trimmed before padding, so surrounding spaces do not take up
                ' any of the five digit positions.
                PrefissoDocRif = PrefissoDocRif & ObjFattura.InvoiceReference.Trim.PadLeft(5, "0")
            End If

            Dim ObjFatRif As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = Nothing
            Dim NrFatRif As String = ""
            ' The reference invoice must already exist for the reference date. Its key is passed
            ' to the header as text, and a key of zero or less stops the credit note.
            If Not String.Concat(PrefissoDocRif, "").Trim = "" Then
                ObjFatRif = FunzioniFattureVendita.RecuperaTestataFatturaVenditaDaNumero(DBData, DBDataTran, PrefissoDocRif, ObjFattura.InvoiceReferenceDate)
                If ObjFatRif.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVenditaDaNumero_" & PrefissoDocRif)
                NrFatRif = ObjFatRif.Chiave
            End If

            ' Sets the exchange rate to 1 when the invoice currency equals the company currency.
            ' Otherwise CambioValuta fills Cambio by reference for the invoice date, and a zero
            ' rate stops the invoice.
            Dim Cambio As Decimal = Nothing
            If Cambio = 0 Then
                If Not Login.ValutaAzienda = ObjFattura.Value Then
                    Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, ObjFattura.Value, ObjFattura.Date, 1, Cambio)
                    If Cambio = 0 Then Throw New Exception("er_CambioCreaNotaAccreditoDaPremio_Intestatario_" & ObjAnanEntita.Codice)
                Else
                    Cambio = 1
                End If
            End If

            If Cambio = 0 Then Throw New Exception("er_CalcolaCambio")

            Dim ObjAnagraficaClientefatt As New PWKernel.FunzioniElementi.AnagraficaElementi
            ' Master data of the invoicing client, as opposed to the nominee above. It supplies
            ' the consortium lookup and the Consorzio and Associazione values written on each row.
            ObjAnagraficaClientefatt = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceIntesta, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.MioIndirizzo, False, False, False, False, False)
            If String.Concat(ObjAnagraficaClientefatt.Codice, "").Trim = "" Then Throw New Exception("er_Clientefatt_" & CodiceIntesta)

            Dim MegaConsorzio As String = FunzioniElementi.RecuperaMegaConsorzio(DBData, DBDataTran, ObjAnagraficaClientefatt)
            ' Only Nothing is treated as failure; an empty consortium string is accepted and
            ' passed to each row.
            If MegaConsorzio Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & ObjAnagraficaClientefatt.Codice)

            ' These six commission values are declared once, outside the row loop, and are handed
            ' to CalcolaProvvigioni and then to InserisciRigaFatturaVendita for each row; the loop
            ' does not reset them.
            Dim negozio As String = ""
            Dim aliqprov As Decimal = 0.0
            Dim agente As String = ""
            Dim aliqprovage As Decimal = 0.0
            Dim capoz As String = ""
            Dim aliqprovcap As Decimal = 0.0

            ' Creates the invoice header and returns its key, which every row and the final update
            ' use. The nominee code fills the entity slots, CodiceIntesta the invoicing-client
            ' slot, and both address keys are passed along.
            Dim NrFatVen = FunzioniFattureVendita.CreaTestataFatturaVendita(
                DBData, DBDataTran, DBDataRead, PrefissoDoc,
                ObjFattura.Date, ObjAnanEntita.Codice, CodiceIntesta, KIndirizzo, ObjAnanEntita.Codice,
                KIndirizzoCont, ObjCausale.Codice, ObjFattura.PaymentTerm,
                ObjFattura.Value, ObjFattura.AppOfTheGoods1, ObjFattura.AppOfTheGoods2, ObjFattura.DeliveryTerm,
                ObjFattura.ShippingTerm, CodiceVettore, "", 0, 0, 0, ObjFattura.SupportBank, Nazionedest, ObjFattura.PaymentDiscount,
                PWKernel.FunzioniModalitaPagamento.tipoScontoPag.NettoDaPagareImponibile, 0, KIndirizzoCont, ObjFattura.ClientBank, True, False,
                ObjFattura.Date, False, PWKernel.FunzioniFattureVendita.RaggrupaRighe.SeStessoProdotto, "", NrFatRif, "", 0, "", Cambio, False, "")
            ' A key of zero or less means no header was written, so no row may be attempted.
            If NrFatVen <= 0 Then Throw New Exception("er_CreaTestataFatturaVendita_" & PrefissoDoc)

            Dim PFMagazzino As New PWKernel.FunzioniMagazzino(Login)
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            ' The "SR" warehouse must resolve before any row is processed, even when every row is
            ' a free row that will not use it.
            Dim ObjMagazzino As PWKernel.FunzioniMagazzino.Magazzino = PFMagazzino.RecuperaInformazioniMazzino(DBData, DBDataTran, "SR")
            If String.Concat(ObjMagazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_SR")


            Dim ContoRicavi_VR As String = ""
            Dim ContoCosti_VR As String = ""
            Dim ContoMagaz As String = ""
            Dim CodMagazzino As String = ""
            Dim IsSconto As Boolean = False
            Dim MadeIn As String = ""
            Dim OriginePrefEu As PWKernel.FunzioniProdotti.OriginePreferenziale = PWKernel.FunzioniProdotti.OriginePreferenziale.NonSpecificata

            ' An empty Rows collection skips the loop, so the header is still updated and the
            ' invoice is committed with no rows.
            For Each ObjRigaFattura In ObjFattura.Rows

                ' The outputs of CalcolaContiCont and RecuperaMadeInOriPrefEU are reset for each
                ' row, so a row never inherits accounts, origin or warehouse from the row before
                ' it.
                ContoRicavi_VR = ""
                ContoCosti_VR = ""
                ContoMagaz = ""
                MadeIn = ""
                OriginePrefEu = PWKernel.FunzioniProdotti.OriginePreferenziale.NonSpecificata
                CodMagazzino = ObjMagazzino.Codice
                If ObjRigaFattura.RowType = RowType.FreeRow Then CodMagazzino = ""

                ' A product code of "SC01", compared after trimming and without regard to case,
                ' marks the row as a discount row for the account calculation.
                IsSconto = If(String.Concat(ObjRigaFattura.ProductCode, "").Trim.ToUpper = "SC01", True, False)

                ' Fills the revenue, cost and warehouse account codes by reference from the row
                ' type, product, warehouse, causal, free-sample flag, discount flag and nominee. A
                ' False result stops the invoice.
                If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, DBDataTran, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita, ObjRigaFattura.RowType, ContoRicavi_VR, ContoCosti_VR, ContoMagaz, String.Concat(ObjRigaFattura.ProductCode, "").Trim, CodMagazzino, String.Concat(ObjCausale.Codice, "").Trim, ObjRigaFattura.FreeSample, IsSconto, String.Concat(ObjAnanEntita.Codice, "").Trim) Then Throw New Exception("er_CalcolaContiCont_" & ObjRigaFattura.ProductCode)

                'Se ObjRigaFattura.RowType = Classic Ripescare MadeIn e OriginePref secondo la stessa logica di ddt automatici
                If ObjRigaFattura.RowType = RowType.Classic Then
                    ' Read through DBDataRead, outside the write transaction, and only for Classic
                    ' rows. Other row types keep a blank MadeIn and the unspecified preferential
                    ' origin.
                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(DBDataRead, ObjRigaFattura.ProductCode, MadeIn, OriginePrefEu) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & ObjRigaFattura.ProductCode)
                End If

                Dim coniload As String = ""
                ' Maps the invoice VAT code to a fiscal-liability code: "22" to "001", "2" to
                ' "041" and "3" to "008". Any other value, including blank, falls back to "001",
                ' the same as "22".
                Select Case String.Concat(ObjRigaFattura.VATCode, "").Trim
                    Case "22"
                        coniload = "001"
                    Case "2"
                        coniload = "041"
                    Case "3"
                        coniload = "008"
                    Case Else
                        coniload = "001"
                End Select

                Dim Qta As Decimal = ObjRigaFattura.Quantity
                Dim UniM As String = String.Concat(ObjRigaFattura.UnitOfMeasure, "").Trim
                Dim Prezzo As Decimal = ObjRigaFattura.Price
                ' A free row is always written as quantity 1 with no unit of measure, whatever
                ' quantity and unit the request sent.
                If ObjRigaFattura.RowType = RowType.FreeRow Then
                    Qta = 1
                    UniM = ""

                    'Sconto Gestione RDC
                    If String.Concat(ObjRigaFattura.ProductCode, "").Trim.ToUpper = "SC01" Then
                        Dim ObjEsigIvaSc As PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale = FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBData, DBDataTran, coniload)
                        If String.Concat(ObjEsigIvaSc.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & coniload)
                        ' Takes the tax out of the discount price: Prezzo * 100 / (Aliquota +
                        ' 100). For example, 12.20 with Aliquota 22 gives 1220 / 122 = 10.000000,
                        ' rounded to six decimals with midpoints away from zero.
                        Prezzo = Math.Round((Prezzo * 100) / (ObjEsigIvaSc.Aliquota + 100), 6, MidpointRounding.AwayFromZero)
                    End If
                End If

                ' A Classic row without a unit of measure is written as "PZ". Free rows keep the
                ' blank set above.
                If ObjRigaFattura.RowType = RowType.Classic Then
                    If String.Concat(UniM, "").Trim = "" Then
                        UniM = "PZ"
                    End If
                End If

                ' The description goes through ValidateString first. It is then capped at 255
                ' characters and trimmed again, so a cut that ends on spaces leaves fewer than
                ' 255.
                Dim descrizione As String = Utility.ValidateString(ObjRigaFattura.ProductDesc, TelnoVan.TelnoVan.MatchType.DescrizioneRiga)

                If String.Concat(descrizione, "").Trim.Length > 255 Then descrizione = String.Concat(descrizione, "").Trim.Substring(0, 255).Trim

                ' Works the commissions out from the row price, its nine discounts and the nominee
                ' code, filling the six commission values declared before the loop.
                If Not FunzioniListini.CalcolaProvvigioni(DBData, DBDataTran, 0, Prezzo, ObjRigaFattura.Disc01, ObjRigaFattura.Disc02, ObjRigaFattura.Disc03, ObjRigaFattura.Disc04, ObjRigaFattura.Disc05, ObjRigaFattura.Disc06, ObjRigaFattura.Disc07, ObjRigaFattura.Disc08, ObjRigaFattura.Disc09, CodiceIntestaCont, negozio, aliqprov, agente, aliqprovage, capoz, aliqprovcap) Then Throw New Exception("er_CalcolaProvvigioni")
                ' Writes the row under header NrFatVen. UniM, Qta and Prezzo are passed twice, and
                ' a returned key of zero or less stops the invoice.
                If FunzioniFattureVendita.InserisciRigaFatturaVendita(DBDataRead, DBData, DBDataTran, NrFatVen, PrefissoDoc, ObjFattura.Date, 0, 0, 0, 0, ObjCausale.Codice, CodMagazzino, CodiceIntestaCont, CodiceIntesta, CodiceIntestaCont, ObjFattura.Value, 0, "", ObjRigaFattura.RowType, ObjRigaFattura.ProductCode, UniM, Qta, Prezzo, ObjRigaFattura.Disc01, ObjRigaFattura.Disc02, ObjRigaFattura.Disc03, ObjRigaFattura.Disc04, ObjRigaFattura.Disc05, ObjRigaFattura.Disc06, ObjRigaFattura.Disc07, ObjRigaFattura.Disc08, ObjRigaFattura.Disc09, ObjRigaFattura.DiscNC, "", 0, coniload, ObjRigaFattura.Weight, ObjRigaFattura.PackagesNumber,
                                                        negozio, aliqprov, agente, aliqprovage, capoz, aliqprovcap, "", False, 0, "", 0, ObjRigaFattura.FreeSample, False, False,
                                                        False, False, False, False, descrizione, ObjAnagraficaClientefatt.Consorzio, ObjAnagraficaClientefatt.Associazione, ObjAnanEntita.AreaManager, 0, PWKernel.FunzioniModalitaPagamento.tipoScontoPag.NettoDaPagareImponibile, False, ContoCosti_VR, ContoMagaz, ContoRicavi_VR, Cambio, 0, MegaConsorzio, "", UniM, Qta, Prezzo, False, MadeIn, OriginePrefEu, 0, True) <= 0 Then Throw New Exception("er_InserisciRigaFattura_" & ObjRigaFattura.ProductCode)
            Next

            ' Runs once, after every row has been inserted, so whatever it derives from the rows
            ' covers all of them.
            If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(DBData, DBDataTran, NrFatVen, False, "", True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & NrFatVen)

            SendInvoice_OBJ = True
        Catch ex As Exception
            ' The error is mailed and the request is stored here, while the caller's transaction
            ' is still open. The rollback itself is left to the caller.
            If Not IsDemo Then Utility.SendMail("notify@sender.example", "support@helpdesk.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce Service", Nothing, False, False)

            LogRequest(Json_WriteFromObject(ObjFattura), "SendInvoice_OBJ", ex.Message)
            Utility.LogRecord(ex, "WebService-eCommerceService")
            SendInvoice_OBJ = False
        End Try
    End Function

    ''' <summary>
    ''' Maps the causal type to a sales causal code and loads it. Invoice gives "SV", CreditNote
    ''' "SN", BillOfSale "SR" and Expense "SP". On any failure it returns Nothing.
    ''' </summary>
    Private Function RecuperaCausaleDaTipo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal TipoCausale As CausalType) As PWKernel.FunzioniAnagrafiche.CausaleVendita
        Try
            Dim CodiceCausale = ""

            Select Case TipoCausale
                Case CausalType.Invoice
                    CodiceCausale = "SV"
                Case CausalType.CreditNote
                    CodiceCausale = "SN"
                Case CausalType.BillOfSale
                    CodiceCausale = "SR"
                Case CausalType.Expense
                    CodiceCausale = "SP"
                Case Else
                    ' Every other value, including PassiveBillOfSale and Nothing, ends here, and
                    ' the function returns Nothing.
                    Throw New Exception("er_TipoCausale_" & TipoCausale)
            End Select

            Dim ObjCausaleVendita As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, CodiceCausale)
            If String.Concat(ObjCausaleVendita.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CodiceCausale)

            Return ObjCausaleVendita
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the element type text stored on elements. Any type other than the three listed gives
    ''' an empty string, which callers treat as failure.
    ''' </summary>
    Private Function RecuperaTipoElementoDaEnum(ByVal Type As ElementType) As String
        Try
            Select Case Type
                Case ElementType.Association
                    Return "ASSOCIAZIONE"
                Case ElementType.Client
                    Return "CLIENTE"
                Case ElementType.Carrier
                    Return "VETTORE"
                Case Else
                    Throw New Exception("er_ElementType_" & Type)
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the one-letter person code: "G" for Company, "F" for Individual, "P" for TaxCode.
    ''' Any other value gives an empty string.
    ''' </summary>
    Private Function RecuperaTipoPersonaDaEnum(ByVal Type As PersonType) As String
        Try
            Select Case Type
                Case PersonType.Company
                    Return "G"
                Case PersonType.Individual
                    Return "F"
                Case PersonType.TaxCode
                    Return "P"
                Case Else
                    Throw New Exception("er_ElementType_" & Type)
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up an existing element by business name and returns its code, or an empty string when
    ''' none is found or any step fails. It never creates a carrier.
    ''' </summary>
    Private Function CheckEntitaVettore(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal RagioneVettore As String) As String
        Try
            Dim ObjVettEntita As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, RagioneVettore, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.MioIndirizzo, False, False, False, False, "", False)
            If Not String.Concat(ObjVettEntita.Codice, "").Trim = "" Then
                ' Writes the element back with the name exactly as received and every other field
                ' taken from the stored record.
                If Not FunzioniElementi.ModificaElemento(DBData, DBDataTran, ObjVettEntita.Codice, ObjVettEntita.Tipo, RagioneVettore, ObjVettEntita.PartitaIVA, ObjVettEntita.ClienteFatturazione, ObjVettEntita.Persona, ObjVettEntita.Lingua, ObjVettEntita.Nazione, ObjVettEntita.Zona, ObjVettEntita.Valuta, ObjVettEntita.CategoriaAppartenenza, ObjVettEntita.Sigla) Then Throw New Exception("er_ModificaElemento_" & ObjVettEntita.Codice)
                Return ObjVettEntita.Codice
            Else
                Return ""
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Creates or reuses the element for one party of the invoice and returns its code, or an empty
    ''' string on any failure. A new code is generated from the pw_confcodici structure for every
    ''' causal except the bill-of-sale types, which reuse one fixed code. KIndirizzo receives the
    ''' key of the address inserted for the element.
    ''' </summary>
    Private Function CheckEntita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ListaNazioni As SortedList, ByVal ObjElement As Element, ByVal TipoCausale As CausalType, ByRef KIndirizzo As Integer, ByVal CodClieFatt As String, ByVal CodiceIntesEC As Integer) As String
        Try

            ' A carrier with no positive code returns an empty string at once, which
            ' SendInvoice_OBJ treats as failure for the invoicing client.
            If ObjElement.Type = ElementType.Carrier AndAlso ObjElement.Code <= 0 Then Return ""

            Dim NuovoEle As Boolean = False
            Dim Fatturazione As Boolean = False

            Dim Tipo = RecuperaTipoElementoDaEnum(ObjElement.Type)
            If String.Concat(Tipo, "").Trim = "" Then Throw New Exception("er_RecuperaTipoElementoDaEnum_" & ObjElement.Type)

            Dim Persona = RecuperaTipoPersonaDaEnum(ObjElement.PersonType)
            If String.Concat(Persona, "").Trim = "" Then Throw New Exception("er_RecuperaTipoPersonaDaEnum_" & ObjElement.PersonType)

            Dim CodEntita As String = ""
            Dim ObjNazione As PWKernel.FunzioniAnagrafiche.Nazione = Nothing
            ' A blank Nation never matches. The first nation whose two-letter prefix or ISO3166
            ' code equals it is used.
            For Each ObjNazione_ As PWKernel.FunzioniAnagrafiche.Nazione In ListaNazioni.Values
                If Not String.Concat(ObjElement.Nation, "").Trim = "" AndAlso (String.Concat(ObjNazione_.PrefissoNazione2, "").Trim = String.Concat(ObjElement.Nation, "").Trim OrElse String.Concat(ObjNazione_.ISO3166, "").Trim = String.Concat(ObjElement.Nation, "").Trim) Then
                    ObjNazione = ObjNazione_
                    Exit For
                End If
            Next

            ' When nothing matched, ObjNazione is still unset, so this line ends in an exception
            ' either way and the function returns an empty string.
            If ObjNazione.Codice <= 0 Then Throw New Exception("er_ObjNazione_" & ObjElement.Nation)

            ' Sets the code prefix: "R" for clients and "GR" for associations. Both require a
            ' positive Code; other types keep an empty prefix.
            Select Case ObjElement.Type
                Case ElementType.Client
                    If ObjElement.Code <= 0 Then Throw New Exception("er_ObjElement_Code")
                    CodEntita = "R"
                Case ElementType.Association
                    If ObjElement.Code <= 0 Then Throw New Exception("er_ObjElement_Code")
                    CodEntita = "GR"
            End Select


            ' Outside the bill-of-sale types, NuovoEle means a new code must be generated, and
            ' finding that code already in use is an error.
            If Not TipoCausale = CausalType.BillOfSale AndAlso Not TipoCausale = CausalType.PassiveBillOfSale Then
                NuovoEle = True

                ' VAT and fiscal codes are validated against the matched nation only when they are
                ' present; the fiscal-code check also takes the person code.
                If Not String.Concat(ObjElement.VATCode, "").Trim = "" Then
                    If Not Utility.IsPartitaIva(DBData, DBDataTran, ObjElement.VATCode, ObjNazione.Codice) Then Throw New Exception("er_PartitaIva")
                End If

                If Not String.Concat(ObjElement.FiscalCode, "").Trim = "" Then
                    If Not Utility.IsCodeFiscale(DBData, DBDataTran, ObjElement.FiscalCode, ObjNazione.Codice, Persona) Then Throw New Exception("er_CodiceFiscale")
                End If


                ' In an EU nation, a TaxCode person must have a fiscal code, and a company or
                ' individual must have at least a VAT code or a fiscal code.
                If ObjNazione.UE Then

                    Select Case ObjElement.PersonType
                        Case PersonType.TaxCode
                            If String.Concat(ObjElement.FiscalCode, "").Trim = "" Then Throw New Exception("er_CodiceFiscale_" & ObjElement.PersonType & "_" & ObjElement.Code)
                        Case PersonType.Company, PersonType.Individual
                            If String.Concat(ObjElement.VATCode, "").Trim = "" AndAlso String.Concat(ObjElement.FiscalCode, "").Trim = "" Then Throw New Exception("er_CodiceFiscale_PartitaIva_" & ObjElement.PersonType & "_" & ObjElement.Code)
                    End Select

                End If

                ' Only clients get a generated number. Rows for "ECOMMERCE" are read for this
                ' company or for all companies; when there are none, the rows with a blank CODICE
                ' are used and the counter table changes from "ELEMENTO_ECOMMERCE" to "ELEMENTO".
                ' With neither set present, the call fails.
                If ObjElement.Type = ElementType.Client Then
                    Dim strNomeCatEle As String = "ECOMMERCE"
                    Dim strTabEle As String = ""

                    Dim TabCat As DataTable = New DataTable
                    strTabEle = "ELEMENTO_" & strNomeCatEle
                    Dim CodiceStrKey = strNomeCatEle

                    Dim StrLetto = "SELECT * FROM pw_confcodici WHERE (DITTA=? OR DITTA='') AND GRUPPO='ELEMENTO' AND CODICE=? ORDER BY ORDINE"
                    Dim CmdLetto As Odbc.OdbcCommand = New Odbc.OdbcCommand(StrLetto, DBData, DBDataTran)
                    CmdLetto.Parameters.AddWithValue("@DITTA", String.Concat(Login.Azienda, ""))
                    CmdLetto.Parameters.AddWithValue("@CODICE", CodiceStrKey)
                    Dim DaLetto As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(CmdLetto)
                    DaLetto.Fill(TabCat)

                    If TabCat.Rows.Count <= 0 Then
                        StrLetto = "SELECT * FROM pw_confcodici WHERE (DITTA=? OR DITTA='') AND GRUPPO='ELEMENTO' AND CODICE='' ORDER BY ORDINE"
                        CmdLetto = New Odbc.OdbcCommand(StrLetto, DBData, DBDataTran)
                        CmdLetto.Parameters.AddWithValue("@DITTA", String.Concat(Login.Azienda, ""))
                        DaLetto = New Odbc.OdbcDataAdapter(CmdLetto)
                        DaLetto.Fill(TabCat)

                        If TabCat.Rows.Count <= 0 Then
                            Throw New Exception("er_DBTableStrutturaCodici")
                        End If

                        strTabEle = "ELEMENTO"
                    End If

                    ' Only rows with ORDINE 0 add to the code. Other rows are read only as LIKE
                    ' filters by the "NM" branch.
                    For Each DRLetto In TabCat.Rows

                        If Integer.Parse(DRLetto("ORDINE") & "") = 0 Then

                            Select Case DRLetto("TIPO").ToString.ToUpper

                                Case "N", "SN"

                                    ' Takes the next counter value from the chosen table. An ANNO
                                    ' of 0 is passed as -1, and ELEMENTI is passed only when it is
                                    ' not blank. A counter of zero or less stops the call.
                                    Dim Contatore As Integer = 0
                                    If (DRLetto("ELEMENTI") & "").trim <> "" Then

                                        If Not Integer.Parse(DRLetto("ANNO")) = 0 Then
                                            Contatore = Utility.GetNextNumber(DBData, DBDataTran, strTabEle, Login.Azienda, True, True, Integer.Parse(DRLetto("ANNO")), DRLetto("ELEMENTI"), DRLetto("DESCRIZIONE"))
                                        Else
                                            Contatore = Utility.GetNextNumber(DBData, DBDataTran, strTabEle, Login.Azienda, True, True, -1, DRLetto("ELEMENTI"), DRLetto("DESCRIZIONE"))
                                        End If
                                    Else
                                        If Not Integer.Parse(DRLetto("ANNO")) = 0 Then
                                            Contatore = Utility.GetNextNumber(DBData, DBDataTran, strTabEle, Login.Azienda, True, True, Integer.Parse(DRLetto("ANNO")), "", DRLetto("DESCRIZIONE"))
                                        Else
                                            Contatore = Utility.GetNextNumber(DBData, DBDataTran, strTabEle, Login.Azienda, True, True, -1, "", DRLetto("DESCRIZIONE"))
                                        End If
                                    End If

                                    If Contatore <= 0 Then
                                        Throw New Exception("er_RecuperaContatore")
                                    End If

                                    ' With a fixed length, the counter is zero-padded to
                                    ' LUNGHEZZA. For example, prefix "R", counter 123 and
                                    ' LUNGHEZZA 9 give "R000000123"; without a fixed length the
                                    ' result is "R123".
                                    If (DRLetto("LUNGHEZZAFISSA") & "").trim <> "" AndAlso Boolean.Parse(DRLetto("LUNGHEZZAFISSA") & "") Then
                                        CodEntita += Contatore.ToString.PadLeft(DRLetto("LUNGHEZZA"), "0")
                                    Else
                                        CodEntita &= Contatore
                                    End If


                                ' Takes the next number after the highest active code for this
                                ' company that starts with the prefix and contains every "V"
                                ' filter value. For example, with LUNGHEZZA 9 and a highest code
                                ' of "R000000041", the last nine characters parse to 41, and the
                                ' new code is "R000000042".
                                Case "NM"
                                    Dim FiltriTab As String = ""
                                    Dim ValoriFiltro As New List(Of String)
                                    For Each DRFiltro In TabCat.Rows

                                        ' Each "V" row with a non-zero ORDINE adds a CODICE LIKE
                                        ' '%value%' condition, bound in the same order as its
                                        ' placeholder.
                                        If Not Integer.Parse(DRFiltro("ORDINE") & "") = 0 AndAlso DRFiltro("TIPO").ToString.ToUpper = "V" Then
                                            FiltriTab &= " AND CODICE LIKE ?"
                                            ValoriFiltro.Add("%" & (DRFiltro("VALORI") & "").trim & "%")
                                        End If

                                    Next
                                    Dim strSQL As String = "SELECT MAX(CODICE) FROM an_enti WHERE CODICE LIKE ? AND (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?)" & FiltriTab
                                    Dim CmdSQL As Odbc.OdbcCommand = New Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
                                    CmdSQL.Parameters.AddWithValue("@CODICE", CodEntita & "%")
                                    CmdSQL.Parameters.AddWithValue("@DITTA", String.Concat(Login.Azienda, ""))
                                    For IdxFiltro As Integer = 0 To ValoriFiltro.Count - 1
                                        CmdSQL.Parameters.AddWithValue("@FILTRO" & IdxFiltro, ValoriFiltro(IdxFiltro))
                                    Next
                                    Dim vo As Object
                                    Dim CodElemMax As String = ""
                                    vo = CmdSQL.ExecuteScalar
                                    If vo IsNot System.DBNull.Value AndAlso Not vo Is Nothing Then CodElemMax = vo.ToString
                                    Dim NrCod As Integer = 0
                                    Dim StrLungVariab As String = DRLetto("LUNGHEZZA")
                                    ' When no code matches, or the tail is not numeric, NrCod
                                    ' stays 0, so the first code ends in 1.
                                    If CodElemMax.Length > 0 Then Integer.TryParse(CodElemMax.Substring(CodElemMax.Length - StrLungVariab, StrLungVariab), NrCod)

                                    NrCod += 1

                                    CodEntita &= NrCod.ToString.PadLeft(StrLungVariab, "0")

                            End Select
                        End If

                    Next
                End If
            Else
                ' The bill-of-sale types always use the prefix padded to ten characters,
                ' "R000000000" or "GR00000000", so each invoice of these types reuses one element.
                CodEntita = CodEntita.PadRight(10, "0")
            End If

            ' Starts from CodClieFatt as the code the new element is linked to. For the nominee
            ' this is the invoicing client's code; for the invoicing client it is blank and is
            ' replaced below.
            CheckEntita = CodClieFatt

            ' Checks whether the generated or fixed code already exists. Its financial attributes
            ' are reused later by CheckParametriFinanziari.
            Dim ObjAnagraElemEsistente As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, CodEntita, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.MioIndirizzo, False, True, False, False, False)

            If String.Concat(ObjAnagraElemEsistente.Codice, "").Trim = "" Then
                Fatturazione = True
                If NuovoEle Then

                    ' The element links to its own new code when its Code equals CodiceIntesEC.
                    ' Failing that, it also links to itself when there is no link and no
                    ' CodClieFatt, which is always the case for the invoicing client.
                    If Not CodiceIntesEC <= 0 AndAlso ObjElement.Code = CodiceIntesEC Then
                        CheckEntita = String.Concat(CodEntita, "").Trim
                    End If

                    If String.Concat(CheckEntita, "").Trim = "" AndAlso String.Concat(CodClieFatt, "").Trim = "" Then
                        CheckEntita = String.Concat(CodEntita, "").Trim
                    End If

                    ' Inserts the element with the received name, VAT code, fiscal code, person
                    ' code, language and nation, currency "EUR" and the link code chosen above.
                    If Not FunzioniElementi.InserisciElemento(DBData, DBDataTran, CodEntita, Tipo, "", CodEntita, String.Concat(ObjElement.BusinessName, "").Trim, ObjElement.VATCode, ObjElement.FiscalCode, Persona, ObjNazione.CodiceLingua, ObjNazione.Codice, "", "EUR", "", CheckEntita, "", "", "", "", "", "", "", "") Then Throw New Exception("er_InserisciElemento_" & CodEntita)
                Else
                    ' For the bill-of-sale types, the fixed code is created once, with a generic
                    ' name, no VAT or fiscal code and no link. Later invoices find it and skip
                    ' both inserts.
                    If Not FunzioniElementi.InserisciElemento(DBData, DBDataTran, CodEntita, Tipo, "", CodEntita, "Cliente ECommerce Service", "", "", Persona, ObjNazione.CodiceLingua, ObjNazione.Codice, "", "EUR", "", "", "", "", "", "", "", "", "", "") Then Throw New Exception("er_InserisciElemento_" & CodEntita)
                End If
            Else
                ' A newly generated code that already exists stops the call. A bill-of-sale code
                ' that already exists is simply reused.
                If NuovoEle Then Throw New Exception("er_CodiceGiaPresente_" & CodEntita)
            End If

            ' Runs after the insert. It reads the same code structure again and writes the number
            ' just used back to the counter table.
            If ObjElement.Type = ElementType.Client AndAlso NuovoEle Then
                Dim strNomeCatEle As String = "ECOMMERCE"
                Dim strTabEle As String = ""

                Dim TabCat As DataTable = New DataTable
                strTabEle = "ELEMENTO_" & strNomeCatEle
                Dim CodiceStrKey = strNomeCatEle

                Dim StrLetto = "SELECT * FROM pw_confcodici WHERE (DITTA=? OR DITTA='') AND GRUPPO='ELEMENTO' AND CODICE=? ORDER BY ORDINE"
                Dim CmdLetto As Odbc.OdbcCommand = New Odbc.OdbcCommand(StrLetto, DBData, DBDataTran)
                CmdLetto.Parameters.AddWithValue("@DITTA", String.Concat(Login.Azienda, ""))
                CmdLetto.Parameters.AddWithValue("@CODICE", CodiceStrKey)
                Dim DaLetto As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(CmdLetto)
                DaLetto.Fill(TabCat)

                If TabCat.Rows.Count <= 0 Then
                    StrLetto = "SELECT * FROM pw_confcodici WHERE (DITTA=? OR DITTA='') AND GRUPPO='ELEMENTO' AND CODICE='' ORDER BY ORDINE"
                    CmdLetto = New Odbc.OdbcCommand(StrLetto, DBData, DBDataTran)
                    CmdLetto.Parameters.AddWithValue("@DITTA", String.Concat(Login.Azienda, ""))
                    DaLetto = New Odbc.OdbcDataAdapter(CmdLetto)
                    DaLetto.Fill(TabCat)

                    If TabCat.Rows.Count <= 0 Then
                        Throw New Exception("er_DBTableStrutturaCodici")
                    End If

                    strTabEle = "ELEMENTO"
                End If

                For Each DRLetto In TabCat.Rows

                    If Integer.Parse(DRLetto("ORDINE") & "") = 0 Then

                        Dim Tipocont As String = DRLetto("TIPO").ToString.ToUpper

                        Select Case Tipocont

                            Case "N", "SN"
                                Dim NuovoCodInt As Integer = 0

                                ' Strips "R" from the code and parses the rest. For example,
                                ' "R000000123" gives 123, and that number is stored with the same
                                ' ANNO and ELEMENTI rules used when it was read.
                                If Integer.TryParse(String.Concat(CodEntita, "").Trim.Replace("R", ""), NuovoCodInt) AndAlso NuovoCodInt > 0 Then

                                    If (DRLetto("ELEMENTI") & "").trim <> "" Then

                                        If Not Integer.Parse(DRLetto("ANNO")) = 0 Then
                                            If Not Utility.SetNextNumber(DBData, DBDataTran, strTabEle, NuovoCodInt, Login.Azienda, Integer.Parse(DRLetto("ANNO")), DRLetto("ELEMENTI")) Then Throw New Exception("er_SetNextNumber")
                                        Else
                                            If Not Utility.SetNextNumber(DBData, DBDataTran, strTabEle, NuovoCodInt, Login.Azienda, -1, DRLetto("ELEMENTI")) Then Throw New Exception("er_SetNextNumber")
                                        End If
                                    Else
                                        If Not Integer.Parse(DRLetto("ANNO")) = 0 Then
                                            If Not Utility.SetNextNumber(DBData, DBDataTran, strTabEle, NuovoCodInt, Login.Azienda, Integer.Parse(DRLetto("ANNO")), "") Then Throw New Exception("er_SetNextNumber")
                                        Else
                                            If Not Utility.SetNextNumber(DBData, DBDataTran, strTabEle, NuovoCodInt, Login.Azienda, -1, "") Then Throw New Exception("er_SetNextNumber")
                                        End If
                                    End If
                                Else
                                    ' When the code does not give a positive number,
                                    ' SbloccaContatoriElemento is called instead, and a False
                                    ' result stops the call.
                                    If Not FunzioniElementi.SbloccaContatoriElemento(DBData, DBDataTran, False, "SessionID") Then Throw New Exception("er_SbloccaContatoriElemento")
                                End If

                        End Select
                    End If

                Next
            End If

            ' Financial parameters are handled first, then the address, and either failure ends
            ' the call with an empty code.
            If Not CheckParametriFinanziari(DBData, DBDataTran, Fatturazione, NuovoEle, ObjElement, CodEntita, ObjAnagraElemEsistente.AttributiFinanziari, ObjNazione.Codice) Then Throw New Exception("er_CheckParametriFinanziari")
            If Not CheckIndirizzo(DBData, DBDataTran, ListaNazioni, Fatturazione, ObjElement, CodEntita, ObjElement.Address, KIndirizzo) Then Throw New Exception("er_CheckIndirizzo")

            ' Returns the element's own code. The link code worked out above is used only for the
            ' insert.
            CheckEntita = CodEntita
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            ' An empty return is how every caller detects failure; the exception itself goes only
            ' to the log.
            CheckEntita = ""
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new address for CodiceElemento and returns its key through KAddr. It returns False
    ''' when the nation does not match or the insert gives no key. It never looks for an existing
    ''' address.
    ''' </summary>
    Private Function CheckIndirizzo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ListaNazioni As SortedList, ByVal IsNewElement As Boolean, ByVal ObjElement As Element, ByVal CodiceElemento As String, ByVal ObjAddress As AddressStruct, ByRef KAddr As Integer) As Boolean
        Try
            Dim ObjNazione As PWKernel.FunzioniAnagrafiche.Nazione = Nothing
            For Each ObjNazione_ As PWKernel.FunzioniAnagrafiche.Nazione In ListaNazioni.Values
                ' There is no blank guard here, so a blank address nation matches a nation with a
                ' blank prefix or ISO3166 code, if the table has one.
                If String.Concat(ObjNazione_.PrefissoNazione2, "").Trim = String.Concat(ObjAddress.Nation, "").Trim OrElse String.Concat(ObjNazione_.ISO3166, "").Trim = String.Concat(ObjAddress.Nation, "").Trim Then
                    ObjNazione = ObjNazione_
                    Exit For
                End If
            Next

            If ObjNazione.Codice <= 0 Then Throw New Exception("er_ObjNazione_" & ObjAddress.Nation)

            Dim indir As String = ""
            Dim provincia As String = ""

            indir = String.Concat(ObjAddress.Address, "").Trim
            provincia = String.Concat(ObjAddress.Province, "").Trim

            ' A province longer than 20 characters is moved into the address line. For example,
            ' address "A" and a 25-character province become "A, " followed by the province, with
            ' the province left blank.
            If String.Concat(provincia, "").Trim.Length > 20 Then
                indir = String.Concat(indir, "").Trim & ", " & String.Concat(provincia, "").Trim
                provincia = ""
            End If

            'KAddr recuperato byref e integrato per gestire i destinatari facoltativi 
            If String.Concat(CodiceElemento, "").Trim = "R".PadRight(10, "0") Then
                ' The external reference is the element's Code and the address Code joined by an
                ' underscore. For example, 17 and 3 give "17_3".
                KAddr = FunzioniElementi.InserisciIndirizzo(DBData, DBDataTran, CodiceElemento,
                                           String.Concat(ObjElement.BusinessName, "").Trim,
                                    String.Concat(indir, "").Trim,
                                           String.Concat(ObjAddress.CivicNumber, "").Trim,
                                           String.Concat(ObjAddress.City, "").Trim,
                                           String.Concat(provincia, "").Trim,
                                           String.Concat(ObjAddress.ZipCode, "").Trim,
                                           ObjNazione.Codice,
                                           String.Concat(ObjAddress.Phone, "").Trim,
                                           String.Concat(ObjAddress.Fax, "").Trim,
                                           String.Concat(ObjAddress.Mobile, "").Trim,
                                           String.Concat(ObjAddress.WebSite, "").Trim,
                                           "",
                                           String.Concat(ObjAddress.Email, "").Trim,
                                           "",
                                           ObjElement.Code & "_" & ObjAddress.Code, "", "", "",
                                           PWKernel.FunzioniElementi.PrenotazioneSpedizione.NoPrenotazione, "")
                ' A key of zero or less means the address was not stored, and the element check
                ' fails.
                If KAddr <= 0 Then Throw New Exception("er_InserisciIndirizzo_" & ObjAddress.Code)
            Else
                KAddr = FunzioniElementi.InserisciIndirizzo(DBData, DBDataTran, CodiceElemento,
                                           String.Concat(ObjElement.BusinessName, "").Trim,
                                    String.Concat(indir, "").Trim,
                                           String.Concat(ObjAddress.CivicNumber, "").Trim,
                                           String.Concat(ObjAddress.City, "").Trim,
                                           String.Concat(provincia, "").Trim,
                                           String.Concat(ObjAddress.ZipCode, "").Trim,
                                           ObjNazione.Codice,
                                           String.Concat(ObjAddress.Phone, "").Trim,
                                           String.Concat(ObjAddress.Fax, "").Trim,
                                           String.Concat(ObjAddress.Mobile, "").Trim,
                                           String.Concat(ObjAddress.WebSite, "").Trim,
                                           "",
                                           String.Concat(ObjAddress.Email, "").Trim,
                                           "",
                                           ObjElement.Code & "_" & ObjAddress.Code, "", "", "",
                                           PWKernel.FunzioniElementi.PrenotazioneSpedizione.NoPrenotazione, "")

                If KAddr <= 0 Then Throw New Exception("er_InserisciIndirizzo_" & ObjAddress.Code)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True at once, without any work, when IsFatturazione is False. Otherwise it inserts
    ''' default financial parameters when IsNewElement is set or none exist yet, or updates the
    ''' existing ones when the e-invoicing recipient code or PEC changed.
    ''' </summary>
    Private Function CheckParametriFinanziari(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal IsNewElement As Boolean, ByVal IsFatturazione As Boolean, ByVal ObjElement As Element, ByVal CodiceElemento As String, ByVal ParFin As PWKernel.FunzioniElementi.ParametriFinanziari, ByVal Nazione As Integer) As Boolean

        If Not IsFatturazione Then Return True
        Try
            ' The new record has no movement blocks, the summary accounts from
            ' CalcolaContiRiepilogoElemento, and the element's recipient code and PEC; every other
            ' slot is empty or unspecified.
            If IsNewElement OrElse ParFin.Codice <= 0 Then

                Dim TipoEnt = RecuperaTipoElementoDaEnum(ObjElement.Type)
                If String.Concat(TipoEnt, "").Trim = "" Then Throw New Exception("er_TipoEntita")

                ' A single no-block value is passed in every block slot of the insert.
                Dim vobloccomov As New PWKernel.FunzioniElementi.BloccoMovimento(TelnoVan.TelnoVan.TipoBloccoMov.NessunBlocco, TelnoVan.TelnoVan.OrigineBlocco.OrdineManuale)

                Dim cc_categricr As String = ""
                Dim cc_categcosr As String = ""
                Dim cc_magriman As String = ""
                Dim sottocatcc As String = ""
                ' Fills the four account codes by reference from the nation and element type. Its
                ' result is not checked, so any code it leaves blank is inserted blank.
                FunzioniElementi.CalcolaContiRiepilogoElemento(DBData, DBDataTran, Nazione, String.Concat(TipoEnt, "").Trim, cc_categricr, cc_categcosr, cc_magriman, sottocatcc)

                If FunzioniElementi.InserisciParametroFinanziario(DBData, DBDataTran, TipoEnt, CodiceElemento, "", PWKernel.FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "", "", -1, "", "", "", "", "", "", "", Nothing, False, Nothing, False, Nothing, False, cc_categricr, "", "", False, vobloccomov, vobloccomov, vobloccomov,
                                                                      vobloccomov, vobloccomov, vobloccomov, vobloccomov, vobloccomov, vobloccomov, vobloccomov, vobloccomov, vobloccomov, vobloccomov, vobloccomov, Nothing, Nothing, "", "", "", "", PWKernel.FunzioniElementi.FattCentralizzata.NonSpecificata, "", Nothing, "", 0, PWKernel.FunzioniElementi.TipoLiquidazioniProvv.NonDefinito, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, False, PWKernel.FunzioniElementi.PaPr.NONSPEC,
                                                                      ObjElement.RecipientCode, ObjElement.PecEmail, "", "", Nothing, "", "", "", PWKernel.FunzioniElementi.CadenzaLiquidProvv.NonDefinita, PWKernel.FunzioniElementi.EntitaLiquidazione.NESSUNO, "", "", "", "", False, False, Nothing, PWKernel.FunzioniPegasoWeb.TipoSocietà.NonSpecificata, "", "", False, PWKernel.FunzioniContabilita.ModRilevRitenuta.NonSpecificata, "", "", "", "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaClassica, "", False, cc_categcosr, cc_magriman,
                                                                      sottocatcc, "", "", "", PWKernel.FunzioniAnagrafiche.Priorita.NonSpecificata, "", True) <= 0 Then Throw New Exception("er_InserisciParametroFinanziario_" & CodiceElemento)
            Else
                ' Updates only when the recipient code differs, or when the incoming PEC is a
                ' valid e-mail that differs from the stored one. For example, equal recipient
                ' codes and a blank PEC leave the record untouched.
                If Not String.Concat(ParFin.CodDestFatEl, "").Trim = String.Concat(ObjElement.RecipientCode, "").Trim OrElse (Utility.IsEMail(String.Concat(ObjElement.PecEmail, "").Trim) AndAlso Not String.Concat(ParFin.PecDestFatEl, "").Trim = String.Concat(ObjElement.PecEmail, "").Trim) Then

                    ' Each block is rebuilt from its stored type and origin pair, so the update
                    ' writes them back unchanged.
                    Dim BloccoOffVen = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkOffVen, ParFin.OriBlkOffVen)
                    Dim BloccoOrdVen = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkOrdVen, ParFin.OriBlkOrdVen)
                    Dim BloccoAllVen = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkAllVen, ParFin.OriBlkAllVen)
                    Dim BloccoDDTVen = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkDDTVen, ParFin.OriBlkDDTVen)
                    Dim BloccoFatVen = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkFatVen, ParFin.OriBlkFatVen)
                    Dim BloccoFatPro = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkFatPro, ParFin.OriBlkFatPro)
                    Dim BloccoNotCre = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkNotCre, ParFin.OriBlkNotCre)
                    Dim BloccoOrdTer = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkOrdTer, ParFin.OriBlkOrdTer)
                    Dim BloccoOrdAcq = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkOrdAcq, ParFin.OriBlkOrdAcq)
                    Dim BloccoDDTTra = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkDDTTra, ParFin.OriBlkDDTTra)
                    Dim BloccoCnsParRow = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkCnsParRow, ParFin.OriBlkCnsParRow)
                    Dim BloccoCnsParOrd = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkCnsParOrd, ParFin.OriBlkCnsParOrd)
                    Dim BloccoDDTinFat = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkDDTinFat, ParFin.OriBlkDDTinFat)
                    Dim BloccoOrdinDDT = New PWKernel.FunzioniElementi.BloccoMovimento(ParFin.BlkOrdinDDT, ParFin.OriBlkOrdinDDT)

                    ' Every stored value is passed back as it is, except the recipient code and
                    ' PEC, which take the trimmed values from the request.
                    If Not FunzioniElementi.ModificaParametroFinanziario(DBData, DBDataTran, ParFin.Codice, ParFin.ModalitaPagamento, ParFin.ModalitaCalcDataScad, ParFin.ModalitaSpedizione, ParFin.ModalitaConsegna, ParFin.Vettore, ParFin.DaysAntSped, ParFin.IBAN, ParFin.Banca, ParFin.AssoggettamentoFiscale, ParFin.ScontiIncodizionatiSuRighe,
                                                                             ParFin.ListinoVendita, ParFin.ListinoAcquisto, ParFin.ListinoContoLavoro, ParFin.ProvvigioneCapozona,
                                    ParFin.RimuoviProvvCapozona, ParFin.ProvvigioneAgente, ParFin.RimuoviProvvAgente, ParFin.ProvvigioneNegozio, ParFin.RimuoviProvvNegozio,
                                    ParFin.AliasRagioneSocialeContabilita, ParFin.Etichette, ParFin.ContoStandard, ParFin.NonSolvente,
                                                                             BloccoOffVen, BloccoOrdVen, BloccoAllVen, BloccoDDTVen, BloccoFatVen, BloccoFatPro,
                                                                             BloccoNotCre, BloccoOrdTer, BloccoOrdAcq, BloccoDDTTra, BloccoCnsParRow, BloccoCnsParOrd, BloccoDDTinFat, BloccoOrdinDDT, ParFin.ValMinOrd, ParFin.ValMaxOrd, ParFin.NotaBlk, ParFin.NotaImp,
                                    ParFin.Note, ParFin.BancaAppPag, ParFin.FattCentr, ParFin.Assicurazione, ParFin.ValFranchigia, ParFin.CodFornCorr, ParFin.DataObsolescenza, ParFin.TipoLiquidazioneProvv, ParFin.Cig, ParFin.Cup,
                                    ParFin.MeseDaSost1Pag, ParFin.GgDaSost1Pag, ParFin.MeseSost1Pag, ParFin.GgSost1Pag, ParFin.MeseDaSost2Pag, ParFin.GgDaSost2Pag,
                                    ParFin.MeseSost2Pag, ParFin.GgSost2Pag, ParFin.MeseDaSost3Pag, ParFin.GgDaSost3Pag, ParFin.MeseSost3Pag, ParFin.GgSost3Pag, ParFin.ContoContropartita, ParFin.SoggCONAI, ParFin.FattSingolaXClieSped, ParFin.PercentualeAnticipoLiquidProvv, ParFin.GiorniAnticipoLiquidProvv, ParFin.PaPr, String.Concat(ObjElement.RecipientCode, "").Trim, String.Concat(ObjElement.PecEmail, "").Trim,
                                    ParFin.ContrattoFornitura, ParFin.BicSwift, ParFin.DataContratto, ParFin.CodiceAmm, ParFin.CodRitenuta, ParFin.CentroDiCosto, ParFin.CadenzaLiquid, ParFin.EntitaLiquid,
                                    ParFin.VCostoStd, ParFin.RegimeFiscale, ParFin.NumeroREA, ParFin.UfficioREA, ParFin.SocioUnico, ParFin.Liquidazione, ParFin.CapitaleSociale, ParFin.TipoSocieta, ParFin.CausaleAcqDef,
                                    ParFin.CausaleVenDef, ParFin.Dogana, ParFin.ModRilevRitenuta, ParFin.CodElemSost, ParFin.MagaImpegno, ParFin.CodCassa, ParFin.CodEnasarco, ParFin.TipoRigaDefAcq, ParFin.ProdottoDefAcq, ParFin.NonConsiderareScontoIncondizionato, ParFin.ContoRiepilogoA1, ParFin.ContoRiepilogoA2, ParFin.ContoRiepilogoA3, ParFin.DettagliRitiro, ParFin.AspettoBeni1, ParFin.AspettoBeni2, ParFin.Priorita, ParFin.NotaBlkAuto, False) Then Throw New Exception("er_ModificaParametriFinanziari_" & CodiceElemento)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True at the first field that differs between the stored element and the incoming
    ''' one, comparing trimmed text. It returns False when all match, and also when an exception
    ''' occurs.
    ''' </summary>
    Private Function ElementiDiversi(ByVal ObjEntita As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjElement As Element, Nazione As String, Tipo As String, Persona As String) As Boolean

        Try

            If Not String.Concat(ObjElement.BusinessName, "").Trim = String.Concat(ObjEntita.RagioneSociale, "").Trim Then Return True
            If Not String.Concat(ObjElement.FiscalCode, "").Trim = String.Concat(ObjEntita.CodiceFiscale, "").Trim Then Return True
            If Not String.Concat(ObjElement.VATCode, "").Trim = String.Concat(ObjEntita.PartitaIVA, "").Trim Then Return True
            If Not String.Concat(Nazione, "").Trim = String.Concat(ObjEntita.Nazione, "").Trim Then Return True
            If Not String.Concat(Tipo, "").Trim = String.Concat(ObjEntita.Tipo, "").Trim Then Return True
            If Not String.Concat(Persona, "").Trim = String.Concat(ObjEntita.Persona, "").Trim Then Return True

            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True at the first address field that differs, trimmed, from the incoming one. The
    ''' stored description is compared with RagioneSociale. It returns False when everything matches
    ''' or when an exception occurs.
    ''' </summary>
    Private Function IndirizziDiversi(ByVal ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo, JsonIndirizzo As AddressStruct, Nazione As Integer, RagioneSociale As String) As Boolean

        Try
            If Not String.Concat(ObjIndirizzo.Via, "").Trim = String.Concat(JsonIndirizzo.Address, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.Localita, "").Trim = String.Concat(JsonIndirizzo.City, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.Descrizione, "").Trim = String.Concat(RagioneSociale, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.EMail, "").Trim = String.Concat(JsonIndirizzo.Email, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.Fax, "").Trim = String.Concat(JsonIndirizzo.Fax, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.Telefono, "").Trim = String.Concat(JsonIndirizzo.Phone, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.Provincia, "").Trim = String.Concat(JsonIndirizzo.Province, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.SitoWeb, "").Trim = String.Concat(JsonIndirizzo.WebSite, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.CAP, "").Trim = String.Concat(JsonIndirizzo.ZipCode, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.Cellulare, "").Trim = String.Concat(JsonIndirizzo.Mobile, "").Trim Then Return True
            If Not String.Concat(ObjIndirizzo.Civico, "").Trim = String.Concat(JsonIndirizzo.CivicNumber, "").Trim Then Return True
            ' The nation code is an integer, so both sides are compared as text.
            If Not String.Concat(ObjIndirizzo.Nazione, "").Trim = String.Concat(Nazione, "").Trim Then Return True

            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService-eCommerceService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no active invoice for this company has the given number, and False when
    ''' one does or when the query fails.
    ''' </summary>
    Private Function CheckEsistenzaFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal NumeroFattura As String, DataFattura As Integer) As Boolean
        Try
            Dim TotGiaEsiste As Integer

            Dim CmdST As Odbc.OdbcCommand
            Dim StrTmp As String
            StrTmp = "SELECT COUNT(*) FROM dt_fatven_head "
            StrTmp &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            StrTmp &= " AND NUMEROFATTURA LIKE ?"
            ' The date is added only when IsDate accepts it, as a literal after numeric
            ' validation. Otherwise the number alone decides.
            If Utility.IsDate(DataFattura) Then StrTmp &= " AND DATAFATTURA = " & Utility.ValidateString(DataFattura, TelnoVan.TelnoVan.MatchType.StringaNumerica)

            CmdST = Nothing
            ' Works both inside and outside a transaction. SendInvoice_OBJ always passes one.
            If DBDataTran Is Nothing Then
                CmdST = New Odbc.OdbcCommand(StrTmp, DBData)
            Else
                CmdST = New Odbc.OdbcCommand(StrTmp, DBData, DBDataTran)
            End If
            CmdST.Parameters.AddWithValue("@DITTA", String.Concat(Login.Azienda, ""))
            ' The number is passed as the LIKE pattern with no wildcards added, so in practice it
            ' is compared with the whole stored number.
            CmdST.Parameters.AddWithValue("@NUMEROFATTURA", String.Concat(Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.StringaNumerica), ""))
            TotGiaEsiste = CmdST.ExecuteScalar
            ' Any count other than zero means the number is already taken.
            If Not (TotGiaEsiste = 0) Then Return False

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serialises any object with Newtonsoft.Json and returns an empty string if serialisation
    ''' throws. It is used only to store failed requests.
    ''' </summary>
    Private Function Json_WriteFromObject(ByVal Obj As Object) As String
        Try
            Return Newtonsoft.Json.JsonConvert.SerializeObject(Obj)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Deserialises into the runtime type of the object passed in, so Obj must already be an
    ''' instance and not Nothing. On success Obj is replaced by the new object.
    ''' </summary>
    Private Function Json_ReadToObject(ByVal StrJson As String, ByRef Obj As Object) As Boolean
        Try
            Obj = Newtonsoft.Json.JsonConvert.DeserializeObject(StrJson, Obj.GetType)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores a failed request in its own connection and transaction, so the row stays even when
    ''' the caller's invoice transaction is rolled back.
    ''' </summary>
    Private Sub LogRequest(ByVal Json As String, ByVal Metodo As String, ByVal ErrorePW As String)

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim strtmp As String
            ' Only the company, method, JSON and error text are bound. The lock, user, program and
            ' status columns get fixed empty or zero values.
            strtmp = "INSERT INTO ws_request_ecs (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, METODO, JSON, ERROREPW) VALUES "
            strtmp &= "(0, '', '', NULL, '', '', ?, '', ?, ?, ?);"
            Dim cmdst As New Odbc.OdbcCommand(strtmp, DBData, DBDataTran)
            cmdst.Parameters.AddWithValue("@DITTA", String.Concat(Login.Azienda, ""))
            ' Each value goes through ValidateString with the StringaNumerica mode before it is
            ' stored, so the stored JSON and error text may differ from what was received.
            cmdst.Parameters.AddWithValue("@METODO", String.Concat(Utility.ValidateString(String.Concat(Metodo, "").Trim, TelnoVan.TelnoVan.MatchType.StringaNumerica), ""))
            cmdst.Parameters.AddWithValue("@JSON", String.Concat(Utility.ValidateString(String.Concat(Json, "").Trim, TelnoVan.TelnoVan.MatchType.StringaNumerica), ""))
            cmdst.Parameters.AddWithValue("@ERROREPW", String.Concat(Utility.ValidateString(String.Concat(ErrorePW, "").Trim, TelnoVan.TelnoVan.MatchType.StringaNumerica), ""))
            ' Anything other than exactly one inserted row counts as failure and goes to the
            ' fallback below.
            If cmdst.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciErrore Metodo:" & Metodo & " JSON: " & Json & " ErrorePW: " & ErrorePW)

            DBDataTran.Commit()

            DBData.Close()
        Catch Ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(Ex, "WebService-eCommerceService")
            ' When the table insert fails, the method, request and error still reach the general
            ' error log.
            Utility.LogRecord(Metodo, "Richiesta: " & String.Concat(Json, "").Trim & " Errore: " & ErrorePW, TelnoVan.TelnoVan.LogLevel.Errori, "WebService")
        End Try
    End Sub


End Class
