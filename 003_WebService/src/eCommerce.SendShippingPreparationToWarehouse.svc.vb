' Exposes two authenticated web operations that send sales preparations to a warehouse service,
' one for a single key and one for a list of keys. Each opens an ODBC connection and a transaction
' per preparation, loads the preparation header, and hands it to the private overload. The private
' overload builds a ShippingPreparationHead from customer, address, carrier and row data. It posts
' that head as JSON to UrlNuovoOrdineTrasgo and, only on an accepted reply, marks the preparation
' as shipped inside the same transaction. The caller commits or rolls back that transaction, so
' the database change and the remote acceptance stay together.
Imports TelnoVanWS

Partial Public Class eCommerce
    Implements TelnoVanWS.eCommerce.IeCommerce

#Region "Dichiarazioni"

    ''' <summary>
    ''' Warehouse helper used by the private overload to resolve the preparation's warehouse record
    ''' and its alias.
    ''' </summary>
    Dim FunzioniMagazzino As PWKernel.FunzioniMagazzino
    ''' <summary>
    ''' Target URL of the POST in the private overload.
    ''' </summary>
    Dim UrlNuovoOrdineTrasgo As String

#End Region

#Region "Metodi"

    ''' <summary>
    ''' Returns True only when the preparation with key KAll was found, accepted by the remote
    ''' service and committed. Every failure, including failed authentication, is mailed (outside
    ''' debug), logged and turned into False.
    ''' </summary>
    Function SendShippingPreparationToWarehouse(ByVal KAll As Integer) As Boolean Implements TelnoVanWS.eCommerce.IeCommerce.SendShippingPreparationToWarehouse

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            'Test authentication
            Dim om As ServiceModel.Web.WebOperationContext = ServiceModel.Web.WebOperationContext.Current
            Dim sCrypt1 As String = om.IncomingRequest.Headers("Crypt1")
            Dim sCrypt2 As String = om.IncomingRequest.Headers("Crypt2")

            ' In debug mode the Crypt1/Crypt2 header check is skipped entirely.
            If IsDebug OrElse CheckAuthentication(sCrypt1, sCrypt2) Then

                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                DBDataTran = DBData.BeginTransaction
                ' The header is read inside the transaction so that the later progress update in
                ' the private overload runs on the same connection and transaction.
                Dim TestataAll As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(DBData, DBDataTran, KAll)
                ' A non-positive Chiave means no preparation was found for KAll.
                If TestataAll.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & KAll)
                ' With three arguments this resolves to the private overload, which returns False
                ' instead of throwing. The False is turned into an exception here so the catch
                ' block rolls back.
                If Not SendShippingPreparationToWarehouse(DBData, DBDataTran, TestataAll) Then Throw New Exception("er_SendShippingPreparationToWarehouse")
                DBDataTran.Commit()
                DBData.Close()
                Return True

            Else
                Throw New Exception("er_SendShippingPreparationToWarehouse_CheckAuthentication")
            End If

        Catch ex As Exception
            If Not IsDebug Then Utility.SendMail("notifiche@cliente.example", "assistenza@fornitore.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            Utility.LogRecord(ex, "WebService")
            ' DBDataTran is Nothing when the failure happened before BeginTransaction, for example
            ' on authentication, so there is nothing to roll back then.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' A State of 0 is ConnectionState.Closed. The connection is closed here on every path
            ' where it is still open, including after an exception.
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the keys that failed, not those that succeeded. For PrepKey {5, 7, 9} where only 7
    ''' fails, 5 and 9 are committed and {7} is returned. An empty input returns an empty list. If
    ''' authentication or the connection fails, the whole PrepKey list is returned as failed.
    ''' </summary>
    Function SendShippingPreparationsToWarehouse(ByVal PrepKey As List(Of Integer)) As List(Of Integer) Implements TelnoVanWS.eCommerce.IeCommerce.SendShippingPreparationsToWarehouse

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim ReturnList As New List(Of Integer)

        Try

            'Test authentication
            Dim om As ServiceModel.Web.WebOperationContext = ServiceModel.Web.WebOperationContext.Current
            Dim sCrypt1 As String = om.IncomingRequest.Headers("Crypt1")
            Dim sCrypt2 As String = om.IncomingRequest.Headers("Crypt2")

            If IsDebug OrElse CheckAuthentication(sCrypt1, sCrypt2) Then

                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                ' Each key gets its own transaction, so one failing preparation is rolled back
                ' without undoing the ones already committed.
                For Each ChiaveLista As Integer In PrepKey
                    Try
                        DBDataTran = DBData.BeginTransaction
                        Dim TestataAll As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(DBData, DBDataTran, ChiaveLista)
                        If TestataAll.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveLista)
                        If Not SendShippingPreparationToWarehouse(DBData, DBDataTran, TestataAll) Then Throw New Exception("er_SendShippingPreparationsToWarehouse_" & ChiaveLista)
                        DBDataTran.Commit()
                    Catch ex As Exception
                        Utility.LogRecord(ex, "WebService")
                        If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
                        ReturnList.Add(ChiaveLista)
                    End Try
                Next
                DBData.Close()
                Return ReturnList
            Else
                Throw New Exception("er_SendShippingPreparationsToWarehouse_CheckAuthentication")
            End If

        Catch ex As Exception
            If Not IsDebug Then Utility.SendMail("notifiche@cliente.example", "assistenza@fornitore.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            Utility.LogRecord(ex, "WebService")
            ' Reaching the outer catch means no key was processed, so every requested key is
            ' reported back as failed.
            Return PrepKey
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds the warehouse payload from ObjAll, posts it, and on success sets the preparation's
    ''' pick progress to sped through DBDataTran. The commit is left to the caller. Any exception is
    ''' mailed (outside debug), logged with the JSON sent so far, and reported as False.
    ''' </summary>
    Private Function SendShippingPreparationToWarehouse(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjAll As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita) As Boolean

        Dim JSonData As String = ""

        Try

            'Header
            Dim ShippingPreparationHead As New TelnoVanWS.eCommerce.ShippingPreparationHead
            ' The nominee is the billing customer, read with all main addresses. A blank Codice is
            ' treated as not found.
            Dim InputData As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, ObjAll.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.tuttiIPrincipali, False, False, False, False, False)
            If (If(InputData.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjAll.ClienteFatturazione)
            Dim Mazzino As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, DBDataTran, ObjAll.Magazzino)
            If (If(Mazzino.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjAll.Magazzino)
            ShippingPreparationHead.WarehouseCode = Mazzino.AliasMagazzino
            ' In debug the warehouse alias is replaced with a fixed code.
            If IsDebug Then ShippingPreparationHead.WarehouseCode = "01"
            ShippingPreparationHead.NomineeCode = InputData.Codice

            Dim Address As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
            ' The first address in the billing customer's list is used as the nominee address. A
            ' null, DBNull or empty list aborts the send.
            If InputData.Indirizzi IsNot Nothing AndAlso InputData.Indirizzi IsNot DBNull.Value AndAlso InputData.Indirizzi.Count > 0 Then
                Address = CType(InputData.Indirizzi.Item(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
            Else
                Throw New Exception("er_IndirizzoFatturazione_" & InputData.Codice)
            End If
            ShippingPreparationHead.NomineeBusinessName = Address.Descrizione
            Dim ShipAddress As New TelnoVanWS.eCommerce.PreparationAddress
            ShipAddress.Address = Address.Via
            ' House number is appended after a comma when present, e.g. Via "Via Roma" and Civico
            ' "12" give "Via Roma, 12". A blank Civico leaves just the street.
            If (If(Address.Civico, "")).Trim <> "" Then ShipAddress.Address = ShipAddress.Address & ", " & Address.Civico
            ShipAddress.City = Address.Localita
            ShipAddress.Province = Address.Provincia
            ShipAddress.ZipCode = Address.CAP
            ShipAddress.Email = Address.EMail
            ShipAddress.Phone = Address.Telefono
            ShippingPreparationHead.NomineeAddress = ShipAddress

            Dim InputDataSped As New PWKernel.FunzioniElementi.AnagraficaElementi
            ' The shipping destination comes from the alternative address when one is set. Its
            ' owning element is then loaded only to confirm it exists. Otherwise the first main
            ' address of the account holder (Intestatario) is used.
            If ObjAll.IndirizzoAlternativo <> "" Then
                Address = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, DBDataTran, ObjAll.IndirizzoAlternativo)
                ' A non-positive Codice means the alternative address was not found.
                If Address.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & ObjAll.IndirizzoAlternativo)
                InputDataSped = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, Address.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SoloIndirizzoPrincipale, False, False, False, False, False)
                If (If(InputDataSped.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Address.Elemento)
            Else
                InputDataSped = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, ObjAll.Intestatario, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.tuttiIPrincipali, False, False, False, False, False)
                If (If(InputDataSped.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjAll.Intestatario)
                If InputDataSped.Indirizzi IsNot Nothing AndAlso InputDataSped.Indirizzi IsNot DBNull.Value AndAlso InputDataSped.Indirizzi.Count > 0 Then
                    Address = CType(InputDataSped.Indirizzi.Item(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                Else
                    Throw New Exception("er_IndirizzoSpedizione_" & InputDataSped.Codice)
                End If
                ' Rejects an address record without a positive Codice even when the list had an
                ' entry.
                If Address.Codice <= 0 Then Throw New Exception("er_IndirizzoSpedizione_" & InputDataSped.Codice)
            End If
            ShippingPreparationHead.ShipClientBusinessName = Address.Descrizione
            ShipAddress = New TelnoVanWS.eCommerce.PreparationAddress
            ShipAddress.Address = Address.Via
            If (If(Address.Civico, "")).Trim <> "" Then ShipAddress.Address = ShipAddress.Address & ", " & Address.Civico
            ShipAddress.City = Address.Localita
            ShipAddress.Province = Address.Provincia
            ShipAddress.ZipCode = Address.CAP
            ShipAddress.Email = Address.EMail
            ShipAddress.Phone = Address.Telefono
            ShippingPreparationHead.ShipClientAddress = ShipAddress
            ShippingPreparationHead.PreparationNumber = (If(ObjAll.NumeroAllestimento, "")).Trim
            ShippingPreparationHead.PreparationDate = ObjAll.DataAllestimento
            ShippingPreparationHead.DeliveryDate = ObjAll.DataConsegna

            Dim CarrierAddress As New TelnoVanWS.eCommerce.CarrierAddress
            ' A carrier is optional. Without one, Carrier, its business name and all carrier
            ' address fields are sent as empty strings rather than left unset.
            If (If(ObjAll.Vettore, "")).Trim <> "" Then
                Dim Vettore As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, ObjAll.Vettore, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.tuttiIPrincipali, False, False, False, False, False)
                If (If(Vettore.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjAll.Vettore)
                ' The "V" marker is sent only when a carrier element was resolved.
                ShippingPreparationHead.Carrier = "V"
                ShippingPreparationHead.CarrierBusinessName = Vettore.RagioneSociale
                ' A carrier with no addresses is still sent, with empty address fields.
                If Vettore.Indirizzi IsNot Nothing AndAlso Vettore.Indirizzi IsNot DBNull.Value AndAlso Vettore.Indirizzi.Count > 0 Then
                    Address = CType(Vettore.Indirizzi.Item(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                    CarrierAddress.Address = Address.Via
                    If (If(Address.Civico, "")).Trim <> "" Then CarrierAddress.Address = CarrierAddress.Address & ", " & Address.Civico
                    CarrierAddress.City = Address.Localita
                    CarrierAddress.Province = Address.Provincia
                Else
                    CarrierAddress.Address = ""
                    CarrierAddress.City = ""
                    CarrierAddress.Province = ""
                End If
                ShippingPreparationHead.CarrierAddress = CarrierAddress
            Else
                ShippingPreparationHead.Carrier = ""
                ShippingPreparationHead.CarrierBusinessName = ""
                CarrierAddress.Address = ""
                CarrierAddress.City = ""
                CarrierAddress.Province = ""
                ShippingPreparationHead.CarrierAddress = CarrierAddress
            End If
            ' MarkValue is always sent as zero from this method.
            ShippingPreparationHead.MarkValue = 0
            ShippingPreparationHead.PackagesNumber = Convert.ToInt32(ObjAll.TotaleColli)
            ShippingPreparationHead.GrossWeight = ObjAll.PesoLordo
            ShippingPreparationHead.NetWeight = ObjAll.PesoNetto
            ShippingPreparationHead.Volume = ObjAll.TotaleVolume
            ShippingPreparationHead.PalletNumber = Convert.ToInt32(ObjAll.Pallet)

            'Rows
            ShippingPreparationHead.Rows = New List(Of TelnoVanWS.eCommerce.ShippingPreparationRow)
            Dim ShippingPreparationRow As New TelnoVanWS.eCommerce.ShippingPreparationRow
            Dim RigaOrd As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
            ' Rows are read by the preparation's Chiave. A null or empty result sends the head
            ' with an empty Rows list rather than failing.
            Dim RigheOrdine As ArrayList = FunzioniAllestimentiVendita.RecuperaRigheAllestimentoVendita(DBData, DBDataTran, ObjAll.Chiave)
            If RigheOrdine IsNot Nothing AndAlso RigheOrdine.Count > 0 Then
                For Each ElementoCorrente In RigheOrdine
                    RigaOrd = CType(ElementoCorrente, PWKernel.FunzioniAllestimentiVendita.RigaAllestimento)
                    ' A new row object is created on each pass so every list entry is a distinct
                    ' instance.
                    ShippingPreparationRow = New TelnoVanWS.eCommerce.ShippingPreparationRow
                    ShippingPreparationRow.RowNumber = RigaOrd.Ordinamento
                    ShippingPreparationRow.ProductCode = RigaOrd.Prodotto
                    ShippingPreparationRow.ProductDescription = RigaOrd.DescrizioneProdotto
                    ShippingPreparationRow.Quantity = RigaOrd.Quantita
                    ShippingPreparationRow.NetWeight = RigaOrd.Peso
                    ' Only net weight is carried per row. Gross weight, volume and pallets are
                    ' sent as zero at row level and given as totals on the head.
                    ShippingPreparationRow.GrossWeight = 0
                    ShippingPreparationRow.Volume = 0
                    ShippingPreparationRow.PalletNumber = 0
                    ' Free-sample rows (Omaggio) are flagged with "O", all others with an empty
                    ' string.
                    If RigaOrd.Omaggio Then
                        ShippingPreparationRow.FreeSample = "O"
                    Else
                        ShippingPreparationRow.FreeSample = ""
                    End If
                    ShippingPreparationHead.Rows.Add(ShippingPreparationRow)
                Next
            End If

            Using HttpClient As New Net.Http.HttpClient()
            ' The client is passed to AggiungiHeaderARichiesta before any request is sent on it.
            AggiungiHeaderARichiesta(HttpClient)

            JSonData = Json_WriteFromObject(ShippingPreparationHead)
            If JSonData = "" Then Throw New Exception("er_ConvertToJSON_Allestimento")
            ' The JSON text produced above is passed through Json_WriteFromObject a second time,
            ' and that second result is what gets posted and logged.
            JSonData = Json_WriteFromObject(JSonData)
            If JSonData = "" Then Throw New Exception("er_ConvertToJSON_JsonData")

            Dim responseTask = HttpClient.PostAsync(UrlNuovoOrdineTrasgo, New Net.Http.StringContent(JSonData, System.Text.Encoding.UTF8, "application/json"))
            ' Result blocks until the POST completes, so the operation stays synchronous within
            ' the open transaction.
            Using response As Net.Http.HttpResponseMessage = responseTask.Result

            ' Only 200 OK and 202 Accepted are treated as delivered. Any other status throws with
            ' the numeric status in the message.
            If response.StatusCode = Net.HttpStatusCode.Accepted OrElse response.StatusCode = Net.HttpStatusCode.OK Then

                Dim responseData As String
                responseData = response.Content.ReadAsStringAsync().Result

                If (If(responseData, "")).Trim = "" Then
                    Throw New Exception("er_responseData")
                Else

                    Dim AllestimentoResult As New TelnoVanWS.eCommerce.BONuovoOrdineResult

                    ' The checks run in order: the body must parse, the remote Esito must be true,
                    ' and only then is the progress set to sped. A failure at any step throws, so
                    ' the caller rolls back and the progress change is never committed without
                    ' remote acceptance.
                    If Not Json_ReadToObject(responseData, AllestimentoResult) Then
                        Throw New Exception("er_Json_ReadToObject_" & responseData)
                    ElseIf Not AllestimentoResult.Esito Then
                        Throw New Exception("er_" & AllestimentoResult.EsitoDescrizione & "_" & ShippingPreparationHead.PreparationNumber)
                    ElseIf Not FunzioniAllestimentiVendita.SettaAvanzamentoPrelievoAllestimentoVendita(DBData, DBDataTran, ObjAll.Chiave, PWKernel.FunzioniMagazzino.AvanzPrelievo.sped) Then
                        Throw New Exception("er_SettaAvanzamentoPrelievoAllestimentoVendita_KALL_" & ObjAll.Chiave)
                    End If

                    ' This return is reached only when Esito is true, so it always returns True
                    ' here.
                    Return AllestimentoResult.Esito
                End If

            Else
                Throw New Exception("er_StatusCode_" & response.StatusCode)
            End If
            End Using
            End Using

        Catch ex As Exception
            If Not IsDebug Then Utility.SendMail("notifiche@cliente.example", "assistenza@fornitore.example", "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True, "Errore WebService ECommerce")
            ' JSonData is still empty if the failure happened before serialization, so the logged
            ' payload can be blank.
            LogRequest(JSonData, "SendShippingPreparationToWarehouse", ex.Message)
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try

    End Function

#End Region

End Class
