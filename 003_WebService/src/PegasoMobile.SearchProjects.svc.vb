' Returns one page of tickets, shaped as Progetto objects, for the mobile client. The request is
' checked against the login database and the "pw-user" header. Lookup tables are then loaded once:
' the user's arguments and types, colors, icons, users and groups. A query is built from the
' query-string arguments, the optional JSON filters and a resume point taken from the "pw-last-id"
' header. Each ticket row becomes a project with its main activities, attachment count and derived
' tickets as tasks. The key of the last project is sent back in "pw-last-id", so the client can
' ask for the following page.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Net
Imports System.Data.Odbc
Imports TelnoVanWS
Imports System.Web
Imports System.IO
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.PegasoMobile
Imports WebService.FunzioniWS
Imports PWKernel
Imports TelnoVan.Extensions

Partial Public Class PegasoMobile
    Implements IPegasoMobile, IActivityReport, ComplaintPortal.ICommercialComplaintsAPI, HumanResources.IHumanResourcesAPI


#Region "Projects"

    ''' <summary>
    ''' Every failure ends in the Catch block, which returns a null list with the message. Code that
    ''' sets hsc before throwing decides the HTTP status. Otherwise the status comes from the
    ''' exception.
    ''' </summary>
    Function searchProjects(ByVal query As String, ByVal argument As String, ByVal assignedToMe As Boolean, ByVal closed As Boolean, ByVal Filters As String) As GetResult(Of List(Of Progetto)) Implements IPegasoMobile.searchProjects
        Dim result As GetResult(Of List(Of Progetto))
        Dim hsc As HttpStatusCode = HttpStatusCode.OK
        Dim cnProgetti As New OdbcConnection
        Dim cnWeb As New OdbcConnection
        Try

            ' This runs before any connection is opened, so it applies to failed requests too.
            FunzioniWS.InterceptRequest(ctx)

            cnWeb.ConnectionString = Login.DBString
            cnWeb.Open()

            ' The result may be Nothing. In that case no token check against the user happens
            ' below, and the header user is used as is.
            Dim credenzialiMobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(cnWeb, ctx, Login)

            Dim user = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
            ' Appending "" turns a missing header (Nothing) into an empty string, so missing,
            ' empty and blank values all give 400.
            If user Is Nothing OrElse (user & "").Trim = "" Then
                hsc = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If


            'Se le credenziali mobile non sono valide esce, altrimenti assegna i valori della tabella al Login
            If Not credenzialiMobile Is Nothing AndAlso Not credenzialiMobile.Utente.Equals(user, StringComparison.InvariantCultureIgnoreCase) Then
                hsc = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If
            ' Company and group are only replaced when mobile credentials exist. Without them,
            ' Login keeps its current company and group, and only the user changes.
            If Not credenzialiMobile Is Nothing Then
                Login.Azienda = credenzialiMobile.Azienda
                Login.Gruppo = credenzialiMobile.Gruppo
                Login.Utente = credenzialiMobile.Utente
            Else
                Login.Utente = user
            End If
            ' Utility is built only after Login has its final company and user, so later SQL
            ' helpers see those values.
            Utility = New TelnoVan.TelnoVan(Login)

            cnProgetti.ConnectionString = Login.DBAziendaString
            cnProgetti.Open()

            Dim oFunzTicket As New PWKernel.FunzioniTicket(Login)
            Dim oFunzPegWeb As New PWKernel.FunzioniPegasoWeb(Login)

            Dim FunzUtente = Utility.GetFunctions("GestioneTicket")
            Dim ParamUtente = Utility.GetParameters("GestioneTicket")

            Dim GestioneTicketVero As Boolean = False
            ' Boolean.Parse throws on anything other than True/False text. That exception reaches
            ' the Catch block with hsc still OK.
            If FunzUtente.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(FunzUtente("GESTISCITICKET")) Then
                GestioneTicketVero = True
            End If

            Dim listaTipiAttPrinc As New List(Of String)
            ' The list is split on commas, and blank entries are dropped. Entries are not trimmed,
            ' so "A, B" gives "A" and " B". These codes later select the activities shown on each
            ' project.
            If ParamUtente.ContainsKey("TIPIATTPRINC") AndAlso (ParamUtente("TIPIATTPRINC") & "").Trim <> "" Then
                listaTipiAttPrinc = (ParamUtente("TIPIATTPRINC") & "").Trim.Split(","c).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList
            End If

            Dim listaArgomenti As List(Of FunzioniTicket.Argomento) = oFunzTicket.RecuperaArgomentiPerUtenza(cnProgetti, Nothing, user, GestioneTicketVero)
            If listaArgomenti Is Nothing Then
                hsc = HttpStatusCode.InternalServerError
                Throw New Exception("er_ListaArgomenti_" & user)
            End If

            ' ToDictionary throws if two arguments share a Codice, and that fails the whole
            ' request. The same holds for the types below.
            Dim hashArgomenti As Dictionary(Of String, FunzioniTicket.Argomento) = listaArgomenti.ToDictionary(Function(ObjArgmt) ObjArgmt.Codice, Function(ObjArgmt) ObjArgmt)


            Dim listaTipologie As List(Of FunzioniTicket.Tipologia) = oFunzTicket.RecuperaTipologiePerUtenza(cnProgetti, Nothing, user, GestioneTicketVero)
            If listaTipologie Is Nothing Then
                hsc = HttpStatusCode.InternalServerError
                Throw New Exception("er_RecuperaTipologiePerUtenza_" & user)
            End If

            Dim hashTipologie As Dictionary(Of String, FunzioniTicket.Tipologia) = listaTipologie.ToDictionary(Function(ObjTplg) ObjTplg.Codice, Function(ObjTplg) ObjTplg)


            Dim hashColori As New Dictionary(Of Integer, String)
            ' Colors are keyed by their integer code. Add throws on a repeated CODICE, so this
            ' query must return unique codes.
            Dim sqlColori = "SELECT CODICE, CODCOLORE FROM pw_color WHERE " & Utility.SQL_DittaStato(oFunzTicket.UsaDittaNuovo, True, "DITTA")
            Dim ieColori = Utility.GetIEnumerator(cnProgetti, sqlColori)
            If ieColori Is Nothing Then
                hsc = HttpStatusCode.InternalServerError
                Throw New Exception("Error on argument count")
            End If
            While ieColori.MoveNext
                hashColori.Add(ieColori.Current("CODICE"), ieColori.Current("CODCOLORE"))
            End While

            Dim hashIcone As New Dictionary(Of Integer, String)
            ' Icons are looked up by the argument's Icona code. The value stored is the CODSTILE
            ' column.
            Dim sqlIcone = "SELECT * FROM pw_icon_big WHERE " & Utility.SQL_DittaStato(oFunzTicket.UsaDittaNuovo, True, "DITTA")
            Dim ieIcone = Utility.GetIEnumerator(cnProgetti, sqlIcone)
            If ieIcone Is Nothing Then
                hsc = HttpStatusCode.InternalServerError
                Throw New Exception("Error on icon retrieval")
            End If
            While ieIcone.MoveNext
                hashIcone.Add(ieIcone.Current("CODICE"), ieIcone.Current("CODSTILE"))
            End While

            ' Users and groups come from the login database (cnWeb), not the company database.
            ' They are passed to every Progetto built below.
            Dim utenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = oFunzPegWeb.RecuperaHashUtenti(cnWeb)
            If utenti Is Nothing Then
                hsc = HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If
            Dim gruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = oFunzPegWeb.RecuperaHashGruppi(cnWeb)
            If gruppi Is Nothing Then
                hsc = HttpStatusCode.InternalServerError
                Throw New Exception("Error on groups retrieval")
            End If


            Dim utenteConUnderscore As String = Utility.ValidateString((user & "").Trim, TelnoVan.TelnoVan.MatchType.String)
            Dim queryWithUnderscore As String = Utility.ValidateString((query & "").Trim, TelnoVan.TelnoVan.MatchType.String)
            Dim oFiltriProgetto As ProjectFilters = Nothing
            If (Filters.IsNotEmpty) Then
                oFiltriProgetto = CType(Newtonsoft.Json.JsonConvert.DeserializeObject(Filters, GetType(ProjectFilters)), ProjectFilters)
            End If

            ' A missing or non-numeric "pw-last-id" leaves LastId at 0. That means the first page,
            ' with no resume condition.
            Dim LastId As Integer = 0
            Dim savedId As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-last-id")
            Integer.TryParse((savedId & ""), LastId)
            Dim filtriAggiuntiviProgetto As String = ""
            Dim filtroOrderBy As String = ""

            Dim ultimoTicket As New FunzioniTicket.Ticket
            ' Keyset paging: the last ticket of the previous page is reloaded, and only rows that
            ' sort after it are kept. With the default order (priority descending, end date
            ' ascending, key ascending), if the last ticket had priority 3 and key 40, the next
            ' page holds lower priorities, priority 3 with a later end date, or priority 3 with
            ' the same end date and a key above 40.
            If LastId > 0 Then
                ultimoTicket = oFunzTicket.RecuperaTicket(cnProgetti, LastId)
                If Not (ultimoTicket.Chiave > 0) Then
                    hsc = HttpStatusCode.InternalServerError
                    Throw New Exception("Unable to load last project found")
                End If
                filtriAggiuntiviProgetto = " AND (" _
                    & "      PRIORITA < " & ultimoTicket.Priorita _
                    & "   OR (PRIORITA = " & ultimoTicket.Priorita & " AND DATAFINEPREVISTA > " & ultimoTicket.DataFinePrevista & ")" _
                    & "   OR (PRIORITA = " & ultimoTicket.Priorita & " AND DATAFINEPREVISTA = " & ultimoTicket.DataFinePrevista & " AND CHIAVE > " & ultimoTicket.Chiave & ") )"

                ' Only the three listed column names are written into the SQL text. Any other
                ' orderDetail falls back to the default condition.
                If Not oFiltriProgetto Is Nothing AndAlso oFiltriProgetto.orderDetail.IsNotEmpty Then
                    Select Case oFiltriProgetto.orderDetail
                        Case "DATAFINEPREVISTA", "DATAINIZIOPREVISTA", "PRIORITA"
                            filtriAggiuntiviProgetto = " AND (" & oFiltriProgetto.orderDetail
                            ' Ascending is assumed when no direction is sent. Ascending keeps
                            ' values above the last one, and descending keeps values below it.
                            ' Equal values are continued by CHIAVE in ascending order in both
                            ' cases.
                            If Not oFiltriProgetto.orderDirection.HasValue OrElse oFiltriProgetto.orderDirection.Value = TelnoVanWS.TelnoVanWS.OrderDirection.Asc Then
                                filtriAggiuntiviProgetto &= " > "
                            Else
                                filtriAggiuntiviProgetto &= " < "
                            End If
                            Select Case oFiltriProgetto.orderDetail
                                Case "DATAFINEPREVISTA"
                                    filtriAggiuntiviProgetto &= ultimoTicket.DataFinePrevista
                                Case "DATAINIZIOPREVISTA"
                                    filtriAggiuntiviProgetto &= ultimoTicket.DataInizioPrevista
                                Case "PRIORITA"
                                    filtriAggiuntiviProgetto &= ultimoTicket.Priorita
                            End Select
                            filtriAggiuntiviProgetto &= " OR (" & oFiltriProgetto.orderDetail & " = "
                            Select Case oFiltriProgetto.orderDetail
                                Case "DATAFINEPREVISTA"
                                    filtriAggiuntiviProgetto &= ultimoTicket.DataFinePrevista
                                Case "DATAINIZIOPREVISTA"
                                    filtriAggiuntiviProgetto &= ultimoTicket.DataInizioPrevista
                                Case "PRIORITA"
                                    filtriAggiuntiviProgetto &= ultimoTicket.Priorita
                            End Select
                            filtriAggiuntiviProgetto &= " AND CHIAVE > " & ultimoTicket.Chiave & "))"
                        Case Else
                            'order detail non valida, verrà inserita al suo posto la priorità, prendo la condizione di default, così per tutte le priorità uguali verrà preso prima quello con data fine previsto dal più basso e a parità di data fine quello con chiave più bassa
                            filtriAggiuntiviProgetto = " AND (" _
                                & "      PRIORITA < " & ultimoTicket.Priorita _
                                & "   OR (PRIORITA = " & ultimoTicket.Priorita & " AND DATAFINEPREVISTA > " & ultimoTicket.DataFinePrevista & ")" _
                                & "   OR (PRIORITA = " & ultimoTicket.Priorita & " AND DATAFINEPREVISTA = " & ultimoTicket.DataFinePrevista & " AND CHIAVE > " & ultimoTicket.Chiave & ") )"
                    End Select
                Else
                    'se non c'è un ordine specificato nel DTO, inserisco al suo posto la priorità, prendo la condizione di default, così per tutte le priorità uguali verrà preso prima quello con data fine previsto dal più basso e a parità di data fine quello con chiave più bassa
                    filtriAggiuntiviProgetto = " AND (" _
                           & "      PRIORITA < " & ultimoTicket.Priorita _
                           & "   OR (PRIORITA = " & ultimoTicket.Priorita & " AND DATAFINEPREVISTA > " & ultimoTicket.DataFinePrevista & ")" _
                           & "   OR (PRIORITA = " & ultimoTicket.Priorita & " AND DATAFINEPREVISTA = " & ultimoTicket.DataFinePrevista & " AND CHIAVE > " & ultimoTicket.Chiave & ") )"
                End If
            End If
            ' This ORDER BY must match the resume condition built above. If one changes without
            ' the other, rows are skipped or repeated between pages.
            If Not oFiltriProgetto Is Nothing AndAlso oFiltriProgetto.orderDetail.IsNotEmpty Then
                Select Case oFiltriProgetto.orderDetail
                    Case "DATAFINEPREVISTA", "DATAINIZIOPREVISTA", "PRIORITA"
                        filtroOrderBy = " ORDER BY " & oFiltriProgetto.orderDetail
                        If Not oFiltriProgetto.orderDirection.HasValue OrElse oFiltriProgetto.orderDirection.Value = TelnoVanWS.TelnoVanWS.OrderDirection.Asc Then
                            filtroOrderBy &= " ASC"
                        Else
                            filtroOrderBy &= " DESC"
                        End If
                        filtroOrderBy &= ", CHIAVE ASC"
                    Case Else
                        filtroOrderBy = " ORDER BY PRIORITA DESC, DATAFINEPREVISTA ASC, CHIAVE ASC"
                End Select
            Else
                filtroOrderBy = " ORDER BY PRIORITA DESC, DATAFINEPREVISTA ASC, CHIAVE ASC"
            End If


            ' Tickets are limited to the user's arguments and types, and global arguments and
            ' types are excluded. When closed is true, only closed tickets are returned. Otherwise
            ' closed and suspended ones are both left out. With assignedToMe, the user's group
            ' also matches when Login.Gruppo is set. The free-text query is matched against
            ' number, subject and description.
            Dim sql = "SELECT * FROM vl_ticket WHERE " & Utility.SQL_DittaStato(oFunzTicket.UsaDittaNuovo, True, "DITTA") _
                & filtriAggiuntiviProgetto _
                & If((argument & "").Trim <> "", " AND ARGOMENTO = '" & Utility.ValidateString(argument, TelnoVan.TelnoVan.MatchType.String) & "'", "") _
                & " AND ARGOMENTO IN ('" & String.Join("','", listaArgomenti.Select(Function(ObjArgmt) ObjArgmt.Codice).ToList) _
                & "') AND ARGOMENTO NOT IN (SELECT CODICE FROM an_ticket_argo WHERE ISARGOGLOBALE > 0) AND TIPO IN ('" & String.Join("','", listaTipologie.Select(Function(ObjTpg) ObjTpg.Codice).ToList) & "') AND TIPO NOT IN (SELECT CODICE FROM an_ticket_tipologia WHERE ISTIPOGLOBALE > 0)" _
                & If(closed, " AND STATOBASE = " & FunzioniTicket.StatoBaseTicket.Chiuso, " AND STATOBASE NOT IN (" & FunzioniTicket.StatoBaseTicket.Chiuso & "," & FunzioniTicket.StatoBaseTicket.Sospeso & ")") _
                & caricaFiltroUtenteProject(GestioneTicketVero, utenteConUnderscore) _
                & If(assignedToMe, " AND (UTENTEASSEGNATO = '" & utenteConUnderscore & "' " & If(Login.Gruppo <> "", " OR GRUPPOASSEGNATO ='" & Login.Gruppo & "'", "") & ")", "") _
                & If((query & "").Trim <> "", " AND (NUMERO LIKE '%" & queryWithUnderscore & "%' OR OGGETTO LIKE '%" & queryWithUnderscore & "%' OR DESCRIZIONE LIKE '%" & queryWithUnderscore & "%')", "")
            ' The filter's assignedTo only applies when the filter's own assignedToMe is false. A
            ' code starting with "GR" is a group code with the prefix removed, so "GRSALES"
            ' filters GRUPPOASSEGNATO = 'SALES'. Any other code is a user.
            If Not oFiltriProgetto Is Nothing Then
                If Not oFiltriProgetto.assignedToMe AndAlso oFiltriProgetto.assignedTo.HasValue AndAlso oFiltriProgetto.assignedTo.Value.Code.IsNotEmpty Then
                    Dim codiceAssegnato As String = oFiltriProgetto.assignedTo.Value.Code
                    If codiceAssegnato.StartsWith("GR") Then
                        sql &= " AND GRUPPOASSEGNATO ='" & Utility.ValidateString(codiceAssegnato.Trim.Substring(2), TelnoVan.TelnoVan.MatchType.String) & "'"
                    Else
                        sql &= " AND UTENTEASSEGNATO = '" & Utility.ValidateString(codiceAssegnato, TelnoVan.TelnoVan.MatchType.String) & "'"
                    End If
                End If
                If oFiltriProgetto.type.HasValue Then
                    sql &= " AND TIPO = '" & Utility.ValidateString(oFiltriProgetto.type.Value.code, TelnoVan.TelnoVan.MatchType.String) & "'"
                End If
                If Not oFiltriProgetto.status Is Nothing Then
                    sql &= " AND STATOTICKET = '" & Utility.ValidateString(oFiltriProgetto.status.code, TelnoVan.TelnoVan.MatchType.String) & "'"
                End If
            End If

            sql &= filtroOrderBy

            ' Only a positive "pw-max-elements" limits the page. Without it, every matching row is
            ' returned. The offset is always 0, because the resume condition already skips the
            ' earlier pages.
            Dim maxElements As Integer = 0
            Dim savedMaxElements As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            If Integer.TryParse((savedMaxElements & ""), maxElements) AndAlso maxElements > 0 Then
                sql &= " " & Utility.SQL_Paginate(0, maxElements)
            End If

            Dim ieTickets As IEnumerator(Of DataRow) = Utility.GetIEnumerator(cnProgetti, sql)
            ' The failing SQL is logged before the error, because the client only receives the
            ' generic message.
            If ieTickets Is Nothing Then
                Utility.LogRecord("SQL", sql, TelnoVan.TelnoVan.LogLevel.TraceError)
                hsc = HttpStatusCode.InternalServerError
                Throw New Exception("Error on project search")
            End If

            Dim listaProgetti As New List(Of Progetto)
            Dim ticket As New FunzioniTicket.Ticket
            Dim listaAttivitaTicket As ArrayList = Nothing
            Dim listaTasksTicket As List(Of FunzioniTicket.AttivitaTicket) = Nothing
            Dim colore As String = ""
            Dim icona As String = ""
            Dim Argomento As New FunzioniTicket.Argomento
            Dim Tipologia As New FunzioniTicket.Tipologia
            While ieTickets.MoveNext

                ' Each row is turned into a ticket structure from the enumerator's current
                ' position.
                ticket = oFunzTicket.RiempiStrutturaTicket(ieTickets)

                Dim ticketPrec As New FunzioniTicket.Ticket
                ' The originating ticket is loaded only to pass its subject to the project.
                ' Without an origin, a new empty Ticket supplies that value.
                If ticket.TicketOrigine > 0 Then
                    ticketPrec = oFunzTicket.RecuperaTicket(cnProgetti, Nothing, ticket.TicketOrigine)
                    If Not (ticketPrec.Chiave > 0) Then
                        Throw New Exception("er_RecuperaTicket_" & ticket.TicketOrigine)
                    End If
                End If


                ' For the listed ticket itself, an unknown argument or type fails the whole
                ' request. Derived tickets with the same problem are skipped below instead.
                If Not hashArgomenti.TryGetValue(ticket.Argomento, Argomento) OrElse Argomento.Codice = "" Then
                    Utility.LogRecord("ARGO", ticket.Chiave & " -> " & ticket.Argomento, TelnoVan.TelnoVan.LogLevel.Trace_Informative)
                    Throw New Exception("er_ARGOMENTO " & ticket.Argomento)
                End If

                If Not hashTipologie.TryGetValue(ticket.Tipo, Tipologia) OrElse Tipologia.Codice = "" Then
                    Utility.LogRecord("TIPO", ticket.Chiave & " -> " & ticket.Tipo, TelnoVan.TelnoVan.LogLevel.Trace_Informative)
                    Throw New Exception("er_TIPOLOGIA " & ticket.Tipo)
                End If

                ' A color or icon code of zero or less, or one missing from the lookup, gives an
                ' empty string rather than an error.
                If Argomento.Colore <= 0 OrElse Not hashColori.TryGetValue(Argomento.Colore, colore) Then
                    colore = ""
                End If

                If Argomento.Icona <= 0 OrElse Not hashIcone.TryGetValue(Argomento.Icona, icona) Then
                    icona = ""
                End If

                listaAttivitaTicket = oFunzTicket.RecuperaListaAttivitaTicket(cnProgetti, ticket.Chiave)
                If listaAttivitaTicket Is Nothing Then
                    hsc = HttpStatusCode.InternalServerError
                    Throw New Exception("er_RecuperaListaAttivitaTicket_" & ticket.Chiave)
                End If

                ' Only activities whose template is in TIPIATTPRINC are kept. When that parameter
                ' is empty, every project gets an empty task list.
                listaTasksTicket = listaAttivitaTicket.Cast(Of FunzioniTicket.AttivitaTicket) _
                    .Where(Function(ObjA) listaTipiAttPrinc.Contains(ObjA.TemplateAttivita)).ToList


                Dim projectToAdd As New Progetto(ticket, ticketPrec.Oggetto, CalcolaTempoApertura(cnProgetti, Nothing, ticket.DataImmissione), AnalizzaCambiStato(cnProgetti, Nothing, ticket), Argomento, colore, icona, Tipologia, utenti, gruppi, listaTasksTicket)


                ' With UsaDittaNuovo, attachments stored with no company count along with those of
                ' the current company.
                sql = "SELECT COUNT(*) FROM dt_ticket_all WHERE CHIAVETICKET=" & ticket.Chiave
                If oFunzTicket.UsaDittaNuovo Then
                    sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                End If
                Dim oCmdGetCount = New OdbcCommand(sql, cnProgetti)
                Dim countAttach = oCmdGetCount.ExecuteScalar()
                Dim IntValue As Integer = 0
                ' A null, DBNull or non-integer count leaves nrOfAttachments as the constructor
                ' set it.
                If Not countAttach Is Nothing AndAlso countAttach IsNot DBNull.Value AndAlso Integer.TryParse(countAttach, IntValue) Then
                    projectToAdd.nrOfAttachments = Integer.Parse(countAttach)
                End If
                'carico anche i sottoprogetti per avere il numero di task
                Dim listaTicketDerivati As List(Of FunzioniTicket.Ticket) = oFunzTicket.RecuperaListaTicketDerivati(cnProgetti, Nothing, ticket.Chiave)
                ' Derived tickets become the project's tasks. Only those with a known argument and
                ' type are added and counted in nrOfTasks.
                If listaTicketDerivati Is Nothing Then
                    Throw New Exception("er_RecuperaListaTicketDerivati " & ticket.Chiave)
                End If

                For Each ticketDerivato As FunzioniTicket.Ticket In listaTicketDerivati
                    If Not hashArgomenti.TryGetValue(ticketDerivato.Argomento, Argomento) OrElse Argomento.Codice = "" Then
                        'l'argomento non c'è, non analizzo il ticket
                        Continue For
                    End If
                    If Not hashTipologie.TryGetValue(ticketDerivato.Tipo, Tipologia) OrElse Tipologia.Codice = "" Then
                        'il tipo non c'è, non analizzo il ticket
                        Continue For
                    End If
                    projectToAdd.nrOfTasks += 1
                    ' The second level is only counted, with no argument or type check, and its
                    ' count becomes the task's own nrOfTasks.
                    Dim nextLevelTickets As List(Of FunzioniTicket.Ticket) = oFunzTicket.RecuperaListaTicketDerivati(cnProgetti, Nothing, ticketDerivato.Chiave)
                    If nextLevelTickets Is Nothing Then
                        Throw New Exception("er_RecuperaListaTicketDerivati Livello2 " & ticketDerivato.Chiave)
                    End If
                    ' Color and icon are looked up again because Argomento now holds the derived
                    ' ticket's argument.
                    If Argomento.Colore <= 0 OrElse Not hashColori.TryGetValue(Argomento.Colore, colore) Then
                        colore = ""
                    End If

                    If Argomento.Icona <= 0 OrElse Not hashIcone.TryGetValue(Argomento.Icona, icona) Then
                        icona = ""
                    End If
                    Dim projectToAdd2 As New Progetto(ticketDerivato, ticket.Oggetto, CalcolaTempoApertura(cnProgetti, Nothing, ticketDerivato.DataImmissione), AnalizzaCambiStato(cnProgetti, Nothing, ticketDerivato), Argomento, colore, icona, Tipologia, utenti, gruppi)

                    sql = "SELECT COUNT(*) FROM dt_ticket_all WHERE CHIAVETICKET=" & ticketDerivato.Chiave
                    If oFunzTicket.UsaDittaNuovo Then
                        sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                    End If
                    oCmdGetCount = New OdbcCommand(sql, cnProgetti)
                    countAttach = oCmdGetCount.ExecuteScalar()
                    If Not countAttach Is Nothing AndAlso countAttach IsNot DBNull.Value AndAlso Integer.TryParse(countAttach, IntValue) Then
                        projectToAdd2.nrOfAttachments = Integer.Parse(countAttach)
                    End If
                    projectToAdd2.nrOfTasks = nextLevelTickets.Count
                    projectToAdd.tasks.Add(projectToAdd2)

                Next

                listaProgetti.Add(projectToAdd)
            End While

            cnProgetti.Close()
            cnWeb.Close()

            ' The client sends this value back in "pw-last-id" to get the next page. It is 0 when
            ' the page is empty, and a 0 sent back starts again from the first page.
            ctx.OutgoingResponse.Headers("pw-last-id") = If(listaProgetti.Count > 0, listaProgetti(listaProgetti.Count - 1).key, 0)
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            result = New GetResult(Of List(Of Progetto))(listaProgetti)
        Catch ex As Exception
            Log(ex)
            ' A status set in hsc before the throw wins over the one the exception carries.
            ctx.OutgoingResponse.StatusCode = If(hsc = HttpStatusCode.OK, ex.StatusCode(), hsc)
            result = New GetResult(Of List(Of Progetto))(Nothing, ex.Message)
        Finally
            ' This closes the connections when an exception leaves the Try block before its own
            ' Close calls.
            If Not cnProgetti.State = ConnectionState.Closed Then cnProgetti.Close()
            If Not cnWeb.State = ConnectionState.Closed Then cnWeb.Close()
        End Try
        ' result is assigned on both the success path and the error path, so a value is always
        ' returned.
        Return result
    End Function

#End Region

End Class
