' Serves mobile-app requests for the caller's subordinate employee codes, application parameters
' and functions, pop-up configuration and pop-up lookup rows, and company units of measure, plus a
' private helper that sums working hours between a ticket's status changes. Most public methods
' follow one sequence: intercept the request, open the master connection, validate the request to
' get token data, require the pw-user header and match it to the token user, copy the identity
' into the shared Login, rebuild Utility, open the company connection, then query. On failure they
' log, set the HTTP status from a code chosen before the throw or else from the exception, and
' return a null payload with the message. Login and Utility are instance state these methods
' overwrite, and only GetSubordinateEmployees restores the previous values in Finally.
Imports TelnoVanWS.Access
Imports System.Data.Odbc
Imports System.Net
Imports TelnoVanWS
Imports TelnoVanWS.PegasoMobile
Imports System.ServiceModel.Web
Imports PWKernel
Imports PWKernel.FunzioniPegasoWeb
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan
Imports Newtonsoft.Json

Partial Class PegasoMobile

    Implements TelnoVanWS.PegasoMobile.IPegasoMobile

    ''' <summary>
    ''' Walks the ticket's status changes in the order returned, starting from the ticket's entry
    ''' date. For each change it adds the calendar's working hours since the previous change, but
    ''' only when the status being left was not InProgress. For example, with entry at 9:00, a move
    ''' from a non-InProgress status to InProgress at 11:00, and a move out of InProgress at 15:00,
    ''' only the 9:00–11:00 working time is added.
    ''' </summary>
    Private Function AnalizzaCambiStato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjTicket As FunzioniTicket.Ticket) As String

        Dim StrWorkingHours As String
        Try
            Dim FTicket As New FunzioniTicket(Login, Nothing)
            Dim FCalendario As New FunzioniCalendario(Login)
            Dim DataInizio As DateTime = ObjTicket.DataImmissione
            ' Each item's Data closes the interval that began at the previous change, or at
            ' DataImmissione for the first item.
            Dim ListaStati As List(Of FunzioniTicket.AttivitaTicket) = FTicket.RecuperaListaCambiStatoTicket(DBData, DBDataTran, ObjTicket.Chiave)
            Dim amountDatediff As TimeSpan = New TimeSpan()
            For Each status As FunzioniTicket.AttivitaTicket In ListaStati
                Dim periodAmount = FCalendario.RecuperaHHLavorativeTraDateOra(DBData, DBDataTran, DataInizio, status.Data)
                ' An interval counts when the status it ends is not InProgress, so time spent in
                ' progress is excluded.
                If status.StatoTicketOrigine.StatoBase <> FunzioniTicket.StatoBaseTicket.InProgress Then amountDatediff += periodAmount
                ' Moving the start forward keeps the intervals contiguous, and time after the last
                ' change is never added.
                DataInizio = status.Data
            Next

            ' A zero total yields an empty string rather than a formatted zero.
            StrWorkingHours = If(amountDatediff.TotalMinutes > 0, FormatHours(amountDatediff), "")
        Catch ex As Exception
            ' Any failure is logged and also yields an empty string, so callers see the same
            ' result as for a ticket with no counted time.
            Utility.LogRecord(ex, Login.Utente)
            StrWorkingHours = ""
        Finally

        End Try
        Return StrWorkingHours

    End Function

    ''' <summary>
    ''' Returns the employee code linked to the caller followed by every code in that employee's
    ''' subordinate tree, each paired with an empty value.
    ''' </summary>
    Public Function GetSubordinateEmployees() As GetResult(Of List(Of GenericCodeValue(Of String))) Implements IPegasoMobile.GetSubordinateEmployees

        ' Dichiarazioni delle variabili
        Dim RetVal As HttpStatusCode = HttpStatusCode.OK

        Dim DBAziendaData As New OdbcConnection
        Dim DBMasterData As New OdbcConnection

        ' Salvataggio dell'utente precedente
        Dim AutoUser As TelnoVan.TelnoVan.StrutturaLogin = Login
        ' Login and Utility are shared and overwritten below, so both are kept here and restored
        ' in Finally.
        Dim AutoUtility As TelnoVan.TelnoVan = Utility

        Try 'Apro il Try per individuare eventuali errori durante l'esecuzione e poterli loggare

            ' LANCIO IL CODICE PER PREPARARE L'AMBIENTE PER L'ACCESSO
            'INIZIO
            FunzioniWS.InterceptRequest(ctx)

            ' The master connection must be open before ValidaRequest, which reads through it.
            DBMasterData.ConnectionString = Login.DBString
            DBMasterData.Open()

            ' TokenData can be Nothing, in which case the identity comes only from the pw-user
            ' header.
            Dim TokenData As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMasterData, ctx, Login)
            Dim pwUser As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            ' The header is required even when a token is present, and whitespace counts as
            ' missing.
            If pwUser Is Nothing OrElse If(pwUser, "").Trim = "" Then
                RetVal = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            ' The token user and the header must match, ignoring case under the invariant culture;
            ' a mismatch becomes a 400.
            If TokenData IsNot Nothing AndAlso Not TokenData.Utente.Equals(pwUser, StringComparison.InvariantCultureIgnoreCase) Then
                RetVal = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            Dim NM As Int32 = 0

            Dim hdrMaxElements As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            ' A blank or non-numeric header leaves 0, and Math.Max raises a negative value to 0,
            ' so "-5" gives 0 and "20" gives 20.
            If (hdrMaxElements IsNot Nothing AndAlso hdrMaxElements <> "" AndAlso Int32.TryParse(hdrMaxElements, Nothing)) Then
                NM = Math.Max(NM, Int32.Parse(hdrMaxElements))
            End If

            ' With a token, company, group and user all come from it. With only the header, just
            ' the user changes and the company and group already in Login stay.
            If TokenData IsNot Nothing Then
                ' L'utente arriva dal token
                Login.Azienda = TokenData.Azienda
                Login.Gruppo = TokenData.Gruppo
                Login.Utente = TokenData.Utente
            Else
                ' L'utente arriva dall'header
                Login.Utente = pwUser
            End If

            ' Utility is rebuilt after Login changes so it works under the caller's identity.
            Utility = New TelnoVan.TelnoVan(Login)
            ' The company connection string is read only after Login was updated, so it follows
            ' the token's company.
            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()
            Dim FuncHR As New PWKernel.FunzioniHR(Login)
            Dim FuncPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)

            ' A Nothing list is treated as a failure, and only its first element is used as the
            ' caller's employee code.
            Dim lst As ArrayList = FuncPegasoWeb.RecuperaElementiLegatiAUtente(DBMasterData, "", Login.Utente, TipoEleCollegato.eleDipendenti)
            If lst Is Nothing Then Throw New Exception($"er_RecuperaElementiLegatiAUtente_{Login.Utente}")
            Dim UnCodDip As String = If(lst.Count > 0, lst(0), "")

            ' The caller's own code heads the sequence, and it is an empty string when no employee
            ' is linked.
            Dim listaCodiciDipendenti As IEnumerable(Of String) = {UnCodDip}

            ' With a blank code the tree lookup is skipped, so the result holds a single empty
            ' code.
            If Not String.IsNullOrWhiteSpace(UnCodDip) Then
                Dim lista As ArrayList = FuncHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBAziendaData, If(UnCodDip, "").Trim)

                If lista Is Nothing Then Throw New Exception($"er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_{If(UnCodDip, "").Trim}")
                ' Union drops duplicates and keeps the caller's code first, and OfType discards
                ' any non-string items.
                listaCodiciDipendenti = listaCodiciDipendenti.Union(lista.OfType(Of String))
            End If


            Dim result As GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String))) =
                New GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String)))(listaCodiciDipendenti.Select(
                                                                               Function(P) New GenericCodeValue(Of String)(
                                                                                       P, "")).ToList, "")
            Return result


        Catch ex As Exception
            Log(ex)
            ' A status set before the throw takes priority; otherwise the status comes from the
            ' exception's StatusCode extension.
            ctx.OutgoingResponse.StatusCode = If(RetVal = HttpStatusCode.OK, ex.StatusCode, RetVal)
            Return New GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String)))(Nothing, ex.Message)
        Finally

            ' Only connections that are not already closed are closed, since either may have
            ' failed to open.
            If DBAziendaData.State <> System.Data.ConnectionState.Closed Then DBAziendaData.Close()
            If DBMasterData.State <> System.Data.ConnectionState.Closed Then DBMasterData.Close()

            ' Restoring here, including after an exception, keeps the identity set for this
            ' request out of later calls.
            Login = AutoUser
            Utility = AutoUtility

        End Try
    End Function

    ''' <summary>
    ''' Returns the key/value parameters of the given application and group from the master
    ''' database, optionally limited to a comma-separated list of names, after the same identity
    ''' checks as the other endpoints.
    ''' </summary>
    Public Function GetAppParameters(applicaiton As String,
                                     parameterGroup As String,
                                     names As String) As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String))) _
        Implements IPegasoMobile.GetAppParameters

        ' Dichiarazioni delle variabili
        Dim retVal As HttpStatusCode = HttpStatusCode.OK

        Dim DBAziendaData As New OdbcConnection
        Dim DBMasterData As New OdbcConnection

        Try

            FunzioniWS.InterceptRequest(ctx)

            DBMasterData.ConnectionString = Login.DBString
            DBMasterData.Open()

            Dim TokenData As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMasterData, ctx, Login)
            Dim pwUser As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            If pwUser Is Nothing OrElse If(pwUser, "").Trim = "" Then
                retVal = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If TokenData IsNot Nothing AndAlso Not TokenData.Utente.Equals(pwUser, StringComparison.InvariantCultureIgnoreCase) Then
                retVal = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            Dim NM As Int32 = 0

            Dim hdrMaxElements As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            If (hdrMaxElements IsNot Nothing AndAlso hdrMaxElements <> "" AndAlso Int32.TryParse(hdrMaxElements, Nothing)) Then
                NM = Math.Max(NM, Int32.Parse(hdrMaxElements))
            End If

            If TokenData IsNot Nothing Then
                ' L'utente arriva dal token
                Login.Azienda = TokenData.Azienda
                Login.Gruppo = TokenData.Gruppo
                Login.Utente = TokenData.Utente
            Else
                ' L'utente arriva dall'header
                Login.Utente = pwUser
            End If

            Utility = New TelnoVan.TelnoVan(Login)
            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()

            ' A Nothing dictionary raises an error whose message carries the application and
            ' group.
            Dim listaParametri As Dictionary(Of String, String) = Utility.GetParameters(DBMasterData, applicaiton, parameterGroup, True)
            If listaParametri Is Nothing Then Throw New Exception($"Utility.GetParameters_{applicaiton}_{parameterGroup}")

            ' Entries are split on commas and blank ones dropped, but they are not trimmed. For
            ' example, "A, B" yields "A" and " B", and " B" matches only a key with that leading
            ' space.
            Dim restituireSolo = From S As String In If(names, "").Split(","c) Where Not String.IsNullOrWhiteSpace(S)

            ' An empty filter returns every parameter; otherwise a key is kept only when it equals
            ' one of the requested names exactly and case-sensitively.
            Dim Result As GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String))) =
                New GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String)))(
                    (From kvp In listaParametri Where (restituireSolo.Count = 0 OrElse restituireSolo.Contains(kvp.Key))
                    Select New GenericCodeValue(Of String)(kvp.Key, kvp.Value)).ToList, "")

            Return Result

        Catch ex As Exception

            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(retVal = HttpStatusCode.OK, ex.StatusCode, retVal)
            Return New GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String)))(Nothing, ex.Message)

        Finally

            If DBAziendaData.State <> System.Data.ConnectionState.Closed Then DBAziendaData.Close()
            If DBMasterData.State <> System.Data.ConnectionState.Closed Then DBMasterData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Works like GetAppParameters but returns the application functions resolved for the caller's
    ''' company, group and user.
    ''' </summary>
    Public Function GetAppFunctions(applicaiton As String,
                                    functionGroup As String,
                                    names As String) As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String))) _
        Implements IPegasoMobile.GetAppFunctions

        ' Dichiarazioni delle variabili
        Dim retVal As HttpStatusCode = HttpStatusCode.OK

        Dim DBAziendaData As New OdbcConnection
        Dim DBMasterData As New OdbcConnection

        Try
            FunzioniWS.InterceptRequest(ctx)

            DBMasterData.ConnectionString = Login.DBString
            DBMasterData.Open()

            Dim TokenData As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMasterData, ctx, Login)
            Dim pwUser As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            If pwUser Is Nothing OrElse If(pwUser, "").Trim = "" Then
                retVal = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If TokenData IsNot Nothing AndAlso Not TokenData.Utente.Equals(pwUser, StringComparison.InvariantCultureIgnoreCase) Then
                retVal = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            Dim NM As Int32 = 0

            Dim hdrMaxElements As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            If (hdrMaxElements IsNot Nothing AndAlso hdrMaxElements <> "" AndAlso Int32.TryParse(hdrMaxElements, Nothing)) Then
                NM = Math.Max(NM, Int32.Parse(hdrMaxElements))
            End If

            If TokenData IsNot Nothing Then
                ' L'utente arriva dal token
                Login.Azienda = TokenData.Azienda
                Login.Gruppo = TokenData.Gruppo
                Login.Utente = TokenData.Utente
            Else
                ' L'utente arriva dall'header
                Login.Utente = pwUser
            End If

            Utility = New TelnoVan.TelnoVan(Login)
            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()

            ' Company, group and user come from Login as set just above, so with a token the
            ' functions reflect the token's identity.
            Dim listaFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(DBMasterData, Login.Azienda, Login.Gruppo, Login.Utente, applicaiton,
                                                                                      functionGroup, True, False)
            If listaFunzioni Is Nothing Then Throw New Exception($"Utility.GetFunctions_{applicaiton}_{functionGroup}")

            ' The name filter follows the same rules as in GetAppParameters: split on commas,
            ' blanks dropped, no trimming, exact match.
            Dim restituireSolo = From S As String In If(names, "").Split(","c) Where Not String.IsNullOrWhiteSpace(S)

            Dim Result As GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String))) =
                New GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String)))(
                    (From kvp In listaFunzioni Where (restituireSolo.Count = 0 OrElse restituireSolo.Contains(kvp.Key))
                    Select New GenericCodeValue(Of String)(kvp.Key, kvp.Value)).ToList, "")

            Return Result

        Catch ex As Exception

            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(retVal = HttpStatusCode.OK, ex.StatusCode, retVal)
            Return New GetResult(Of List(Of TelnoVanWS.GenericCodeValue(Of String)))(Nothing, ex.Message)

        Finally

            If DBAziendaData.State <> System.Data.ConnectionState.Closed Then DBAziendaData.Close()
            If DBMasterData.State <> System.Data.ConnectionState.Closed Then DBMasterData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Looks up a pop-up configuration by name without any user or token check. The lookup result
    ''' picks the response: Errore gives a null payload with an empty message, Eseguito returns the
    ''' configuration, and any other value raises an error with status 500.
    ''' </summary>
    Public Function getPopUpConfiguration(name As String) As TelnoVanWS.GetResult(Of TelnoVanWS.PegasoPortals.ConfigurazionePopUp) _
        Implements TelnoVanWS.PegasoMobile.IPegasoMobile.getPopUpConfiguration

        ' Dichiarazioni delle variabili
        Dim retVal As HttpStatusCode = HttpStatusCode.OK

        Dim DBMAsterData As New OdbcConnection

        Try

            FunzioniWS.InterceptRequest(ctx)

            Dim conf As New TelnoVanWS.PegasoPortals.ConfigurazionePopUp
            Select Case FunzioniWS.RecuperaConfigurazionePopupApp(name, conf)
                Case TelnoVan.TelnoVan.stResult.Errore
                    retVal = HttpStatusCode.NotFound
                    Return New GetResult(Of TelnoVanWS.PegasoPortals.ConfigurazionePopUp)(Nothing, "")
                Case TelnoVan.TelnoVan.stResult.Eseguito
                    Return New GetResult(Of TelnoVanWS.PegasoPortals.ConfigurazionePopUp)(conf, "")
                Case Else
                    retVal = HttpStatusCode.InternalServerError
                    Throw New Exception("er_RecuperaConfigurazionePopupApp")
            End Select

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(retVal = HttpStatusCode.OK, ex.StatusCode, retVal)
            Return New GetResult(Of TelnoVanWS.PegasoPortals.ConfigurazionePopUp)(Nothing, ex.Message)
        Finally
            If DBMAsterData.State <> System.Data.ConnectionState.Closed Then DBMAsterData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the full pop-up configuration named in the request, builds its SQL from the request
    ''' data, runs it on the database the configuration selects, and returns each row as a
    ''' code/description pair.
    ''' </summary>
    Public Function getPopUpdata(data As TelnoVanWS.PegasoPortals.PopUpStatoDati) As TelnoVanWS.GetResult(Of List(Of GenericCodeValue(Of String))) _
        Implements TelnoVanWS.PegasoMobile.IPegasoMobile.getPopUpdata
        ' Dichiarazioni delle variabili
        Dim retVal As HttpStatusCode = HttpStatusCode.OK

        Dim DBAziendaData As New OdbcConnection
        Dim DBMasterData As New OdbcConnection

        Try
            FunzioniWS.InterceptRequest(ctx)

            DBMasterData.ConnectionString = Login.DBString
            DBMasterData.Open()

            ' Login is not updated from the token here, and no pw-user check is made.
            Dim TokenData As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMasterData, ctx, Login)
            ' FunzioniWS and Utility are rebuilt on the current Login before the configuration
            ' lookup and SQL generation that use them.
            FunzioniWS = New FunzioniAccessiWS(Login)
            Utility = New TelnoVan.TelnoVan(Login)

            ' The master connection is closed early because the remaining work uses only the
            ' database chosen by the configuration.
            DBMasterData.Close()

            Dim conf As New TelnoVanWS.PegasoPortals.ConfigurazionePopUpCompleta
            Select Case FunzioniWS.RecuperaConfigurazionePopupAppCompleta(data.Configurazione, conf)
                Case TelnoVan.TelnoVan.stResult.Errore
                    retVal = HttpStatusCode.NotFound
                    Return New GetResult(Of List(Of GenericCodeValue(Of String)))(Nothing, "No configuration")
                Case TelnoVan.TelnoVan.stResult.Eseguito
                    ' Continua
                Case Else
                    retVal = HttpStatusCode.InternalServerError
                    Throw New Exception("er_RecuperaConfigurazionePopupApp")
            End Select

            ' The SQL comes from the configuration and the request, with data.NumRecord passed as
            ' the row limit.
            Dim qry As String = FunzioniWS.GeneraSqlPopUp(conf, data, data.NumRecord)
            ' The connection string is derived from Login and conf.Database, not from
            ' Login.DBAziendaString.
            DBAziendaData.ConnectionString = TelnoVan.Extensions.DBSelectionExtensions.ConnectionStringFromDBSelection(Login, conf.Database)
            DBAziendaData.Open()
            Dim Retvalue As New List(Of GenericCodeValue(Of String))
            Dim rows As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAziendaData, qry, Nothing)
            While rows.MoveNext
                ' The generated query must expose COD and DESCR columns, which become each pair's
                ' code and value.
                Retvalue.Add(New GenericCodeValue(Of String)(rows.Current("COD"), rows.Current("DESCR")))
            End While
            DBAziendaData.Close()
            Return New GetResult(Of List(Of GenericCodeValue(Of String)))(Retvalue, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(retVal = HttpStatusCode.OK, ex.StatusCode, retVal)
            Return New GetResult(Of List(Of GenericCodeValue(Of String)))(Nothing, ex.Message)
        Finally
            If DBAziendaData.State <> System.Data.ConnectionState.Closed Then DBAziendaData.Close()
            If DBMasterData.State <> System.Data.ConnectionState.Closed Then DBMasterData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the company's units of measure, moving the unit named by the UMNUMERICA company
    ''' parameter to the front of the list.
    ''' </summary>
    Public Function GetUnitsOfMeasure() As GetResult(Of List(Of UnitOfMeasure)) Implements IPegasoMobile.GetUnitsOfMeasure

        ' Dichiarazioni delle variabili
        Dim retVal As HttpStatusCode = HttpStatusCode.OK

        Dim DBAziendaData As New OdbcConnection
        Dim DBMasterData As New OdbcConnection

        Try
            FunzioniWS.InterceptRequest(ctx)
            DBMasterData.ConnectionString = Login.DBString
            DBMasterData.Open()

            Dim TokenData As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMasterData, ctx, Login)
            Dim pwUser As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            If pwUser Is Nothing OrElse If(pwUser, "").Trim = "" Then
                retVal = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If TokenData IsNot Nothing AndAlso Not TokenData.Utente.Equals(pwUser, StringComparison.InvariantCultureIgnoreCase) Then
                retVal = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If TokenData IsNot Nothing Then
                ' L'utente arriva dal token
                Login.Azienda = TokenData.Azienda
                Login.Gruppo = TokenData.Gruppo
                Login.Utente = TokenData.Utente
            Else
                ' L'utente arriva dall'header
                Login.Utente = pwUser
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            Dim FDB As New PWKernel.FunzioniPegasoWeb(Login)
            ' The company parameters are loaded into Login for the company Login now holds, so
            ' they follow the token's company.
            Login.ParametriAziendali = FDB.CreaHashParametriAziendali(DBMasterData, Login.Azienda)

            Dim strUmNumeriche As String = ""
            ' A missing or blank UMNUMERICA leaves the string empty, and then no unit is moved to
            ' the front.
            If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso
                (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "" Then strUmNumeriche = Login.ParametriAziendali("UMNUMERICA")

            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()
            Dim FFunz As New PWKernel.FunzioniAnagrafiche(Login)

            Dim listaUM As List(Of PWKernel.FunzioniAnagrafiche.UnitaMisura) = FFunz.RecuperaListaUnitaMisura(DBAziendaData)
            If listaUM Is Nothing Then Throw New Exception($"er_RecuperaListaUnitaMisura_{Login.Azienda}")

            Dim UnitsOfMeasure As New List(Of UnitOfMeasure)
            For Each um As PWKernel.FunzioniAnagrafiche.UnitaMisura In listaUM
                Dim resp As New UnitOfMeasure
                resp.Code = um.Codice
                ' The description is trimmed, but the code is not, so the match below needs the
                ' stored code to equal the parameter exactly.
                resp.Description = um.Descrizione.Trim
                resp.DecimalRounding = um.DecimaliArrotondamento
                resp.CompanyCode = Login.Azienda
                ' Each matching unit is inserted at index 0, so if several share the code, the
                ' last one read ends up first.
                If strUmNumeriche.IsNotEmpty AndAlso resp.Code = strUmNumeriche Then
                    ' Lo inserisce in cima alla lista
                    UnitsOfMeasure.Insert(0, resp)
                Else
                    UnitsOfMeasure.Add(resp)
                End If
            Next

            Return New GetResult(Of List(Of UnitOfMeasure))(UnitsOfMeasure, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(retVal = HttpStatusCode.OK, ex.StatusCode, retVal)
            Return New GetResult(Of List(Of UnitOfMeasure))(Nothing, ex.Message)
        Finally
            If DBAziendaData.State <> System.Data.ConnectionState.Closed Then DBAziendaData.Close()
            If DBMasterData.State <> System.Data.ConnectionState.Closed Then DBMasterData.Close()
        End Try

    End Function

End Class
