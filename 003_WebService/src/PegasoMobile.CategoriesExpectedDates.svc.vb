' Provides two endpoints of the same service class: getCategories lists the ticket types available
' to the calling user, and ChangeExpectedDates rewrites a ticket's expected start and end dates
' inside a transaction and returns the reloaded project. Both validate the request on the master
' connection, require a pw-user header that matches the token user, copy the identity into the
' shared Login and rebuild Utility. Both check whether the user holds the GESTISCITICKET function.
' Errors are logged, and the HTTP status comes from a code chosen before the throw or else from
' the exception, with a null payload. Two nested types define a table lookup with defaulted flags
' and a serializable set of project filters.
Imports System.Drawing.Imaging
Imports System.Net
Imports System.Runtime.Caching
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports TelnoVan.Extensions
Imports PWReport
Imports GestioneOrdiniProduzione
Imports GestioneOrdiniProduzione.FunzioniProgetto
Imports Newtonsoft.Json
Imports PWKernel.FunzioniPegasoWeb
Imports ObnoNo
Imports PWPasswordManager
Imports TelnoVanWS
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.PegasoMobile
Imports VE = TelnoVanWS.ComplaintPortal.ComplaintCreate.ValidationItemEnum.ValidationErrorEnum
Imports PWKernel

Partial Public Class PegasoMobile
    Implements TelnoVanWS.ActivityReport.IActivityReport, TelnoVanWS.PegasoMobile.IPegasoMobile, TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI, TelnoVanWS.HumanResources.IHumanResourcesAPI

    ''' <summary>
    ''' Returns the ticket types the caller may use, widened when the user holds full ticket
    ''' management.
    ''' </summary>
    Public Function getCategories() As GetResult(Of List(Of Tipologia)) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.getCategories

        Dim ConnAz As New Odbc.OdbcConnection
        Dim Conn As New Odbc.OdbcConnection

        Dim StatusCodeReplacement As HttpStatusCode = HttpStatusCode.OK
        Try
            ' The company connection opens before the identity is copied from the token, so it
            ' uses the connection string Login holds at entry.
            ConnAz.ConnectionString = Login.DBAziendaString
            ConnAz.Open()

            Conn.ConnectionString = Login.DBString
            Conn.Open()

            Dim MbAcs As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(Conn, ctx, Login)

            Call FunzioniWS.InterceptRequest(ctx)

            Dim User As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            If IsNothing(User) OrElse String.Equals((User).Trim(), "") Then
                StatusCodeReplacement = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If MbAcs IsNot Nothing Then
                If Not MbAcs.Utente.Equals(User, StringComparison.InvariantCultureIgnoreCase) Then
                    StatusCodeReplacement = HttpStatusCode.BadRequest : Throw New Exception("Token not valid")
                End If
            End If

            If MbAcs IsNot Nothing Then
                Login.Azienda = MbAcs.Azienda
                Login.Gruppo = MbAcs.Gruppo
                Login.Utente = MbAcs.Utente
            Else
                Login.Utente = User
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            Dim FT As New FunzioniTicket(Login)
            ' The ticket statuses are refreshed before the types are read.
            FT.RefreshStati()

            Dim Operazioni As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket", , True)
            Dim GestioneCompletaTicket As Boolean = False
            ' Boolean.Parse throws on any value other than True or False, and that surfaces as an
            ' error with a status taken from the exception.
            If Operazioni.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(Operazioni.Item("GESTISCITICKET")) Then
                GestioneCompletaTicket = True
            End If

            ' The raw header value is passed as the user here, not Login.Utente, and it may differ
            ' from the token user only in letter case.
            Dim objTipologie = FT.RecuperaTipologiePerUtenza(ConnAz, Nothing, User, GestioneCompletaTicket)
            If objTipologie Is Nothing Then
                StatusCodeReplacement = HttpStatusCode.InternalServerError
                Throw New Exception("er_RecuperaTipologiePerUtenza_" & User)
            End If

            Dim Tipologie = objTipologie.Select(Function(T) New Tipologia(T)).ToList

            ConnAz.Close()

            ConnAz.Close()
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of List(Of Tipologia))(Tipologie)

        Catch ex As Exception
            Call Log(ex)
            ' A status set before the throw wins; otherwise the exception's StatusCode supplies
            ' it.
            ctx.OutgoingResponse.StatusCode = If(StatusCodeReplacement = HttpStatusCode.OK, TelnoVanWS.ExceptionExt.StatusCode(ex), StatusCodeReplacement)
            Return New GetResult(Of List(Of Tipologia))(Nothing, ex.Message)

        Finally
            If ConnAz.State <> ConnectionState.Closed Then
                ConnAz.Close()
            End If
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Describes a code/description lookup on a table, with optional extra conditions and company
    ''' filtering.
    ''' </summary>
    Private Structure TableDefinition
        Public DBConnString As String
        Public TableName As String
        Public CodeField As String
        Public DescriptionField As String
        Public OtherConditions As String

        ''' <summary>
        ''' The flags are stored negated, so a default structure with every field False reads as
        ''' OnlyActiveData = True and FilterCompany = True.
        ''' </summary>
        Private _notOnlyActiveData As Boolean
        Private _companyField As String
        Private _notFilterCompany As Boolean

        Public Property OnlyActiveData As Boolean
            Get
                Return Not _notOnlyActiveData
            End Get
            Set(value As Boolean)
                _notOnlyActiveData = Not value
            End Set
        End Property

        Public Property CompanyField As String
            Get
                ' A Nothing field falls back to "DITTA", while an explicitly set empty string is
                ' returned as is.
                Return If(_companyField, "DITTA")
            End Get
            Set(value As String)
                _companyField = value
            End Set
        End Property

        Public Property FilterCompany As Boolean
            Get
                Return Not _notFilterCompany
            End Get
            Set(value As Boolean)
                _notFilterCompany = Not value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Filters for project queries, carrying an assignee, a flag for the caller's own items, a
    ''' type, a status and ordering. The assignee, type and direction are nullable, so they can be
    ''' left unset.
    ''' </summary>
    <DataContract>
    Private Class ProjectFilters
        <DataMember> Public assignedTo As GenericCodeValue(Of String)?
        <DataMember> Public assignedToMe As Boolean
        <DataMember> Public type As Tipologia?
        <DataMember> Public status As Stato
        <DataMember> Public orderDetail As String
        <DataMember> Public orderDirection As TelnoVanWS.TelnoVanWS.OrderDirection?
    End Class

    ''' <summary>
    ''' Rewrites a ticket's expected start and end dates. The caller must hold full management, have
    ''' created the ticket, be the creator's manager, or, for category 9 types, be listed among the
    ''' involved users. A closed ticket is refused.
    ''' </summary>
    Public Function ChangeExpectedDates(obj As OperazioneCambiaDatePrevista) As GetResult(Of Progetto) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.ChangeExpectedDates

        Dim StatusCodeReplacement As HttpStatusCode = HttpStatusCode.OK
        Dim Conn As New Odbc.OdbcConnection
        Dim ConnAz As New Odbc.OdbcConnection
        Dim t As Odbc.OdbcTransaction = Nothing
        Try
            Call FunzioniWS.InterceptRequest(ctx)

            Conn.ConnectionString = Login.DBString
            Conn.Open()

            Dim MbAcs As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(Conn, ctx, Login)

            Dim User As String = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            If IsNothing(User) OrElse String.Equals((User).Trim(), "") Then
                StatusCodeReplacement = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If MbAcs IsNot Nothing Then
                If Not MbAcs.Utente.Equals(User, StringComparison.InvariantCultureIgnoreCase) Then
                    StatusCodeReplacement = HttpStatusCode.BadRequest : Throw New Exception("Token not valid")
                End If
            End If

            If MbAcs IsNot Nothing Then
                Login.Azienda = MbAcs.Azienda
                Login.Gruppo = MbAcs.Gruppo
                Login.Utente = MbAcs.Utente
            Else
                Login.Utente = User
            End If

            ' MinValue marks a date that was not supplied; such a date is later passed on as 0.
            Dim DataPrevistaInizio As DateTime = DateTime.MinValue
            Dim DataPrevistaFine As DateTime = DateTime.MinValue

            If obj.startDate.IsNotEmpty Then
                ' Only a non-empty string is parsed. It must fit the pattern exactly, read with
                ' the current culture and no styles; otherwise the request fails with 400.
                If Not DateTime.TryParseExact(obj.startDate, "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'FFFFFFFK", Nothing, Nothing, DataPrevistaInizio) Then
                    StatusCodeReplacement = HttpStatusCode.BadRequest
                    Throw New Exception("Invalid start date")
                End If
            End If
            If obj.endDate.IsNotEmpty Then
                If Not DateTime.TryParseExact(obj.endDate, "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'FFFFFFFK", Nothing, Nothing, DataPrevistaFine) Then
                    StatusCodeReplacement = HttpStatusCode.BadRequest
                    Throw New Exception("Invalid end date")
                End If
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            ConnAz.ConnectionString = Login.DBAziendaString
            ConnAz.Open()

            ' Every read and the update below share this transaction, so a failure at any step
            ' leaves the ticket unchanged.
            t = ConnAz.BeginTransaction()

            Dim FT As New FunzioniTicket(Login)
            Dim FunzPW As New FunzioniPegasoWeb(Login)

            Dim Operazioni As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket", , True)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", , True)
            Dim GestioneCompletaTicket As Boolean = False
            If Operazioni.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(Operazioni.Item("GESTISCITICKET")) Then
                GestioneCompletaTicket = True
            End If

            Dim objTck As FunzioniTicket.Ticket = FT.RecuperaTicket(ConnAz, t, obj.key)
            ' A key of zero or less from the lookup means no ticket was found.
            If Not objTck.Chiave > 0 Then
                StatusCodeReplacement = HttpStatusCode.NotFound
                Throw New Exception("Project not found")
            End If

            Dim objUsr As StrutturaUtente = FunzPW.RecuperaUtente(Conn, objTck.UtenteImmissione)
            Dim Responsabile As String = objUsr.Responsabile

            Dim ObjTplg As FunzioniTicket.Tipologia = FT.RecuperaTipologia(ConnAz, t, objTck.Tipo)
            ' A type with a blank code is treated as a failure, and the ticket's type code is put
            ' in the message.
            If Trim(ObjTplg.Codice) = "" Then Throw New Exception("er_TipologiaTicket_" & objTck.Tipo)

            ' For category 9 the involved users are split on commas and must match Login.Utente
            ' exactly, including case.
            Dim ControlloAccesso As Boolean = (GestioneCompletaTicket OrElse objTck.UtenteImmissione = Login.Utente OrElse Login.Utente = Responsabile) OrElse
                (ObjTplg.Categoria = 9 AndAlso objTck.UtentiCoinvolti.Split(",").Contains(Login.Utente))
            If Not ControlloAccesso Then
                StatusCodeReplacement = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If
            If objTck.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.Chiuso Then
                StatusCodeReplacement = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied - Project is closed")
            End If

            ' Every other field is passed back from the loaded ticket, with the end date before
            ' the start date. A date that was not supplied is passed as 0 rather than as the
            ' ticket's current value. A return of 0 or less counts as failure.
            If 0 >= FT.ModificaTicket(ConnAz, t, objTck.Chiave, objTck.Priorita, objTck.Argomento, objTck.Tipo, objTck.Oggetto, objTck.Descrizione,
                                                objTck.GruppoAssegnato, objTck.Impianto, objTck.CodiceElemento, objTck.CodiceProdotto, objTck.ChiaveLotto, objTck.Reparto,
                                                objTck.DataAzCorPrev, objTck.DataAzPrevAtt, objTck.ChiaveContrManuten, objTck.ContrManutenEffettuato, objTck.TicketOrigine, objTck.Approvato,
                                                If(DataPrevistaFine.IsValidDate, DataPrevistaFine.ToInt, 0), If(DataPrevistaInizio.IsValidDate, DataPrevistaInizio.ToInt, 0),
                                                objTck.ListaGGLavorativiConfAlert, objTck.Ricorsivo, objTck.OreTeoriche, objTck.OreEffettive, objTck.OreTeoricheDerivate, objTck.OreEffettiveDerivate, objTck.Milestone, objTck.ConteggioOreManuale,
                                                objTck.TipoAvanzamento, 0) Then
                StatusCodeReplacement = HttpStatusCode.InternalServerError
                Throw New Exception("Error date change")
            End If

            ' The user and group tables are needed by recuperaProject to build the returned
            ' project.
            Dim hshUtnt = FunzPW.RecuperaHashUtenti(Conn)
            If hshUtnt Is Nothing Then
                StatusCodeReplacement = HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If
            Dim hshGru = FunzPW.RecuperaHashGruppi(Conn)
            If hshGru Is Nothing Then
                StatusCodeReplacement = HttpStatusCode.InternalServerError
                Throw New Exception("Error on groups retrieval")
            End If

            ' The project is reloaded inside the same transaction, so it reflects the update that
            ' is not yet committed.
            Dim updatedProject = recuperaProject(ConnAz, t, objTck.Chiave, hshUtnt, hshGru)
            If updatedProject Is Nothing Then
                StatusCodeReplacement = HttpStatusCode.InternalServerError
                Throw New Exception("Error on updated status retrieval")
            End If

            ' The commit comes only after the reload succeeds; any earlier exception rolls the
            ' update back.
            t.Commit()
            ConnAz.Close()

            Conn.Close()
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Progetto)(updatedProject)

        Catch ex As Exception
            Call Log(ex)
            ctx.OutgoingResponse.StatusCode = If(StatusCodeReplacement = HttpStatusCode.OK, TelnoVanWS.ExceptionExt.StatusCode(ex), StatusCodeReplacement)
            ' The transaction is Nothing when the failure happened before BeginTransaction, so
            ' there is nothing to roll back then.
            If t IsNot Nothing Then t.Rollback()
            Return New GetResult(Of Progetto)(Nothing, ex.Message)
        Finally
            If ConnAz.State <> ConnectionState.Closed Then
                ConnAz.Close()
            End If
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function

End Class
