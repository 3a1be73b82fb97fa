' Implements four operations of the commercial complaints portal API: serving a complaint
' attachment, generating a return label, deleting a complaint, and listing its comments. Each
' operation follows the same path: intercept the request, validate it against the web database,
' check that the complaint belongs to one of the caller's linked entities, and only then touch
' company data. The shared `Login` and `Utility` members are replaced when a complaint originates
' from another company. The first three operations save these members on entry and restore them in
' `Finally`. Errors are logged, and the exception's status code is copied onto the outgoing
' response.
Imports System.Configuration
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.Caching
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports GestioneOrdiniProduzione
Imports Newtonsoft.Json
Imports PWKernel
Imports PWPasswordManager
Imports PWReport
Imports TelnoVan
Imports TelnoVan.Extensions.DateTimeExtensions
Imports WebService.WCFExtentions
Imports System.Runtime.Serialization.Json
Imports TelnoVanWS
Imports ObnoNo
Imports WebService.WorkAPI
Imports System.Web.Routing
Imports WebService.UrlItem
Imports TelnoVan.WebServiceExtentions
Imports PWKernel.FunzioniCrm
Imports PWKernel.FunzioniTasks


Partial Public Class PegasoMobile
    Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI


    Public Function GetComplaintPDF(ByVal key As String) As Stream Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI.GetPDF

        ' Three connections are used: the web database (request validation and linked entities),
        ' the company database (complaint data), and the archive database (document paths); all
        ' are closed in `Finally` if still open.
        Dim connWS As New OdbcConnection, connAzi As New OdbcConnection, connArc As New OdbcConnection
        ' `Login` and `Utility` are shared members that this method may replace during a company
        ' switch; keeping the originals here lets `Finally` put them back for later calls.
        Dim currentLogin As TelnoVan.TelnoVan.StrutturaLogin = Login
        Dim currentUtility As TelnoVan.TelnoVan = Utility
        Try

            FunzioniWS.InterceptRequest(ctx)

            connWS.ConnectionString = Login.DBString
            connWS.Open()

            Utility = New TelnoVan.TelnoVan(Login)

            Dim accesso = FunzioniWS.ValidaRequest(connWS, ctx, Login)

            ' `Utility` is rebuilt after `ValidaRequest` so that it is built from `Login` as it
            ' stands once validation has run.
            Utility = New TelnoVan.TelnoVan(Login)

            connAzi.ConnectionString = Login.DBAziendaString
            connAzi.Open()

            Dim funct = New PWKernel.FunzioniReclami(Login, Nothing)

            ' The device id is filtered to alphanumerics, padded to 20 characters, cut to 20 and
            ' trimmed, which caps it at 20 characters. For example, "AB12" stays "AB12", while a
            ' 25-character id keeps only its first 20.
            Login.SessionID = Utility.ValidateString(accesso.Device, TelnoVan.TelnoVan.MatchType.AlfaNumeric).PadRight(20, " ").Substring(0, 20).Trim()

            Dim chiaveK = 0
            ' Non-numeric keys, zero and negative keys are rejected with 400 before any lookup.
            If Not Integer.TryParse(key, chiaveK) OrElse chiaveK <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.reclamoNonValido)
            End If

            ' The key identifies the attachment, not the complaint; the complaint key is then read
            ' from the attachment record.
            Dim allegato = funct.RecuperaAllegatoReclamo(connAzi, chiaveK)

            If allegato.Chiave <= 0 OrElse allegato.CodiceDocumento <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, Resources.CommercialComplaints.allegatoNonTrovato)
            End If

            Dim reclamo = funct.RecuperaReclamo(connAzi, allegato.KReclamo)

            If reclamo.Chiave <= 0 Then
                Throw WSDescException.GenericError(404, "er_RecuperaReclamo_{0}", allegato.KReclamo)
            End If

            Dim entita = RecuperaEntitaCollegate(connWS)

            ' Authorization rule: the complaint's element must appear in at least one of the value
            ' lists returned for the caller's linked entities; otherwise the response is 403.
            If entita.Values.SelectMany(Function(V) V).Contains(reclamo.Elemento) = False Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.CommercialComplaints.nonAutorizzatoAReclamo)
            End If

            ' For a complaint from another company, the login for that company is loaded from app
            ' settings and given the caller's group, user and language. `funct`, `Utility` and the
            ' company connection are then rebuilt on it, so the document lookups below run against
            ' the originating company's database.
            If reclamo.DittaOrigine <> Login.Azienda Then
                Dim newLogin = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, reclamo.DittaOrigine)
                If newLogin Is Nothing Then
                    Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", reclamo.DittaOrigine)
                Else
                    newLogin.Gruppo = Login.Gruppo
                    newLogin.Utente = Login.Utente
                    newLogin.Lingua = Login.Lingua
                    newLogin.validLicense = True
                    Login = newLogin

                    funct = New PWKernel.FunzioniReclami(Login, Nothing)
                    Utility = New TelnoVan.TelnoVan(Login)

                    ' The connection must be closed before its connection string can be changed
                    ' and reopened.
                    connAzi.Close()

                    connAzi.ConnectionString = Login.DBAziendaString
                    connAzi.Open()
                End If
            End If


            connArc.ConnectionString = Login.DBArchivioString
            connArc.Open()

            Dim documentale = New PWKernel.FunzioniDocumentale(Login)
            Dim tipo = documentale.RecuperaTipoGruppoDoc(connAzi, allegato.TipoDocumento, True)
            ' Only attachments whose document type is published to customers/suppliers are served;
            ' any other type gets the same 404 as a missing attachment.
            If tipo.Pubblicazione <> PWKernel.FunzioniDocumentale.Pubblicazione.ClientiFornitori Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, Resources.CommercialComplaints.allegatoNonTrovato)
            End If

            Dim p = documentale.ProprietaDocumento(connAzi, allegato.CodiceDocumento)
            If p.Codice <= 0 Then
                Throw WSDescException.GenericError("er_ProprietaDocumento_{0}", allegato.CodiceDocumento)
            End If

            ' The physical path comes from the archive database; an empty path or a file missing
            ' on disk becomes an error.
            Dim pathNomeFile = documentale.CalcolaPercorsoDocumento(connArc, p)
            If (pathNomeFile & "").Trim = "" OrElse Not File.Exists(pathNomeFile) Then
                Throw WSDescException.GenericError("File non esiste {0}", pathNomeFile)
            End If

            ' The database connections are released before the file is read; `connArc` is left for
            ' `Finally` to close.
            connWS.Close()
            connAzi.Close()

            ' The MIME type is derived from the file extension, and the file is sent inline under
            ' its own name.
            Dim contentType As String = MimeMapping.GetMimeMapping(pathNomeFile)
            Dim oFile = New FileInfo(pathNomeFile)
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ctx.OutgoingResponse.ContentType = contentType
            ctx.OutgoingResponse.Headers.Add("content-disposition", "inline;filename=""" & oFile.Name & """")
            Dim fs As FileStream = File.Open(pathNomeFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim lSize As Long = fs.Length
            ctx.OutgoingResponse.ContentLength = lSize
            ' The buffer is sized to the whole file: `byt(lSize - 1)` holds `lSize` bytes, and an
            ' empty file gives `byt(-1)`, an empty array.
            Dim byt(lSize - 1) As Byte
            Dim i, lenght As Long
            i = 0
            lenght = 1
            ' `Read` may return fewer bytes than requested, so the loop keeps reading at offset
            ' `i`. Once `i` reaches `lSize`, the requested count is 0, `Read` returns 0 and the
            ' loop ends. For example, a 10-byte file read as 6 then 4 bytes ends on the third
            ' call.
            Do While (lenght > 0)
                lenght = fs.Read(byt, i, lSize - i)
                i = i + lenght
            Loop
            fs.Close()

            ' The bytes are returned from memory, so the file handle is already closed when the
            ' caller consumes the stream.
            Return New MemoryStream(byt)
        Catch ex As Exception
            Log(ex)
            ' On failure the body is `Nothing`, and the status code comes from the exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return Nothing
        Finally
            If connWS.State <> ConnectionState.Closed Then connWS.Close()
            If connAzi.State <> ConnectionState.Closed Then connAzi.Close()
            If connArc.State <> ConnectionState.Closed Then connArc.Close()
            Login = currentLogin
            Utility = currentUtility
        End Try

    End Function

    Public Function GetLabel(key As String, Quantities As String) As Stream Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI.GetLabel

        Dim connWS As New OdbcConnection
        Dim connAzi As New OdbcConnection
        ' The transaction stays `Nothing` until the company connection is opened, so the `Catch`
        ' block rolls back only when one was actually begun.
        Dim Transaz As OdbcTransaction = Nothing
        Dim currentLogin As TelnoVan.TelnoVan.StrutturaLogin = Login
        Dim currentUtility As TelnoVan.TelnoVan = Utility
        Try
            FunzioniWS.InterceptRequest(ctx)

            connWS.ConnectionString = Login.DBString
            connWS.Open()
            Utility = New TelnoVan.TelnoVan(Login)

            Dim accesso = FunzioniWS.ValidaRequest(connWS, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)

            Login.SessionID = Utility.ValidateString(accesso.Device, TelnoVan.TelnoVan.MatchType.AlfaNumeric).PadRight(20, " ").Substring(0, 20).Trim()

            'recupero chiave reclamo

            Dim chiaveK = 0
            If Not Integer.TryParse(key, chiaveK) OrElse chiaveK <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.reclamoNonValido)
            End If

            Dim fnRec = New PWKernel.FunzioniReclami(Login, Nothing)

            ' Unlike the other operations, the complaint is read through the overload that takes
            ' no connection.
            Dim reclamoVO = fnRec.RecuperaReclamo(chiaveK)

            If reclamoVO.Chiave <= 0 Then
                Throw WSDescException.GenericError(404, "er_RecuperaReclamo_{0}", chiaveK)
            End If

            ' A company switch here rebuilds only `fnRec` and `Utility`, because the company
            ' connection has not been opened yet; it is opened later from the switched `Login`.
            If reclamoVO.DittaOrigine <> Login.Azienda Then
                Dim newLogin = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, reclamoVO.DittaOrigine)
                If newLogin Is Nothing Then
                    Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", reclamoVO.DittaOrigine)
                Else
                    newLogin.Gruppo = Login.Gruppo
                    newLogin.Utente = Login.Utente
                    newLogin.Lingua = Login.Lingua
                    newLogin.validLicense = True
                    Login = newLogin

                    fnRec = New PWKernel.FunzioniReclami(Login, Nothing)
                    Utility = New TelnoVan.TelnoVan(Login)

                End If
            End If
            Login.validLicense = True

            Dim entita = RecuperaEntitaCollegate(connWS)
            If entita.Values.SelectMany(Function(V) V).Contains(reclamoVO.Elemento) = False Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.CommercialComplaints.nonAutorizzatoAReclamo)
            End If

            ' Even an authorized caller gets 403 unless label printing for the customer is enabled
            ' on the complaint.
            If reclamoVO.AbilitaStampaEtichettaACliente = False Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Forbidden")
            End If


            Dim QuantityD = 0.0D

            Dim lista As New List(Of Tuple(Of Integer, Decimal))

            ' `Quantities` is a "|"-separated list of "count:quantity" pairs. Count is an integer
            ' and quantity a decimal parsed with English culture, and both must be positive. An
            ' empty string splits into one empty item with no ":" and gives 400.
            For Each q As String In Quantities.Split("|")
                Dim l = q.Split(":")
                If l.Length <> 2 Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)
                End If
                Dim tmpA As Integer = 0
                Dim tmpD As Decimal = 0.0D
                If Not Integer.TryParse(l(0), tmpA) Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)
                End If
                If Not Decimal.TryParse(l(1), NumberStyles.Any, New CultureInfo("en"), tmpD) Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)
                End If
                If tmpA <= 0 OrElse tmpD <= 0 Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.qtaNonValida)
                End If
                ' The total is the sum of count × quantity. For example, "2:1.5|3:2" gives 2×1.5 +
                ' 3×2 = 9; if the complaint quantity is 8, the request is rejected with 400.
                QuantityD = QuantityD + tmpA * tmpD
                lista.Add(New Tuple(Of Integer, Decimal)(tmpA, tmpD))
            Next


            If QuantityD > reclamoVO.QuantitaReclamo Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.quantitaEtichReclamo)
            End If

            ' The company connection and its transaction are opened only after all validation has
            ' passed.
            connAzi.ConnectionString = Login.DBAziendaString
            connAzi.Open()
            Transaz = connAzi.BeginTransaction

            ' The label printer works inside the transaction and returns the path of the generated
            ' file that is streamed below.
            Dim path As String = Stampe.StampaEtichettaReso(connWS, connAzi, Transaz, Login, Utility, chiaveK, lista)

            ' Printing a label on a complaint in the Inviato state moves it to InGestione within
            ' the same transaction; if the state change fails, the whole call fails and is rolled
            ' back.
            If reclamoVO.StatoReclamo = PWKernel.FunzioniReclami.StatoReclamo.Inviato Then
                If fnRec.CambiaStato(connAzi, Transaz, reclamoVO.Chiave, PWKernel.FunzioniReclami.StatoReclamo.InGestione) = False Then
                    Throw WSDescException.GenericError("CambiaStato Reclamo {0} {1}", reclamoVO.Chiave, PWKernel.FunzioniReclami.StatoReclamo.InGestione.ToString)
                End If
            End If

            connWS.Close()

            Dim contentType As String = MimeMapping.GetMimeMapping(path)
            Dim oFile = New FileInfo(path)
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ctx.OutgoingResponse.ContentType = contentType
            ctx.OutgoingResponse.Headers.Add("content-disposition", "inline;filename=""" & oFile.Name & """")
            ' Same read loop as for attachments: the whole generated file is buffered before the
            ' response is returned.
            Dim fs As FileStream = File.Open(path, FileMode.Open)
            Dim Size As Long = fs.Length
            ctx.OutgoingResponse.ContentLength = Size
            Dim byt(Size - 1) As Byte
            Dim i, lenght As Long
            i = 0
            lenght = 1
            Do While (lenght > 0)
                lenght = fs.Read(byt, i, Size - i)
                i = i + lenght
            Loop
            fs.Close()

            ' The commit comes only after the file has been read, so a failure while reading also
            ' rolls back the state change and any printer writes.
            Transaz.Commit()
            connAzi.Close()
            Return New MemoryStream(byt)
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' The rollback runs before `Finally` closes the connection; the response status is
            ' already set from the exception.
            If Transaz IsNot Nothing Then
                Transaz.Rollback()
            End If
            Return Nothing
        Finally
            If connWS.State <> ConnectionState.Closed Then connWS.Close()
            If connAzi.State <> ConnectionState.Closed Then connAzi.Close()
            Login = currentLogin
            Utility = currentUtility
        End Try
    End Function

    Public Function DeleteComplaint(Key As String) As TelnoVanWS.GetResult(Of Boolean) Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI.DeleteComplaint
        Dim connAzi As New OdbcConnection
        Dim connWS As New OdbcConnection
        Dim Transaz As OdbcTransaction = Nothing
        Dim currentLogin As TelnoVan.TelnoVan.StrutturaLogin = Login
        Dim currentUtility As TelnoVan.TelnoVan = Utility

        Try
            FunzioniWS.InterceptRequest(ctx)

            Dim componenteNumerico As Integer = 0
            ' The key is checked before any connection is opened, so malformed keys cost no
            ' database work.
            If Integer.TryParse(Key, componenteNumerico) = False OrElse componenteNumerico <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.reclamoNonValido)
            End If

            connWS.ConnectionString = Login.DBString
            connWS.Open()

            Dim accesso = FunzioniWS.ValidaRequest(connWS, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)

            Dim functReclami = New FunzioniReclami(Login, Nothing)

            connAzi.ConnectionString = Login.DBAziendaString
            connAzi.Open()

            Dim reclamo = functReclami.RecuperaReclamo(connAzi, componenteNumerico)
            If reclamo.Chiave <= 0 Then
                Throw WSDescException.GenericError(404, "er_RecuperaReclamo_{0}", componenteNumerico)
            End If

            ' The authorization and state checks run against the caller's company data, before any
            ' company switch.
            Dim entita = RecuperaEntitaCollegate(connWS)
            If entita.Values.SelectMany(Function(V) V).Contains(reclamo.Elemento) = False Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.CommercialComplaints.nonAutorizzatoAReclamo)
            End If

            ' Only complaints still in the Nuovo state can be deleted; any other state gives 400.
            If reclamo.StatoReclamo <> FunzioniReclami.StatoReclamo.Nuovo Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.eliminaReclamoNonNuovo)
            End If

            If reclamo.DittaOrigine <> Login.Azienda Then
                Dim newLogin = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, reclamo.DittaOrigine)
                If newLogin Is Nothing Then
                    Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", reclamo.DittaOrigine)
                Else
                    newLogin.Gruppo = Login.Gruppo
                    newLogin.Utente = Login.Utente
                    newLogin.Lingua = Login.Lingua
                    newLogin.validLicense = True
                    Login = newLogin

                    Utility = New TelnoVan.TelnoVan(Login)
                    functReclami = New FunzioniReclami(Login, Nothing)

                    connAzi.Close()
                    connAzi.ConnectionString = Login.DBAziendaString
                    connAzi.Open()
                End If
            End If

            ' The transaction is begun after the possible company switch, so the deletion runs on
            ' the originating company's database.
            Transaz = connAzi.BeginTransaction()

            Dim fnDoc = New FunzioniDocumentale(Login)

            If functReclami.EliminaReclamo(connAzi, Transaz, componenteNumerico) = False Then
                Throw WSDescException.GenericError("er_EliminaReclamo_{0}", Key)
            End If

            connWS.Close()

            ' The web connection is closed before the commit; the delete becomes permanent only
            ' here.
            Transaz.Commit()
            connAzi.Close()

            Return New GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            Log(ex)
            If Transaz IsNot Nothing Then Transaz.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' Failures return a result carrying `False` and the exception description, along with
            ' the exception's status code.
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            If connAzi.State <> ConnectionState.Closed Then connAzi.Close()
            If connWS.State <> ConnectionState.Closed Then connWS.Close()
            Login = currentLogin
            Utility = currentUtility
        End Try
    End Function

    Public Function GetComments(stringKey As String, fromDate As String) As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.ComplaintPortal.ComplaintComment)) Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI.GetComments
        Dim connDITTA As New OdbcConnection
        Dim connWEB As New OdbcConnection
        ' This operation replaces `Utility` but, unlike the others, does not save or restore
        ' `Login` or `Utility`.
        Try

            FunzioniWS.InterceptRequest(ctx)

            connWEB.ConnectionString = Login.DBString
            connWEB.Open()

            Dim accesso = FunzioniWS.ValidaRequest(connWEB, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)

            connDITTA.ConnectionString = Login.DBAziendaString
            connDITTA.Open()

            Dim dictionaryFunction As Dictionary(Of String, String) = Utility.GetFunctions(connWEB, "GestioneReclami", "", True, False)
            Dim dictionaryParams As Dictionary(Of String, String) = Utility.GetParameters(connWEB, "GestioneReclami", "", True)
            Dim dictionary = Utility.GetDictionary(Login.Lingua, String.Concat(Login.RootPath, "\PWNET\Applications\GestioneReclami\Dictionary"), "application")

            Dim functRec = New PWKernel.FunzioniReclami(Login, Nothing)

            Dim functRap = New PWKernel.FunzioniRapportini(Login)
            Dim functDoc = New PWKernel.FunzioniPegasoWeb(Login)

            Dim chiaveN = 0
            ' Only numeric parsing is checked here; zero and negative keys go on to the lookup and
            ' the `Chiave <= 0` check below.
            If Not Integer.TryParse(stringKey, chiaveN) Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.reclamoNonValido)
            End If

            Dim reclamo = functRec.RecuperaReclamo(connDITTA, chiaveN)
            If reclamo.Chiave <= 0 Then
                Throw WSDescException.GenericError(404, "er_RecuperaReclamo_{0}", chiaveN)
            End If

            Dim entita = RecuperaEntitaCollegate(connWEB)
            If entita.Values.SelectMany(Function(V) V).Contains(reclamo.Elemento) = False Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.CommercialComplaints.nonAutorizzatoAReclamo)
            End If


            Dim dtStart As DateTime = DateTime.MinValue
            ' `fromDate` is expected in ISO form with a trailing Z. On parse failure,
            ' `TryParseExact` leaves `dtStart` at `DateTime.MinValue`, and the date filter is
            ' added only when `IsValidDate` accepts the value.
            DateTime.TryParseExact(fromDate, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind, dtStart)


            ' The query combines the company/state filter, the complaint key (an integer, so only
            ' digits are appended) and the exclusion of note type 4. With a start date, only
            ' comments created strictly after it are kept. Results are ordered oldest first.
            Dim sql As String = "SELECT * FROM dt_reclami_note WHERE " & Utility.SQL_DittaStato(functRec.UsaDittaNuovo, True, "DITTA", "")

            sql = sql & " AND CHIAVERECLAMO = " & chiaveN

            sql = sql & " AND TIPONOTA <> " & 4

            If dtStart.IsValidDate Then
                sql = sql & " AND DATACREAZIONE > '" & dtStart.ToSQLDateTime & "'"
            End If
            sql = sql & " ORDER BY DATACREAZIONE ASC"

            ' The page size comes from the pw-max-elements header; a missing, non-numeric, zero or
            ' negative value falls back to 100, and only the first page is fetched.
            Dim maxElement As Integer = 0
            Dim value = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")
            Integer.TryParse(If(value, ""), maxElement)
            If maxElement <= 0 Then maxElement = 100

            sql = sql & Utility.SQL_Paginate(0, maxElement)

            Dim commenti As IEnumerator(Of DataRow) = Utility.GetIEnumerator(connDITTA, sql, Nothing)
            If commenti Is Nothing Then
                Throw WSDescException.GenericError("er_GetIEnumerable_GetComments SQL: {0}", sql)
            End If

            Dim output As New List(Of TelnoVanWS.ComplaintPortal.ComplaintComment)

            ' Display names are cached by creating-user code, so each distinct user is looked up
            ' in an_utenti (name plus surname) once per call.
            Dim mappaUtenti As New Dictionary(Of String, String)
            While commenti.MoveNext

                Dim nomeUtente As String = Nothing

                If mappaUtenti.TryGetValue(commenti.Current("UTENTECREAZIONE"), nomeUtente) = False Then
                    nomeUtente = Utility.GetCodeValue(connWEB, "an_utenti", commenti.Current("UTENTECREAZIONE"), "CODICE", "CONCAT(NOME,' ',COGNOME) ", False, Nothing, "", -1)
                    mappaUtenti(commenti.Current("UTENTECREAZIONE")) = nomeUtente
                End If

                Dim item = New TelnoVanWS.ComplaintPortal.ComplaintComment() With {
                    .Key = commenti.Current("CHIAVE"),
                    .CreatedAt = commenti.Current("DATACREAZIONE"),
                    .CreatedBy = New TelnoVanWS.GenericCodeValue(Of String)(commenti.Current("UTENTECREAZIONE"), nomeUtente),
                    .Content = Utility.ValidateString(commenti.Current("NOTA") & "", TelnoVan.TelnoVan.MatchType.Text)
                    }
                output.Add(item)
            End While

            ' After reading, the caller's access to the conversation is recorded; if that update
            ' fails, the whole call returns an error even though comments were read.
            If functRec.AggiornaAccessoConversazione(connDITTA, Nothing, 0, chiaveN) = False Then
                Throw New Exception("er_AggiornaAccessoConversazione_0")
            End If

            connDITTA.Close()
            connWEB.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.ComplaintPortal.ComplaintComment))(output, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' On failure the list is `Nothing`, and the exception description is returned with its
            ' status code.
            Return New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.ComplaintPortal.ComplaintComment))(Nothing, ex.Description)
        Finally
            If connDITTA.State <> ConnectionState.Closed Then connDITTA.Close()
            If connWEB.State <> ConnectionState.Closed Then connWEB.Close()
        End Try
    End Function


End Class
