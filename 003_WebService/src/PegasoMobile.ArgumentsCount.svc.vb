' Builds a per-argument ticket count for the calling user. It first checks the request and the
' pw-user header and fills Login with the resolved user. It then loads the ticket arguments and
' types that user may see. One grouped query over vl_ticket gives each argument's total and how
' many are assigned to the user, and each row is paired with colour and icon codes read from
' company tables. Arguments with no counted tickets are appended with zero counts. Any failure
' returns a GetResult carrying the message and an HTTP error status instead of data.
Imports System.Data.Odbc
Imports System.IdentityModel.Tokens
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json.Linq
Imports PWKernel
Imports TelnoVan
Imports TelnoVanWS
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources
Imports WebService.PegasoMobile.ModuloWeb

Partial Public Class PegasoMobile
    Implements IPegasoMobile
    Implements IActivityReport
    Implements ICommercialComplaintsAPI
    Implements IHumanResourcesAPI

    ''' <summary>
    ''' Results come in two blocks: first the arguments that have matching tickets, in the order the
    ''' grouped query returns them, then the remaining visible arguments with zero counts, in the
    ''' dictionary's enumeration order.
    ''' </summary>
    Public Function getArgumentsCount() As GetResult(Of List(Of ArgumentCount)) Implements IPegasoMobile.getArgumentsCount
        Dim DB As New OdbcConnection
        Dim DBAzienda As New OdbcConnection
        ' Stays OK unless a specific check sets it, so the Catch block can tell a chosen status
        ' from an unexpected exception.
        Dim StatusCode As HttpStatusCode = HttpStatusCode.OK

        Try
            FunzioniWS.InterceptRequest(ctx)

            DBAzienda.ConnectionString = Login.DBString
            DBAzienda.Open()

            ' ValidaRequest may return Nothing; in that case only the header value sets
            ' Login.Utente, and company and group are left as they were.
            Dim RequestValida = FunzioniWS.ValidaRequest(DBAzienda, ctx, Login)
            Dim utente As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            ' A header that is missing, empty or only whitespace is rejected with 400 before any
            ' company data is touched.
            If utente Is Nothing OrElse If(utente, "").Trim = "" Then
                StatusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            ' When a validated request exists, its user must match the header ignoring case. For
            ' example, "mrossi" and "MRossi" pass, but a different name gets 400.
            If RequestValida IsNot Nothing AndAlso Not RequestValida.Utente.Equals(utente, StringComparison.InvariantCultureIgnoreCase) Then
                StatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If RequestValida IsNot Nothing Then
                Login.Azienda = RequestValida.Azienda
                Login.Gruppo = RequestValida.Gruppo
                Login.Utente = RequestValida.Utente
            Else
                Login.Utente = utente
            End If

            ' Utility is built only after Login holds the resolved company and user, so its later
            ' SQL helpers see those values.
            Utility = New TelnoVan.TelnoVan(Login)

            ' The company connection string is read after Login.Azienda may have been replaced, so
            ' the connection opens on the requester's company database.
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim FunzioniTK As New FunzioniTicket(Login)

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket", "", True)
            Dim AbilitaGestioneTicket As Boolean = False

            ' A missing GESTISCITICKET key leaves ticket management off. Boolean.Parse throws on
            ' text other than True or False, and that exception ends in the Catch block.
            If Funzioni.ContainsKey("GESTISCITICKET") Then
                If Boolean.Parse(Funzioni("GESTISCITICKET")) Then AbilitaGestioneTicket = True
            End If

            ' Nothing means the lookup failed and gives 500. An empty list is valid and yields an
            ' empty result.
            Dim ArgomentiTK As List(Of FunzioniTicket.Argomento) = FunzioniTK.RecuperaArgomentiPerUtenza(DB, Nothing, utente, AbilitaGestioneTicket)
            If ArgomentiTK Is Nothing Then
                StatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("er_RecuperaArgomentiPerUtenza_" & utente)
            End If

            Dim TipologieTK As List(Of FunzioniTicket.Tipologia) = FunzioniTK.RecuperaTipologiePerUtenza(DB, Nothing, utente, AbilitaGestioneTicket)
            If TipologieTK Is Nothing Then
                StatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("er_RecuperaTipologiePerUtenza_" & utente)
            End If

            Dim ListaConteggio As New List(Of ArgumentCount)

            ' With no visible arguments every query is skipped and an empty list is returned with
            ' 200.
            If ArgomentiTK.Count > 0 Then
                ' Keyed by Codice so query rows can be matched back to their argument. A duplicate
                ' Codice would make ToDictionary throw.
                Dim MappaArgomenti As Dictionary(Of String, FunzioniTicket.Argomento) = ArgomentiTK.ToDictionary(Function(ObjArgmt) ObjArgmt.Codice, Function(ObjArgmt) ObjArgmt)

                Dim dittaColori As New Dictionary(Of Integer, String)
                Dim SQL As String = "SELECT CODICE, CODCOLORE FROM pw_color WHERE " & Utility.SQL_DittaStato(FunzioniTK.UsaDittaNuovo)
                Dim ColoriEnumerator As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DB, SQL)
                Dim idColore As Integer
                Dim colore As String = ""

                If ColoriEnumerator Is Nothing Then
                    StatusCode = HttpStatusCode.InternalServerError
                    Throw New Exception("Error on colors retrieval")
                End If

                While ColoriEnumerator.MoveNext()
                    ' Colour codes are keyed by numeric CODICE. A repeated CODICE in the rows
                    ' would make Add throw.
                    dittaColori.Add(ColoriEnumerator.Current("CODICE"), ColoriEnumerator.Current("CODCOLORE"))

                End While

                Dim dizionarioIcone As New Dictionary(Of Integer, String)
                SQL = "SELECT * FROM pw_icon_big WHERE " & Utility.SQL_DittaStato(FunzioniTK.UsaDittaNuovo)
                Dim IconEnumerator As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DB, SQL)
                Dim idIcona As Integer
                Dim icona As String = ""

                If IconEnumerator Is Nothing Then
                    StatusCode = HttpStatusCode.InternalServerError
                    Throw New Exception("Error on icon retrieval")
                End If

                While IconEnumerator.MoveNext()
                    ' Icon style strings (CODSTILE) are keyed by CODICE, the same way the colours
                    ' are.
                    dizionarioIcone.Add(IconEnumerator.Current("CODICE"), IconEnumerator.Current("CODSTILE"))

                End While

                Dim NuovoArgomento As New FunzioniTicket.Argomento

                Dim filters As String = ""

                ' The user name is escaped before it is handed to the filter builder, and the
                ' returned text is appended just before GROUP BY.
                filters = caricaFiltroUtenteProject(AbilitaGestioneTicket, Utility.ValidateString(If(utente, ""), TelnoVan.TelnoVan.MatchType.Escaping))
                ' For each argument, TOTALE counts the matching tickets and MIEI counts those
                ' whose UTENTEASSEGNATO equals the user. Argument and type codes are joined into
                ' IN lists; for example, codes X and Y give IN ('X','Y'). Global arguments and
                ' types, and STATOBASE 4 and 1, are excluded. An argument with 5 tickets, 2 of
                ' them the user's, yields count 5 and assignedToYou 2.
                SQL = "SELECT ARGOMENTO, COUNT(*) AS TOTALE, SUM(CASE WHEN UTENTEASSEGNATO = '" & Utility.ValidateString(utente, TelnoVan.TelnoVan.MatchType.Escaping) & "' THEN 1 ELSE 0 END) AS MIEI FROM vl_ticket " &
                      "WHERE " & Utility.SQL_DittaStato(FunzioniTK.UsaDittaNuovo) &
                      " AND ARGOMENTO IN ('" & String.Join("','", ArgomentiTK.Select(Function(ObjArgmt) ObjArgmt.Codice).ToList()) & "') " &
                      "AND ARGOMENTO NOT IN (SELECT CODICE FROM an_ticket_argo WHERE ISARGOGLOBALE > 0) AND TIPO IN ('" & String.Join("','", TipologieTK.Select(Function(ObjTpg) ObjTpg.Codice).ToList()) & "') " &
                      "AND TIPO NOT IN (SELECT CODICE FROM an_ticket_tipologia WHERE ISTIPOGLOBALE > 0) AND STATOBASE NOT IN (" & CStr(4) & "," & CStr(1) & ")" & filters & " GROUP BY ARGOMENTO"
                Dim ProjectEnumerator As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DB, SQL)
                Dim Conteggio As ArgumentCount

                If ProjectEnumerator Is Nothing Then
                    ' The full SQL is logged only when the grouped query fails.
                    Utility.LogRecord("SQL", SQL, TelnoVan.TelnoVan.LogLevel.Error)
                    StatusCode = HttpStatusCode.InternalServerError
                    Throw New Exception("Error on project search")
                End If

                While ProjectEnumerator.MoveNext()
                    ' The query only returns codes taken from ArgomentiTK, so each ARGOMENTO row
                    ' has an entry in the map.
                    NuovoArgomento = MappaArgomenti(ProjectEnumerator.Current("ARGOMENTO"))
                    idColore = NuovoArgomento.Colore
                    idIcona = NuovoArgomento.Icona

                    ' A colour id of zero or below, or one missing from pw_color, becomes an empty
                    ' string. Icons are resolved the same way.
                    If idColore > 0 Then
                        If Not dittaColori.TryGetValue(idColore, colore) Then
                            colore = ""
                        End If
                    Else
                        colore = ""
                    End If

                    If idIcona > 0 Then
                        If Not dizionarioIcone.TryGetValue(idIcona, icona) Then
                            icona = ""
                        End If
                    Else
                        icona = ""
                    End If

                    ListaConteggio.Add(
                        New ArgumentCount With {
                            .argument = New Argomento(NuovoArgomento, colore, icona),
                            .count = ProjectEnumerator.Current("TOTALE"),
                            .assignedToYou = ProjectEnumerator.Current("MIEI")
                        })

                    ' Removing each counted argument leaves in the map only the arguments with no
                    ' matching tickets, which the next block adds.
                    MappaArgomenti.Remove(ProjectEnumerator.Current("ARGOMENTO"))
                End While

                ' These arguments are still returned, with zero totals, so the client gets every
                ' argument the user can see.
                If MappaArgomenti.Count > 0 Then
                    For Each Argo In MappaArgomenti.Values
                        NuovoArgomento = Argo
                        idColore = NuovoArgomento.Colore
                        idIcona = NuovoArgomento.Icona

                        If idColore > 0 Then
                            If Not dittaColori.TryGetValue(idColore, colore) Then
                                colore = ""
                            End If
                        Else
                            colore = ""
                        End If

                        If idIcona > 0 Then
                            If Not dizionarioIcone.TryGetValue(idIcona, icona) Then
                                icona = ""
                            End If
                        Else
                            icona = ""
                        End If

                        ListaConteggio.Add(
                            New ArgumentCount With {
                                .argument = New Argomento(NuovoArgomento, colore, icona),
                                .count = 0,
                                .assignedToYou = 0
                            })
                    Next
                End If
            End If

            DB.Close()
            DBAzienda.Close()
            ' 200 is set explicitly, so the success path does not depend on any earlier status.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New GetResult(Of List(Of ArgumentCount))(ListaConteggio)
        Catch ex As Exception
            Log(ex)
            ' A status chosen by a failed check wins; otherwise the status comes from
            ' ex.StatusCode().
            ctx.OutgoingResponse.StatusCode = If(StatusCode <> HttpStatusCode.OK, StatusCode, ex.StatusCode())
            Return New GetResult(Of List(Of ArgumentCount))(Nothing, ex.Message)
        Finally
            ' Closes any connection left open when an exception skipped the explicit Close calls.
            If DB.State <> ConnectionState.Closed Then DB.Close()
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
End Class
