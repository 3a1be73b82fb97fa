' Serves the complaint portal's read endpoints: a paged list of complaints, a single complaint by
' key, and the portal configuration as JSON. Each method first intercepts the request, opens the
' system database (Login.DBString) and the company database (Login.DBAziendaString), validates the
' request, and rebuilds Utility from Login. It then closes every connection it opened in Finally.
' Errors are logged, mapped to an HTTP status code, and returned as the description of an empty
' GetResult. Complaint access is limited to the linked entities from RecuperaEntitaCollegate, a
' map from origin company to element codes. When a complaint comes from another company, the
' shared Login and Utility fields are replaced by that company's login for the rest of the
' request.
Imports GestioneOrdiniProduzione
Imports System.Data.Odbc
Imports System.ServiceModel.Web
Imports System.Net

Imports BackEndPrintingEtik.FP
Imports System.ServiceModel
Imports System.Web
Imports TelnoVan.Extensions
Imports TelnoVan
Imports PWKernel
Imports Newtonsoft
Imports System.Dynamic
Imports Newtonsoft.Json
Imports System.Drawing.Printing
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PegasoPrint
Imports System.Configuration
Imports System.Web.Hosting

Imports TelnoVanWS.Lazyconnectors.Connector
Imports TelnoVanWS.WebApi
Imports TelnoVanWS
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.ComplaintPortal

Imports TelnoVanWS.TelnoVanWS
Imports TelnoVanWS.ExceptionExt
Imports System.Security.Permissions
Imports Microsoft.SqlServer.Server
Imports System.Reflection
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq
Imports PWReport
Imports System.Web.Configuration
Imports PWPasswordManager
Imports TelnoVanWS.HumanResources.ModuloPresenze
Imports System.Windows.Controls
Imports TelnoVanWS.Formatters
Imports System.ServiceModel.Activation
Imports System.Data.OleDb
Imports System.Web.UI
Imports ObnoNo

Imports System.Runtime.Caching
Imports its_core.model

Partial Public Class PegasoMobile


    Implements IPegasoMobile, TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI




    Public Function GetComplaints(query As String, statuses As String) As GetResult(Of List(Of ComplaintInfo)) Implements ComplaintPortal.ICommercialComplaintsAPI.GetComplaints
        Dim Conn As New OdbcConnection
        Dim Conn_DB As New OdbcConnection
        ' Caches one open connection per origin company other than the current one, so each
        ' company database is opened at most once per request; all of them are closed after the
        ' loop and again in Finally.
        Dim DBDitta As Dictionary(Of String, OdbcConnection) = New Dictionary(Of String, OdbcConnection)
        ' Caches the login loaded from web.config for each origin company, so the configuration is
        ' read once per company rather than once per row.
        Dim LoginDict As Dictionary(Of String, TelnoVan.TelnoVan.StrutturaLogin) = New Dictionary(Of String, TelnoVan.TelnoVan.StrutturaLogin)
        Try
            FunzioniWS.InterceptRequest(ctx)

            Conn_DB.ConnectionString = Login.DBString
            Conn_DB.Open()

            ' The returned access holds the session token that encrypts and decrypts the paging
            ' cursor exchanged in the pw-last-id header.
            Dim MobileAccess = FunzioniWS.ValidaRequest(Conn_DB, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()


            Dim Funzioni = Utility.GetFunctions(Conn_DB, "GestioneReclami", , True)
            Dim Parametri = Utility.GetParameters(Conn_DB, "GestioneReclami", , True)

            Dim Dizionario = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneReclami\Dictionary", "application")

            Dim Fun As New FunzioniReclami(Login)
            Dim FunRapportini As New FunzioniRapportini(Login)
            Dim FP As New FunzioniPegasoWeb(Login)


            Dim entità = Me.RecuperaEntitaCollegate(Conn_DB)
            ' A caller with no linked entities gets 403 before any query runs. This also means the
            ' Count > 0 test below always holds when it is reached.
            If entità.Count <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Forbidden")
            End If

            Dim SQL As String = "SELECT * FROM vl_reclami WHERE KRECLAMOPADRE IN ("
            SQL &= "SELECT KRECLAMOPADRE FROM (SELECT KRECLAMOPADRE FROM dt_reclami" ' MariaDB takes no LIMIT in an IN subquery: the page goes through a derived table

            ' WhereCond filters the inner dt_reclami subquery that picks the page of parent keys;
            ' the outer select then returns every vl_reclami row for those keys.
            Dim WhereCond As String = " WHERE (STATO IS NULL OR STATO='') "

            If entità.Count > 0 Then
                Dim ale As List(Of String) = New List(Of String)

                For Each e As KeyValuePair(Of String, List(Of String)) In entità
                    ' Each linked company adds one OR branch. For example, a map {"A": [x, y]}
                    ' yields (DITTAORIGINE = 'A' AND ELEMENTO IN (<list of x, y>)), so a complaint
                    ' must match its own company's element list.
                    ale.Add(" (DITTAORIGINE = '" & Utility.ValidateString(e.Key) & "' AND ELEMENTO IN (" & e.Value.ToSqList(Login) & "))")
                Next
                WhereCond &= " AND (" & String.Join(" OR ", ale) & " )"
            End If

            If statuses.IsNotEmpty Then
                Dim statesList As List(Of ComplaintState) = New List(Of ComplaintState)
                ' Unparseable or undefined state numbers are silently dropped. For example,
                ' "1,abc,99" keeps only 1 if 99 is not a ComplaintState value. If nothing
                ' survives, no state filter is added.
                For Each s As String In statuses.Split(","c)
                    Dim value As Integer = 0
                    Dim stt As ComplaintState = -1
                    If Integer.TryParse(s, value) Then
                        If [Enum].IsDefined(GetType(ComplaintState), value) Then
                            statesList.Add(value)
                        End If
                    End If
                Next
                If statesList.Count > 0 Then
                    WhereCond &= " AND STATORECLAMO IN(" & String.Join(",", statesList.Select(Function(S) CInt(S))) & ")"
                End If
            End If

            If query.IsNotEmpty() Then
                ' Matches complaint numbers that contain the query text anywhere.
                WhereCond &= " AND (NUMERORECLAMO LIKE '%" & Utility.ValidateString(query) & "%')"
            End If
            SQL &= WhereCond

            Dim last_id As String = GetDataFromHeaders(ctx, "pw-last-id")
            ' The cursor arrives encrypted with the session token; it is applied only if it
            ' decrypts to an integer, otherwise the first page is returned.
            If last_id.IsNotEmpty() Then
                last_id = Utility.SessionDecryptData(MobileAccess.Token, last_id)
                Dim l_id As Integer = 0
                If Integer.TryParse(last_id, l_id) Then
                    ' This is still part of the inner subquery's WHERE, so the cursor restricts
                    ' which parent keys can enter the page.
                    SQL &= " AND KRECLAMOPADRE < " & last_id
                End If
            End If

            SQL &= " ORDER BY  DATARECLAMO DESC,NUMERORECLAMO DESC,CHIAVE DESC"

            Dim nElements = 0

            Dim maxElemStr As String = GetDataFromHeaders(ctx, "pw-max-elements")

            ' A missing header (Nothing) or non-numeric value leaves nElements at 0, which falls
            ' back to a page size of 20.
            Int32.TryParse(If(maxElemStr, ""), nElements)
            If nElements <= 0 Then
                nElements = 20
            End If

            ' Paginates the inner selection of parent keys, not the final rows.
            SQL &= Utility.SQL_Paginate(0, nElements)
            ' Closes the derived table (alias P) and the IN list opened in the first two SQL
            ' fragments.
            SQL &= ") P)"

            SQL &= " ORDER BY  DATARECLAMO DESC,NUMERORECLAMO DESC,CHIAVE DESC" ' Questo order by rimette apposto gli elementi (dopo il deinnestamento nelle righe precedenti)

            Dim Its_SVec = Utility.GetIEnumerator(Conn, SQL, Nothing)
            If Its_SVec Is Nothing Then
                ' A Nothing enumerator is reported as a generic error that carries the full SQL
                ' text.
                Throw WSDescException.GenericError("er_GetIEnumerable_GetComplaints SQL: {0}", SQL)
            End If

            Dim nextId As String = ""

            Dim results As List(Of ComplaintInfo) = New List(Of ComplaintInfo)
            Dim ConnDitta As OdbcConnection = Conn

            While Its_SVec.MoveNext()
                ' Each row is mapped to a complaint structure before its origin company decides
                ' which connection and login are used to build the response item.
                Dim c As PWKernel.FunzioniReclami.Reclamo = Fun.RiempiStrutturaReclamo(Its_SVec)

                If c.DittaOrigine = Login.Azienda Then
                Else
                    ' For a foreign company, the connection string comes from that company's
                    ' record in the system database and is decrypted before opening. A company
                    ' code that cannot be found aborts the whole request.
                    If Not DBDitta.TryGetValue(c.DittaOrigine, ConnDitta) Then
                        Dim SA As PWKernel.FunzioniPegasoWeb.StrutturaAzienda = FP.RecuperaAzienda(Conn_DB, c.DittaOrigine)
                        If SA.Codice.IsEmpty Then
                            Throw WSDescException.GenericError("er_RecuperaAzienda_{0}", c.DittaOrigine)
                        End If

                        ConnDitta = New OdbcConnection(Utility.DecryptData(SA.DBString))
                        ConnDitta.Open()
                        DBDitta(c.DittaOrigine) = ConnDitta
                    End If

                    Dim llogin As TelnoVan.TelnoVan.StrutturaLogin = Nothing
                    If Not LoginDict.TryGetValue(c.DittaOrigine, llogin) Then
                        llogin = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, c.DittaOrigine)
                        LoginDict(c.DittaOrigine) = llogin
                    End If

                    If llogin Is Nothing Then
                        Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", c.DittaOrigine)
                    End If
                    ' The company login keeps the caller's group, user and language so that
                    ' permissions and translations stay tied to the requesting user.
                    llogin.Gruppo = Login.Gruppo
                    llogin.Utente = Login.Utente
                    llogin.Lingua = Login.Lingua
                    llogin.validLicense = True

                    ' Login and Utility are replaced for the rest of the request; later rows and
                    ' the cursor encryption below use the replaced instances.
                    Login = llogin
                    Utility = New TelnoVan.TelnoVan(Login)
                End If

                Dim hashDesc = New ComplaintInfo.HashDesc(Utility, Login, Login.Lingua)

                Dim rec As New ComplaintInfo(c, Login, Utility, ConnDitta, Conn_DB, Dizionario, True, hashDesc)

                results.Add(rec)
                ' Overwritten on each row, so after the loop it holds the encrypted
                ' master-complaint key of the last row returned, or an empty string when there
                ' were no rows.
                nextId = Utility.SessionCryptData(MobileAccess.Token, rec.MasterComplaint)
            End While

            ctx.OutgoingResponse.Headers("pw-last-id") = nextId

            ' The client is told more data may follow whenever the row count reaches the page
            ' size. With nElements = 20, 20 or more rows give "false" and 7 rows give "true".
            ' Because rows come from the outer view, the count can exceed the number of parent
            ' keys.
            If Not results.Count < nElements Then
                ctx.OutgoingResponse.Headers.Set("VND.raldefen.finished", "false")
            Else
                ctx.OutgoingResponse.Headers.Set("VND.raldefen.finished", "true")
            End If

            For Each c As OdbcConnection In DBDitta.Values
                If c.State <> ConnectionState.Closed Then
                    c.Close()
                End If
            Next

            Conn.Close()
            Conn_DB.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of List(Of ComplaintInfo))(results, "")
        Catch xe As Exception
            Log(xe)
            ctx.OutgoingResponse.StatusCode = xe.StatusCode()
            Return New GetResult(Of List(Of ComplaintInfo))(Nothing, xe.Description())
        Finally
            ' Finally repeats the closes with state checks, so connections already closed on the
            ' success path are not touched again and ones left open by an exception are released.
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
            If Conn_DB.State <> ConnectionState.Closed Then
                Conn_DB.Close()
            End If

            If DBDitta IsNot Nothing Then
                For Each c As OdbcConnection In DBDitta.Values
                    If c.State <> ConnectionState.Closed Then
                        c.Close()
                    End If
                Next
            End If

        End Try


    End Function


    Public Function GetComplaint(key As String) As GetResult(Of ComplaintInfo) Implements ComplaintPortal.ICommercialComplaintsAPI.GetComplaint
        Dim Conn As New OdbcConnection
        Dim Conn_DB As New OdbcConnection
        Dim ConnDitta As OdbcConnection = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)


            Dim iKey As Integer = 0
            ' The key is checked before any database is opened: non-numeric, zero or negative keys
            ' give 400 immediately.
            If Not Integer.TryParse(key, iKey) OrElse iKey <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.reclamoNonValido)
            End If

            Conn_DB.ConnectionString = Login.DBString
            Conn_DB.Open()

            Dim MobileAccess = FunzioniWS.ValidaRequest(Conn_DB, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            Dim Funzioni = Utility.GetFunctions(Conn_DB, "GestioneReclami", , True)
            Dim Parametri = Utility.GetParameters(Conn_DB, "GestioneReclami", , True)

            Dim Dizionario = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneReclami\Dictionary", "application")

            Dim Fun As New FunzioniReclami(Login)
            Dim FunRapportini As New FunzioniRapportini(Login)

            Dim FP As New FunzioniPegasoWeb(Login)

            Dim reclamo As PWKernel.FunzioniReclami.Reclamo = Fun.RecuperaReclamo(Conn, iKey)

            ' A key with no stored complaint comes back with a non-positive Chiave and is reported
            ' as 404.
            If reclamo.Chiave <= 0 Then
                Throw WSDescException.GenericError(404, "er_RecuperaReclamo_{0}", iKey)
            End If

            Dim e = Me.RecuperaEntitaCollegate(Conn_DB)

            ' Access is granted if the complaint's element appears in the elements of the linked
            ' company it originates from.
            If Not e.Any(Function(kv) kv.Key = reclamo.DittaOrigine AndAlso kv.Value.Contains(reclamo.Elemento)) Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.CommercialComplaints.nonAutorizzatoAReclamo)
            End If

            ' A complaint from the current company reuses Conn. Any other company gets its own
            ' connection, opened from the switched login's company string rather than from the
            ' decrypted company record.
            If reclamo.DittaOrigine = Login.Azienda Then
                ConnDitta = Conn
            Else
                Dim SA As PWKernel.FunzioniPegasoWeb.StrutturaAzienda = FP.RecuperaAzienda(Conn_DB, reclamo.DittaOrigine)
                If SA.Codice.IsEmpty Then
                    Throw WSDescException.GenericError("er_RecuperaAzienda_{0}", reclamo.DittaOrigine)
                End If

                ' The login is looked up by the code stored on the company record, after that
                ' record is confirmed to exist.
                Dim llogin As TelnoVan.TelnoVan.StrutturaLogin = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, SA.Codice)
                If llogin Is Nothing Then
                    Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", SA.Codice)
                End If
                llogin.Gruppo = Login.Gruppo
                llogin.Utente = Login.Utente
                llogin.Lingua = Login.Lingua
                llogin.validLicense = True

                Login = llogin
                Utility = New TelnoVan.TelnoVan(Login)

                ConnDitta = New OdbcConnection(Login.DBAziendaString)
                ConnDitta.Open()
            End If


            Dim Rec As New ComplaintInfo(reclamo, Login, Utility, ConnDitta, Conn_DB, Dizionario)

            Conn.Close()

            ' Conn and ConnDitta may be the same object here; the state checks keep the second
            ' close from acting on an already closed connection.
            If ConnDitta?.State <> ConnectionState.Closed Then
                ConnDitta.Close()
            End If

            Conn_DB.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of ComplaintInfo)(Rec, "")
        Catch xe As Exception : Log(xe)
            ctx.OutgoingResponse.StatusCode = xe.StatusCode()
            Return New GetResult(Of ComplaintInfo)(Nothing, xe.Description())
        Finally
            If Conn IsNot Nothing AndAlso Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
            If Conn_DB IsNot Nothing AndAlso Conn_DB.State <> ConnectionState.Closed Then
                Conn_DB.Close()
            End If
            If ConnDitta IsNot Nothing AndAlso ConnDitta.State <> ConnectionState.Closed Then
                ConnDitta.Close()
            End If

        End Try
    End Function

    Public Function GetComplaintConfiguration() As GetResult(Of String) Implements ComplaintPortal.ICommercialComplaintsAPI.GetConfiguration
        Dim Conn As OdbcConnection = New OdbcConnection()
        Dim Conn_Ditta As OdbcConnection = New OdbcConnection()
        Try

            FunzioniWS.InterceptRequest(ctx)

            Conn.ConnectionString = Login.DBString
            Conn.Open()


            Conn_Ditta.ConnectionString = Login.DBAziendaString
            Conn_Ditta.Open()

            ' Unlike the other endpoints, both connections are opened before validation, so a
            ' rejected request still passes through the Finally closes.
            Dim MobileAccess = FunzioniWS.ValidaRequest(Conn, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            ' The configuration is read from both the system and company databases and serialized
            ' to a JSON string; the caller receives it as text, not as a typed object.
            Dim conf = RecuperaConfigurazione(Conn, Conn_Ditta)

            'ritorna configurazione
            Conn_Ditta.Close()
            Conn.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of String)(Json_WriteFromObject(conf), "")

        Catch xe As Exception : Log(xe)
            ctx.OutgoingResponse.StatusCode = xe.StatusCode()
            Return New GetResult(Of String)(Nothing, xe.Description())
        Finally
            If Conn_Ditta.State <> ConnectionState.Closed Then Conn_Ditta.Close()
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try

    End Function
End Class
