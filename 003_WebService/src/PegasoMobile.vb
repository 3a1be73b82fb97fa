' Creates an activity report from a mobile request and returns it as a web service result. The
' request is intercepted and validated against the main database, and then the header, the hours
' and the materials are inserted in one transaction on the company database. If a signature is
' sent, the header is marked signed and that transaction is committed. A PDF is then generated and
' archived in a second transaction, and the report is deleted if either step fails. Users listed
' in a parameter can then be notified, and any error rolls back, sets the HTTP status and returns
' the error description.
Imports System.Data.Odbc
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.Caching
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports PegasoWeb.My.Resources
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVanWS
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS.PegasoMobile.MobileCommessa

Partial Public Class PegasoMobile
    Implements TelnoVanWS.ActivityReport.IActivityReport, TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI, TelnoVanWS.HumanResources.IHumanResourcesAPI, TelnoVanWS.PegasoMobile.IPegasoMobile

#Region " Dichiarazioni "

    ''' <summary>
    ''' Reassigned on every CreateActivityReport call from Login, once the request has been
    ''' validated.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Used to intercept and validate the incoming request before any database work is done.
    ''' </summary>
    Private FunzioniWS As FunzioniAccessiWS
    ''' <summary>
    ''' Read-only context that receives the outgoing HTTP status code when the operation fails.
    ''' </summary>
    Private ReadOnly ctx As WebOperationContext

#End Region

    ''' <summary>
    ''' On success the result wraps the built report with an empty message; on failure it wraps
    ''' Nothing with the exception description.
    ''' </summary>
    Public Function CreateActivityReport(obj As TelnoVanWS.ActivityReport.CreateActivityReportObject) As TelnoVanWS.GetResult(Of TelnoVanWS.ActivityReport.ActivityReport) Implements TelnoVanWS.ActivityReport.IActivityReport.CreateActivityReport

        ' May be Nothing, in which case no material rows are inserted.
        Dim materials = obj.materials

        ' myConn carries the write transaction, while aziendaConn reads the same company database
        ' outside it, for the report object and the PDF.
        Dim myConn As New OdbcConnection
        Dim aziendaConn As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing

        ' Main database connection, used for validation, user lookups, functions and parameters.
        Dim connDB As New OdbcConnection

        Try
            ' Runs before any connection is opened, so a rejected request touches no database.
            FunzioniWS.InterceptRequest(ctx)

            connDB.ConnectionString = Login.DBString
            connDB.Open()
            Dim accessoAbilitato As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(connDB, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            aziendaConn.ConnectionString = Login.DBAziendaString
            aziendaConn.Open()
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            ' The header, hours, materials and signature inserts all share this transaction until
            ' the first commit.
            myTrans = myConn.BeginTransaction

            Dim functions = Utility.GetFunctions(connDB, "GestioneRapportini", "", True, False)
            Dim params = Utility.GetParameters(connDB, "GestioneRapportini", "", True)

            Dim fHR As New PWKernel.FunzioniHR(Login)
            Dim fPW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim fR As New PWKernel.FunzioniRapportini(Login)
            Dim fE As New PWKernel.FunzioniElementi(Login)

            Dim projectObbl As Boolean = params.GetFlag("PROJECTOBBL", False)
            Dim urgentAOM As Boolean = Not params.GetFlag("NASCONDIURGAOM", False)
            Dim abilitaPrivilegi As Boolean = functions.GetFlag("UTENTEPRIVILEGI", False)
            ' A value such as " project " is trimmed and upper-cased to "PROJECT", which gives
            ' True; a missing key gives False.
            Dim paramPrincProject As Boolean = params.ContainsKey("PARAMETROPRINC") AndAlso params("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            Dim errMsg As String = Nothing

            Dim ele = fE.PrelevaAnagraficaElementi(myConn, myTrans, obj.customer, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaNoIndirizzo, False, True, False, False, False)
            ' An empty code means the customer was not found, so nothing is inserted.
            If ele.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & obj.customer)

            ' The request date as an integer is compared with the obsolescence value, so a report
            ' dated on or after it is refused.
            If Utility.IsDate(CStr(ele.AttributiFinanziari.DataObsolescenza)) AndAlso obj.date.ToInt >= ele.AttributiFinanziari.DataObsolescenza Then
                Throw New Exception("at_clienteobsoleto")
            End If

            ' When a project is mandatory, any single timetable row with a code of zero or less
            ' rejects the whole request.
            If projectObbl AndAlso obj.timetable.Any(Function(t) t.project.Code <= 0) Then
                errMsg = "Project obbligatorio"
            End If

            If errMsg IsNot Nothing Then
                ' Validation failures return 400 and are not logged as errors.
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, errMsg)
            End If

            ' One code per timetable row, in order, with duplicates kept.
            Dim listaCodDip = obj.timetable.Select(Function(t) t.employee.code).ToList

            Dim chiaveTestata As Integer = fR.InserisciTestataRapportino(myConn, myTrans, obj.date.ToInt, obj.customer, listaCodDip, obj.note, obj.workOrder, obj.additionalNotes)
            ' A key of zero or less means the header insert failed, and the catch block rolls
            ' back.
            If chiaveTestata <= 0 Then
                Throw WSDescException.GenericError("er InserisciTestataRapportino {0} {1} {2}", Login.Utente,
                                                   obj.customer, listaCodDip.Concat(","))
            End If

            For Each t In obj.timetable

                ' Durations are truncated to whole minutes, so 90.7 minutes is stored as 90.
                Dim chiaveOra As Integer = fR.InserisciOraRapportino(myConn, myTrans, chiaveTestata, obj.date.ToInt,
                                           t.employee.code, t.startTime, t.endTime, CInt(Fix(t.duration.TotalMinutes)),
                                           CInt(Fix(t.tripDuration.TotalMinutes)), t.tripLength, t.note, t.type, t.urgent, t.warranty, t.project.Code,
                                           t.freeExit, t.activityEnded)
                If chiaveOra <= 0 Then
                    Throw WSDescException.GenericError("er InserisciOraRapportino {0} {1} {2}", Login.Utente, chiaveTestata, t.employee.code)
                End If

            Next

            If materials IsNot Nothing Then
                For Each m In materials
                    ' The blank string and zero arguments fill the remaining material fields, and
                    ' a result of zero or less aborts the whole report.
                    If 0 >= fR.InserisciMaterialeRapportino(myConn, myTrans, chiaveTestata, m.Material, m.SelectedQty, m.SelectedUM, "", 0D, "") Then
                        Throw WSDescException.GenericError("er InserisciMaterialeRapportino {0}", chiaveTestata)
                    End If
                Next
            End If

            ' Read back on myConn inside the transaction, so the rows that are not yet committed
            ' are visible.
            Dim testata = fR.RecuperaTestataRapportino(myConn, myTrans, chiaveTestata, False)
            If testata.Chiave <= 0 Then
                Throw WSDescException.GenericError("er RecuperaTestataRapportino {0}", chiaveTestata)
            End If

            Dim ListaMat As List(Of PWKernel.FunzioniRapportini.MaterialeRapportino) = fR.RecuperaListaMaterialeRapportino(myConn, myTrans, chiaveTestata)
            If ListaMat Is Nothing Then
                Throw WSDescException.GenericError("er RecuperaListaMaterialeRapportino {0}", chiaveTestata)
            End If

            ' Se definito, se all'interno del dict params c'è il paramentro UTNOTIFICACREAZIONE allora inivio notifca agli username all'interno di params("UTNOTIFICACREAZIONE")
            Dim activityReport = New TelnoVanWS.ActivityReport.ActivityReport(testata, Login, Utility, aziendaConn, connDB, New Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente), fPW, ListaMat, abilitaPrivilegi, paramPrincProject)
            ' The report object is already built, so its signed fields are filled only after the
            ' PDF has been archived.
            If Not obj.signature Is Nothing AndAlso obj.signature.SVGString.IsNotEmpty Then

                Dim signDate = DateTime.Now
                ' The signatory is passed as a parameter, and the update must affect exactly one
                ' row or the report is refused.
                Dim strSql As String = "UPDATE dt_rapportini_head SET  FIRMATO = 1, FIRMATARIO = ?, DATAFIRMA = '" + signDate.ToSQLDateTime + "' WHERE CHIAVE = " & chiaveTestata
                Dim cmd As OdbcCommand = New OdbcCommand(strSql, myConn, myTrans)
                cmd.Parameters.AddWithValue("@FIRMATARIO", Utility.ValidateString(obj.signature.Signatory, TelnoVan.TelnoVan.MatchType.Testo))
                If cmd.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_FirmaRapportino_" & chiaveTestata)
                End If
                ' Commits the header, hours, materials and signature. Failures after this point
                ' cannot roll them back, which is why the inner catch deletes the report.
                myTrans.Commit()


                'Generazione PDF Rapportino
                Dim strNomeFile As String = ""

                Dim fD = New PWKernel.FunzioniDocumentale(Login)
                Dim r As New PWReport.PWReport(Login, functions, params)
                ' The customer is read again to get the language and country used for the PDF.
                Dim clienteReport = fE.PrelevaAnagraficaElementi(aziendaConn, testata.Cliente, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaNoIndirizzo, False, False, False, False, False)
                Try
                    Dim addInserts As New Hashtable
                    addInserts.Add("firma", obj.signature.SVGString)
                    addInserts.Add("rotfirma", obj.signature.Rotations)
                    ' The signature SVG and its rotation go in as extra inserts, and the file name
                    ' is built from the sanitised report number.
                    strNomeFile = r.GeneraPDF(aziendaConn, connDB, PWReport.PWReport.TipoStampa.Rapportino,
                                              "Rapportino", clienteReport.Lingua, clienteReport.Nazione, testata.Chiave,
                                              "Rapportino_" + Utility.ValidateString(testata.Numero, TelnoVan.TelnoVan.MatchType.NomeFile), False, addInserts, "", "")

                    'Errore memorizzazione Report
                    If strNomeFile.IsEmpty Then
                        Throw New Exception("Errore generazione report")
                    End If

                    'Associazione report ai rapportini 
                    myTrans = myConn.BeginTransaction
                    ' A new transaction is needed because the previous one was committed; a key of
                    ' zero or less means archiving failed.
                    Dim idattach As Integer = fR.ArchiviaDocRapportino(myConn, myTrans, chiaveTestata, strNomeFile)
                    If idattach <= 0 Then
                        Throw New Exception("Errore archiviazione report")
                    End If
                    Dim proprieta As PWKernel.FunzioniDocumentale.DocumentProperty = fD.ProprietaDocumento(myConn, myTrans, idattach)
                    ' Commits only the attachment link.
                    myTrans.Commit()

                    ' Set only after the archive commit succeeds, so a returned report is marked
                    ' signed only when its PDF is stored.
                    activityReport.signed = True
                    activityReport.signedBy = obj.signature.Signatory
                    activityReport.signedAt = signDate
                Catch ex2 As Exception
                    Utility.LogRecord(ex2, Login.Utente)
                    ' Deletes the already committed report. If the deletion fails, a new exception
                    ' replaces the original one; otherwise the original is rethrown to the outer
                    ' catch.
                    If Not fR.EliminaRapportino(chiaveTestata) Then
                        Throw New Exception("er_EliminaRapportino_" & chiaveTestata)
                    End If
                    Throw
                End Try
            Else
                ' Without a signature, this single commit persists everything inserted above.
                myTrans.Commit()
            End If


            activityReport.key = chiaveTestata

            ' A value of "a,,b" gives {"a","b"}, and a missing parameter gives an empty array, so
            ' no notification is sent.
            Dim notificaCreazione() As String = If(params.GetString("UTNOTIFICACREAZIONE", Nothing), "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            'Preparazione notifica 
            If notificaCreazione.Length > 0 Then

                ' The creator's full name, which fills the %UTCREAZIONE% placeholder.
                Dim utenteCreazione = Utility.GetCodeValue(connDB, "an_utenti", Login.Utente, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1)
                Dim dataRap As String = obj.date.ToString("dd/MM/yyyy")
                Dim cliente = ele.RagioneSociale

                Dim replacements As New Dictionary(Of String, String) From {
                    {"%UTCREAZIONE%", CStr(utenteCreazione)},
                    {"%DATA%", dataRap},
                    {"%CLIENTE%", cliente}
                }

                Dim Dict As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "/PWNET/Applications/GestioneRapportini/Dictionary", "application")

                ' Each placeholder is replaced in turn in the translated text; a missing
                ' translation gives the key itself (Translate with an empty default).
                Dim titolo As String = replacements.Aggregate(Dict.Translate("titolonotificains", ""), Function(s, kvp) s.Replace(kvp.Key, kvp.Value))
                Dim testo As String = replacements.Aggregate(Dict.Translate("testonotificains", ""), Function(s, kvp) s.Replace(kvp.Key, kvp.Value))
                ' Each listed user gets the same title and text, linked to the report key, with a
                ' mail flag set.
                For Each codUtente In notificaCreazione
                    fPW.InserisciNotifica(myConn, myTrans, titolo, testo, codUtente, DateTime.Now, CStr(activityReport.key), "GestioneRapportini", "", PWKernel.FunzioniPegasoWeb.SendMail.Si, PWKernel.FunzioniPegasoWeb.TipoNotifica.Standard, False, False)
                Next
            End If

            ' Closed on success here; the Finally block closes whatever an exception left open.
            aziendaConn.Close()
            myConn.Close()
            connDB.Close()

            Return New TelnoVanWS.GetResult(Of TelnoVanWS.ActivityReport.ActivityReport)(activityReport, "")
        Catch ex As Exception
            ' Rolls back whatever is still pending, then maps the exception to the response status
            ' and description.
            myTrans.TryRollback()
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode()
            Return New TelnoVanWS.GetResult(Of TelnoVanWS.ActivityReport.ActivityReport)(Nothing, ex.Description)
        Finally
            ' Each connection is closed only if it is still open, so a connection that failed to
            ' open or was already closed is left alone.
            If aziendaConn.State <> ConnectionState.Closed Then aziendaConn.Close()
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
            If connDB.State <> ConnectionState.Closed Then connDB.Close()
        End Try
    End Function
End Class
