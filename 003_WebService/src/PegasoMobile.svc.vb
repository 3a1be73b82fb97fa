' Serves activity reports over a per-call web service: a searchable, paged list, a single report,
' deleting a report, and the configuration used to write one for an employee and customer. Each
' operation runs the same steps: intercept the request, open the Login.DBString connection and
' validate the request on it, build the Utility helper, then open the Login.DBAziendaString
' company connection that PWKernel helpers use for report data. Failures are caught, logged and
' turned into an HTTP status on ctx.OutgoingResponse, and a GetResult is returned with an empty
' payload (Nothing or False) and the error text. Finally blocks close whichever connection is
' still open.
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports GestioneOrdiniProduzione
Imports Newtonsoft.Json
Imports PWKernel.FunzioniRapportini
Imports TelnoVan.Extensions
Imports TelnoVanWS
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.PegasoMobile

<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Single, InstanceContextMode:=InstanceContextMode.PerCall)>
Partial Public Class PegasoMobile
    Implements IActivityReport, ICommercialComplaintsAPI, IHumanResourcesAPI, IPegasoMobile

    Private tableLookUp As Dictionary(Of String, Dictionary(Of String, TableDefinition))


#Region "Rapportini"


    ''' <summary>
    ''' Returns one page of reports, newest first, in two SQL steps. A key-only subquery applies the
    ''' company, state, visibility, date, ownership and search filters plus keyset paging. The outer
    ''' query joins those keys back to vl_rapportini to get every hour row, and the loop folds these
    ''' rows into one ActivityReport per key. The key of the oldest report returned goes back in the
    ''' pw-last-id response header so the client can ask for the next page.
    ''' </summary>
    Public Function GetReports(query As String, mineOnly As Boolean, DateFrom As String, DateTo As String) As GetResult(Of List(Of ActivityReport)) Implements IActivityReport.GetReports
        Dim ConnPwOr As New Odbc.OdbcConnection()
        Dim ConnAzOr As New Odbc.OdbcConnection()

        Dim DataFromDate As Date
        Dim DataToDate As Date

        Const Monitor As String = "custom.monitoring.ws.pegaso.mobile.getactreports.ms"
        ' Page size used when the pw-max-elements header is missing or not an integer.
        Const MaxElements = 20

        Try
            FunzioniWS.InterceptRequest(ctx)

            ConnPwOr.ConnectionString = Login.DBString
            ConnPwOr.Open()
            Dim Access = FunzioniWS.ValidaRequest(ConnPwOr, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            Dim NumMaxRowsQuery As Integer = 0
            Dim MaxElementsQuery = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            If MaxElementsQuery IsNot Nothing AndAlso MaxElementsQuery <> "" AndAlso Integer.TryParse(MaxElementsQuery, 0) Then
                NumMaxRowsQuery = Math.Max(NumMaxRowsQuery, Integer.Parse(MaxElementsQuery))
            End If


            If IsNotEmpty(DateFrom) Then
                ' Dates must be exactly yyyy-MM-dd in the invariant culture, and a bad value ends
                ' the request with 400 without logging. An empty value leaves the variable at its
                ' default Date, and the range filter is then added only if IsValidDate accepts it.
                If Date.TryParseExact(DateFrom, "yyyy-MM-dd", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.RoundtripKind, DataFromDate) = False Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "'{0}' is not a valid date string, use yyyy-MM-dd", DateFrom)
                End If
                ' With RoundtripKind, a date-only string parses with Kind Unspecified, which
                ' ToLocalTime treats as UTC and converts to local time before ToInt produces the
                ' integer compared with R.DATA.
                DataFromDate = DataFromDate.ToLocalTime()
            End If
            If IsNotEmpty(DateTo) Then
                If Date.TryParseExact(DateTo, "yyyy-MM-dd", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.RoundtripKind, DataToDate) = False Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "'{0}' is not a valid date string, use yyyy-MM-dd", DateTo)
                End If
                DataToDate = DataToDate.ToLocalTime()
            End If


            ConnAzOr.ConnectionString = Login.DBAziendaString
            ConnAzOr.Open()

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions(ConnPwOr, "GestioneRapportini", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(ConnPwOr, "GestioneRapportini", "", True)

            Dim ClsHR As New PWKernel.FunzioniHR(Login)
            Dim Rapp As PWKernel.FunzioniRapportini = New PWKernel.FunzioniRapportini(Login)
            Dim PWF As New PWKernel.FunzioniPegasoWeb(Login)

            ' The first element linked to the user as an HR employee becomes Login.DipendenteHR;
            ' if none is linked, the existing value is kept.
            Dim ALR As ArrayList = PWF.RecuperaElementiLegatiAUtente(ConnPwOr, Login.Azienda, Login.Utente, PWKernel.FunzioniPegasoWeb.TipoEleCollegato.DipendenteHR)
            If ALR IsNot Nothing AndAlso ALR.Count > 0 Then
                Login.DipendenteHR = ALR(0) & ""
            End If

            Dim FilterOnQuery As Boolean = False
            Dim SQL As String = "SELECT DISTINCT R.CHIAVE FROM "
            ' Users holding the UTENTEPRIVILEGI function skip the visibility filter built below.
            Dim PrivilegioElevato As Boolean = Funzioni.GetFlag("UTENTEPRIVILEGI", False)
            ' Project mode is on when PARAMETROPRINC equals PROJECT, ignoring case and surrounding
            ' spaces; the flag is handed to every ActivityReport built here.
            Dim IsProjectConf As Boolean = Parametri.ContainsKey("PARAMETROPRINC") AndAlso Parametri("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            Dim SqlWhere As String

            ' Base filter: rows with no company or the login company, and a state that is NULL,
            ' empty or N.
            SqlWhere = " WHERE (R.DITTA IS NULL OR R.DITTA='' OR R.DITTA='" & Login.Azienda & "') AND (R.STATO IS NULL OR R.STATO='' OR R.STATO='N')"
            If Not PrivilegioElevato Then
                ' Only the first code of a comma-separated DipendenteHR counts as the writing
                ' employee, e.g. "E01,E02" gives E01.
                Dim DipendenteScrivente As String = If(Login.DipendenteHR, "").Split(","c).FirstOrDefault()

                If IsNotEmpty(DipendenteScrivente) Then
                    ' The set starts with the employee and then gains the whole subordinate tree,
                    ' so codes repeated in the tree produce only one OR branch.
                    Dim HashDip As New HashSet(Of String) From {DipendenteScrivente}

                    'recupera gerarchia
                    Dim ALSottoposti As ArrayList = ClsHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(ConnAzOr, (DipendenteScrivente & "").Trim)
                    ' A Nothing tree is treated as a failure, not as having no subordinates.
                    If ALSottoposti Is Nothing Then
                        Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & (DipendenteScrivente & "").Trim)
                    End If

                    Dim SqlSottoposti As String = ""
                    HashDip.UnionWith(ALSottoposti.Cast(Of String)().WhereNotEmpty())

                    SqlWhere += " AND ("
                    ' Wrapping OPERATORICOINVOLTI in commas lets one LIKE match a whole code in a
                    ' comma list. For example, 'A1,B2' becomes ',A1,B2,', which matches '%,B2,%'
                    ' but not '%,B,%'.
                    SqlWhere += String.Join(" OR ", HashDip.Select(Function(Dip) "CONCAT(',',R.OPERATORICOINVOLTI,',') LIKE '%," & Utility.ValidateSQL(Dip) & ",%'"))
                    SqlWhere += " )"
                Else
                    ' Without a linked employee, an unprivileged user sees only reports that have
                    ' no involved operators.
                    SqlWhere += " AND R.OPERATORICOINVOLTI=''"
                End If

            End If

            If DataFromDate.IsValidDate() Then
                SqlWhere &= " AND R.DATA >= " & DataFromDate.ToInt
            End If

            If DataToDate.IsValidDate() Then
                SqlWhere &= " AND R.DATA <= " & DataToDate.ToInt
            End If

            ' mineOnly narrows further: the whole DipendenteHR string must appear among the
            ' operators, or the current user must have created the report.
            If mineOnly Then
                SqlWhere &= String.Format(" AND (CONCAT(',',R.OPERATORICOINVOLTI,',') LIKE '%,{0},%' OR UTENTECREAZIONE = '{1}') ", Utility.ValidateSQL(Login.DipendenteHR), Utility.ValidateSQL(Login.Utente))
            End If


            ' The term is matched as a substring against customer code and name, the linked
            ' ticket's number and subject (only when CHIAVETICKET is positive), both note fields
            ' and the report number.
            If IsNotEmpty(query) Then
                SqlWhere &= " AND ( " &
                    "CONCAT(ENTI.CODICE,' - ',ENTI.RAGIONE) LIKE '%" & Utility.ValidateSQL(query) & "%' OR " &
                    "(CHIAVETICKET > 0 AND CONCAT(PRJ.NUMERO,' - ',PRJ.OGGETTO) LIKE '%" & Utility.ValidateSQL(query) & "%') OR " &
                    "R.NOTA LIKE'%" & Utility.ValidateSQL(query) & "%' OR " &
                    "R.NOTAORE LIKE'%" & Utility.ValidateSQL(query) & "%' OR " &
                    "R.NUMERO LIKE'%" & Utility.ValidateSQL(query) & "%')"
                FilterOnQuery = True
            End If

            ' Text search reads vl_rapportini joined to an_enti and dt_ticket, because the search
            ' filter refers to the ENTI and PRJ aliases; otherwise dt_rapportini_head alone is
            ' queried.
            SQL &= If(FilterOnQuery, "vl_rapportini", "dt_rapportini_head") & " R "
            If IsNotEmpty(query) Then
                SQL &= " LEFT JOIN an_enti ENTI ON ENTI.CODICE = R.CLIENTE LEFT JOIN dt_ticket PRJ ON PRJ.CHIAVE = R.CHIAVETICKET"
            End If

            SQL &= SqlWhere

            Dim LastID As Integer = 0
            ' pw-last-id is the key of the oldest report the client already holds. A missing or
            ' non-numeric header leaves 0, and the first page is returned.
            Integer.TryParse(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-last-id") & "", LastID)
            If LastID > 0 Then
                ' Keyset paging by row-value comparison keeps only rows strictly older than the
                ' cursor in (DATA, CHIAVE) order, matching the DESC ordering below. With a cursor
                ' of (DATA 500, CHIAVE 70), (500, 69) and (499, 99) are kept while (500, 71) is
                ' dropped. The ? is bound after the adapter is created.
                SQL &= " AND (R.DATA, R.CHIAVE) < (SELECT D.DATA, D.CHIAVE FROM dt_rapportini_head D WHERE D.CHIAVE = ?)"
            End If

            SQL &= " ORDER BY DATA DESC, CHIAVE DESC"

            Dim NumMaxRows As Integer = 0
            Dim MaxElementsQueryVal = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            ' The page size comes from pw-max-elements, defaults to MaxElements (20) and is then
            ' clamped to the range 1 to 100.
            If Integer.TryParse(MaxElementsQueryVal & "", NumMaxRows) = False Then
                NumMaxRows = MaxElements
            End If
            NumMaxRows = TelnoVan.TelnoVan.Clamp(NumMaxRows, 1, 100)

            ' Pagination is applied to the key subquery, so the limit counts reports, not hour
            ' rows.
            SQL &= Utility.SQL_Paginate(0, NumMaxRows)

            ' Sorting by DATA and CHIAVE descending keeps all rows of one key next to each other,
            ' which the grouping loop depends on. The ascending start-time and hour-key columns
            ' order the hours inside each report.
            Dim cmd As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter("SELECT r.* FROM vl_rapportini r" & vbCrLf &
                "INNER JOIN (" & SQL & ") t ON r.CHIAVE = t.CHIAVE" & vbCrLf &
                " ORDER BY DATA DESC, MINDATAORAINIZIO ASC, CHIAVE DESC, DATAORAINIZIO ASC, CHIAVEORA ASC", ConnAzOr)
            ' The parameter is added only when the subquery contains the placeholder; ODBC binds ?
            ' markers by position, so the name plays no part in matching.
            If LastID > 0 Then cmd.SelectCommand.Parameters.AddWithValue("CHIAVE", LastID)
            Dim dt As New DataTable
            cmd.Fill(dt)


            ' The rows of the hierarchical query are grouped into one report per key
            Dim LastKey As Integer = 0
            ' CursorKey and CursorData track the oldest (DATA, CHIAVE) pair in the page, which
            ' becomes the next pw-last-id.
            Dim CursorKey As Integer = 0
            Dim CursorData As Object = Nothing
            Dim enumRows As IEnumerator = dt.Rows.GetEnumerator()
            If enumRows Is Nothing Then
                Throw WSDescException.GenericError("er GetEnumerator SQL: {0}", cmd.SelectCommand)
            End If

            Dim Testata As TestataRapportino = Nothing
            Dim ore As List(Of OraRapportino) = Nothing
            Dim Materiali As List(Of MaterialeRapportino) = Nothing
            Dim HashUtenti As New Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente)
            Dim ListaRapportini As New List(Of ActivityReport)

            While enumRows.MoveNext()
                ' Rapportino number changed - append to list
                If enumRows.Current("CHIAVE") <> LastKey Then
                    ' and for the first item don't append
                    ' previously created object is now added
                    ' to the list and original object reset
                    If LastKey > 0 Then
                        ' A report is complete only when a different key appears, so its collected
                        ' hours are attached now.
                        Testata.Ore = ore

                        ' The same HashUtenti dictionary is passed to every report built in this
                        ' call.
                        ListaRapportini.Add(New ActivityReport(Testata, Login, Utility, ConnAzOr, ConnPwOr, HashUtenti, PWF, Materiali, PrivilegioElevato, IsProjectConf))
                    End If

                    ' IMPORTANT: Create a new item here as we are using a
                    ' reference type and need a new instance to hold values
                    ' Otherwise the list will contain multiple references to
                    ' the same object
                    LastKey = CType(enumRows.Current("CHIAVE"), Integer)
                    ' CursorKey = 0 seeds the cursor with the first key. After that, a key
                    ' replaces the cursor only if its DATA is earlier, or its DATA is equal and
                    ' its key is lower, so the minimum is found whatever order the rows arrive in.
                    If CursorKey = 0 OrElse enumRows.Current("DATA") < CursorData OrElse (enumRows.Current("DATA") = CursorData AndAlso LastKey < CursorKey) Then
                        CursorData = enumRows.Current("DATA")
                        CursorKey = LastKey
                    End If
                    ' The header is filled from the current row; its hour list is replaced later
                    ' by ore when the report is flushed.
                    Testata = Rapp.RiempiStrutturaTestataRapportino(enumRows, New List(Of OraRapportino)())
                    If Testata Is Nothing Then
                        Throw WSDescException.GenericError("er RiempiStrutturaTestataRapportino {0}", enumRows.Current("CHIAVE").ToString)
                    End If
                    ore = New List(Of OraRapportino)()

                    ' Materials cost an extra query, made only when the row's NUMMATERIALI count
                    ' is positive; otherwise an empty list is used.
                    If enumRows.Current("NUMMATERIALI") > 0 Then
                        Materiali = Rapp.RecuperaListaMaterialeRapportino(ConnAzOr, Testata.Chiave)
                        If Materiali Is Nothing Then Throw WSDescException.GenericError("er RecuperaListaMaterialeRapportino {0}", Testata.Chiave)
                    Else
                        Materiali = New List(Of MaterialeRapportino)
                    End If

                    If enumRows.Current("NUMALLEGATI") > 0 Then
                    End If

                End If

                ' either way we add a unique line item here
                ' for each of the items of interest
                ore.Add(Rapp.RiempiStrutturaOraRapportinoVista(enumRows))
            End While

            ' The last open report is flushed after the loop. With no rows, LastKey stays 0,
            ' nothing is added and no pw-last-id header is written.
            If LastKey > 0 Then
                Testata.Ore = ore

                ListaRapportini.Add(New ActivityReport(Testata, Login, Utility, ConnAzOr, ConnPwOr, HashUtenti, PWF, Materiali, PrivilegioElevato, IsProjectConf))

                ctx.OutgoingResponse.Headers("pw-last-id") = CStr(CursorKey)
            End If


            ' The connections are closed on the success path; Finally checks State, so it does not
            ' close them a second time.
            ConnAzOr.Close()
            ConnPwOr.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of List(Of ActivityReport))(ListaRapportini, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' On failure the list is Nothing and the response status is taken from the exception.
            Return New GetResult(Of List(Of ActivityReport))(Nothing, ex.Description)
        Finally
            If ConnAzOr.State <> ConnectionState.Closed Then ConnAzOr.Close()
            If ConnPwOr.State <> ConnectionState.Closed Then ConnPwOr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads one report header by key, always fetches its materials (without the NUMMATERIALI
    ''' shortcut used by the list), and wraps them in an ActivityReport with Nothing in place of the
    ''' user dictionary. No visibility filter is built here.
    ''' </summary>
    Public Function GetReport(Key As String) As GetResult(Of ActivityReport) Implements IActivityReport.GetReport
        Dim ConnPwOr As New Odbc.OdbcConnection()
        Dim ConnAzOr As New Odbc.OdbcConnection()

        Try
            FunzioniWS.InterceptRequest(ctx)

            ' Key is a string compared and converted numerically through implicit conversion; a
            ' non-numeric key raises a cast exception that ends in the Catch.
            If Key <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Report id not provided", Key)
            End If


            ConnPwOr.ConnectionString = Login.DBString
            ConnPwOr.Open()
            Dim Access = FunzioniWS.ValidaRequest(ConnPwOr, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            ConnAzOr.ConnectionString = Login.DBAziendaString
            ConnAzOr.Open()

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions(ConnPwOr, "GestioneRapportini", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(ConnPwOr, "GestioneRapportini", "", True)
            Dim PrivilegioElevato As Boolean = Funzioni.GetFlag("UTENTEPRIVILEGI", False)
            Dim IsProjectConf As Boolean = Parametri.ContainsKey("PARAMETROPRINC") AndAlso Parametri("PARAMETROPRINC").Trim.ToUpper = "PROJECT"


            Dim ClsHR As New PWKernel.FunzioniHR(Login)
            Dim Rapp As PWKernel.FunzioniRapportini = New PWKernel.FunzioniRapportini(Login)
            Dim PWF As New PWKernel.FunzioniPegasoWeb(Login)


            Dim Testata As TestataRapportino = Rapp.RecuperaTestataRapportino(ConnAzOr, CInt(Key), False)
            ' A report that does not exist is recognised by a non-positive Chiave on the returned
            ' header.
            If Testata.Chiave <= 0 Then
                Throw WSDescException.GenericError("er RecuperaRapportino {0}", Key)
            End If

            Dim Materiali As List(Of MaterialeRapportino) = Rapp.RecuperaListaMaterialeRapportino(ConnAzOr, Testata.Chiave)

            Dim res As ActivityReport
            res = New ActivityReport(Testata, Login, Utility, ConnAzOr, ConnPwOr, Nothing, PWF, Materiali, PrivilegioElevato, IsProjectConf)

            Return New GetResult(Of ActivityReport)(res, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of ActivityReport)(Nothing, ex.Description)
        Finally
            If ConnAzOr.State <> ConnectionState.Closed Then ConnAzOr.Close()
            If ConnPwOr.State <> ConnectionState.Closed Then ConnPwOr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a report within one transaction on the company connection. The header is read
    ''' through that transaction to confirm the report exists, EliminaRapportino removes it, and
    ''' only then is the transaction committed; any failure rolls it back.
    ''' </summary>
    Public Function DeleteActivityReport(Key As String) As GetResult(Of Boolean) Implements IActivityReport.DeleteActivityReport
        ' StatusCode records a status chosen before throwing. While it stays OK, the Catch uses
        ' the exception's own status instead.
        Dim StatusCode As HttpStatusCode = HttpStatusCode.OK

        Dim ConnAzOr As New Odbc.OdbcConnection()
        Dim ConnPwOr As New Odbc.OdbcConnection()
        Dim Trans As Odbc.OdbcTransaction = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)

            If Key <= 0 Then
                StatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Report id not provided")
            End If

            ConnPwOr.ConnectionString = Login.DBString
            ConnPwOr.Open()
            Dim Access = FunzioniWS.ValidaRequest(ConnPwOr, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            ConnAzOr.ConnectionString = Login.DBAziendaString
            ConnAzOr.Open()

            ' The transaction starts before the existence check, so the read and the delete share
            ' one unit of work.
            Trans = ConnAzOr.BeginTransaction()

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions(ConnPwOr, "GestioneRapportini", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(ConnPwOr, "GestioneRapportini", "", True)

            Dim Rapp As PWKernel.FunzioniRapportini = New PWKernel.FunzioniRapportini(Login)


            Dim Testata As TestataRapportino = Rapp.RecuperaTestataRapportino(ConnAzOr, Trans, CInt(Key), False)
            If Testata.Chiave <= 0 Then
                StatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("er_RecuperaRapportino_" & Key)
            End If


            If Not Rapp.EliminaRapportino(ConnAzOr, Trans, Key) Then
                Throw New Exception("er_EliminaRapportino_" & Key)
            End If

            Trans.Commit()

            Return New GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            Log(ex)
            ' Rollback runs only once BeginTransaction has been reached; failures before that have
            ' nothing to undo.
            If Trans IsNot Nothing Then Trans.Rollback()
            ctx.OutgoingResponse.StatusCode = If(StatusCode = HttpStatusCode.OK, ex.StatusCode, StatusCode)
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            If ConnAzOr.State <> ConnectionState.Closed Then ConnAzOr.Close()
            If ConnPwOr.State <> ConnectionState.Closed Then ConnPwOr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the report-writing configuration for a customer and employee. RecuperaConfRappPrj
    ''' receives the employee argument as given, and the employee resolved from the login is used
    ''' only to fill an empty Operatore before the result is wrapped in ActivityReportConfiguration.
    ''' </summary>
    Public Function GetActReportConfiguration(employee As String, customer As String) As GetResult(Of ActivityReportConfiguration) Implements IActivityReport.GetActReportConfiguration
        Dim StatusCode As HttpStatusCode = HttpStatusCode.OK
        Dim ConnAzOr As New Odbc.OdbcConnection()
        Dim ConnPwOr As New Odbc.OdbcConnection()

        Try
            FunzioniWS.InterceptRequest(ctx)

            ConnPwOr.ConnectionString = Login.DBString
            ConnPwOr.Open()
            Dim Access = FunzioniWS.ValidaRequest(ConnPwOr, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            Dim NumMaxRows As Integer = 0
            Dim MaxElementsQuery = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            If MaxElementsQuery IsNot Nothing AndAlso MaxElementsQuery <> "" AndAlso Integer.TryParse(MaxElementsQuery, 0) Then
                NumMaxRows = Math.Max(NumMaxRows, Integer.Parse(MaxElementsQuery))
            End If

            ConnAzOr.ConnectionString = Login.DBAziendaString
            ConnAzOr.Open()

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions(ConnPwOr, "GestioneRapportini", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(ConnPwOr, "GestioneRapportini", "", True)

            Dim ClsHR As New PWKernel.FunzioniHR(Login)
            Dim PWF As New PWKernel.FunzioniPegasoWeb(Login)
            Dim Rapp As New PWKernel.FunzioniRapportini(Login)

            Dim reportEmployee As String = employee
            Dim parameters As PWKernel.FunzioniRapportini.ConfRapportiniProject = Nothing

            If String.IsNullOrWhiteSpace(employee) Then
                ' With no employee given, the user's first linked HR employee is used, or an empty
                ' string if none is linked. A Nothing result is an error, and the company argument
                ' is empty here.
                Dim ALR As ArrayList = PWF.RecuperaElementiLegatiAUtente(ConnPwOr, "", Login.Utente, PWKernel.FunzioniPegasoWeb.TipoEleCollegato.DipendenteHR)
                If ALR Is Nothing Then
                    Throw New Exception("er_RecuperaElementiLegatiAUtente_" & Login.Utente)
                End If
                reportEmployee = If(ALR.Count > 0, ALR(0), "")
            End If

            ' RecuperaConfRappPrj fills parameters through its last argument and signals success
            ' as a Boolean; False becomes a 500.
            If Not Rapp.RecuperaConfRappPrj(ConnAzOr, customer, employee, parameters) Then
                StatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("er_RecuperaConfRappPrj_" & customer & "_" & employee)
            End If

            If String.IsNullOrWhiteSpace(parameters.Operatore) Then
                parameters.Operatore = reportEmployee
            End If

            Dim res As New ActivityReportConfiguration(parameters, Utility, ConnAzOr)

            ConnAzOr.Close()
            ConnPwOr.Close()

            Return New GetResult(Of ActivityReportConfiguration)(res, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(StatusCode = HttpStatusCode.OK, ex.StatusCode, StatusCode)
            ' This method returns ex.Message as the error text, and the status falls back to the
            ' exception's own status when none was preset.
            Return New GetResult(Of ActivityReportConfiguration)(Nothing, ex.Message)
        Finally
            If ConnAzOr.State <> ConnectionState.Closed Then ConnAzOr.Close()
            If ConnPwOr.State <> ConnectionState.Closed Then ConnPwOr.Close()
        End Try
    End Function


#End Region

End Class
