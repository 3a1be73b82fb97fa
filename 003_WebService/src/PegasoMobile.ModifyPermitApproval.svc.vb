' Implements three human-resources web operations of the PegasoMobile service over ODBC: changing
' the dates and justification of an existing permit request, returning the permit configuration a
' client needs (logged employee, subordinates, selectable employees and justifications, notice and
' expiring days, approval capability), and approving or rejecting a request. Each operation
' follows the same sequence: parse the key and body, open the connection on Login.DBString and
' validate the request with it, rebuild the shared Utility member, open company connections on
' Login.DBAziendaString, load the HR_GestDipendenti functions, parameters and dictionary, then run
' its checks. Failing checks record an HTTP status in StatusException and throw; the Catch logs,
' rolls back any open transaction, writes that status to the response and returns a GetResult
' holding only the message. Finally closes every connection left open.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Net
Imports System.ServiceModel.Description
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources
Imports PWKernel
Imports TelnoVanWS
Imports TelnoVan.Extensions
Imports TelnoVanWS.PegasoMobile
Imports PWReportConsts

Partial Public Class PegasoMobile
    Implements IActivityReport
    Implements ICommercialComplaintsAPI
    Implements IHumanResourcesAPI
    Implements IPegasoMobile

    ''' <summary>
    ''' Rewrites the period, justification and note of an existing permit request owned by the
    ''' logged employee, then returns the updated request as a PermitInfo. All writes and both reads
    ''' of the request go through one transaction on cnAzienda, so the final read sees the
    ''' uncommitted update; cnUtility is a second connection to the same database used for lookups
    ''' outside that transaction.
    ''' </summary>
    Public Function ModifyPermit(key As String, obj As HumanResources.PermitUpdate) As GetResult(Of PermitInfo) Implements IHumanResourcesAPI.ModifyPermit
        Dim ResultData As PermitInfo
        ' Stays OK unless a check assigns a specific code; the Catch uses it to decide between
        ' that code and one derived from the exception.
        Dim StatusException As Net.HttpStatusCode = Net.HttpStatusCode.OK

        Dim cnAzienda As New OdbcConnection
        Dim cnUtility As New OdbcConnection
        Dim cnVenditori As New OdbcConnection
        ' Nothing until the transaction is begun, so the Catch only rolls back when there is
        ' something to roll back.
        Dim odbTrans As OdbcTransaction = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim PermitID As Integer = 0
            ' TryParse failure and zero or negative keys are both rejected; "12" passes, "abc",
            ' "0" and "-3" end with 400.
            If Not Integer.TryParse(key, PermitID) OrElse PermitID <= 0 Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Invalid permit ID")
            End If

            If obj Is Nothing Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Invalid object data")
            End If

            ' This connection is opened first because request validation and the lookup of the
            ' logged employee both run on it.
            cnVenditori.ConnectionString = Login.DBString
            cnVenditori.Open()

            Dim l_utenteLoggato As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(cnVenditori, ctx, Login)

            ' Utility is a member of the partial class and is rebuilt from Login on every call
            ' before any of its methods are used below.
            Utility = New TelnoVan.TelnoVan(Login)

            cnAzienda.ConnectionString = Login.DBAziendaString
            cnAzienda.Open()

            cnUtility.ConnectionString = Login.DBAziendaString
            cnUtility.Open()

            ' Begun before the first read of the request so that the read, the update and the
            ' re-read all share it.
            odbTrans = cnAzienda.BeginTransaction()

            Dim MyFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(cnVenditori, "HR_GestDipendenti", "", True, False)
            Dim MyParameters As Dictionary(Of String, String) = Utility.GetParameters(cnVenditori, "HR_GestDipendenti", "", True)

            Dim FunzioniHR As New PWKernel.FunzioniHR(Login)
            Dim FunzAccessoWeb As New PWKernel.FunzioniPegasoWeb(Login)

            ' Validate permit exists and belongs to current user
            Dim VariazionePermesso As FunzioniHR.RichiestaPermesso = FunzioniHR.RecuperaRichiestaPermesso(cnAzienda, odbTrans, PermitID)
            ' A key of zero or less on the returned structure means no request was found for
            ' PermitID, answered with 404.
            If VariazionePermesso.Chiave <= 0 Then
                StatusException = Net.HttpStatusCode.NotFound
                Throw New Exception("er_RecuperaRichiestaPermesso_" & PermitID)
            End If

            Dim UtentiHR As String = ""
            If MyParameters.ContainsKey("LISTAUTENTIHR") AndAlso (MyParameters.Item("LISTAUTENTIHR") & "").Trim <> "" Then
                UtentiHR = (MyParameters.Item("LISTAUTENTIHR") & "").Trim
            End If

            Dim MyDizionario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")

            ' Validate that current user owns this permit
            Dim CodDipendenteLoggato As String = FunzAccessoWeb.RecuperaDipendenteLegatoAdUtente(cnVenditori, Login.Azienda, Login.Utente)

            ' Only Nothing is rejected here; an empty code still reaches the ownership comparison
            ' below.
            If CodDipendenteLoggato Is Nothing Then
                StatusException = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Errore nel recupero del dipendente")
            End If

            ' The logged employee must be exactly the Dipendente stored on the request; any other
            ' employee gets 401, before the request's state is examined.
            If CodDipendenteLoggato <> VariazionePermesso.Dipendente Then
                StatusException = Net.HttpStatusCode.Unauthorized
                Throw New Exception("Non autorizzato ad eliminare la richiesta")
            End If

            ' Check modification status
            If VariazionePermesso.StatoApprovazione <> FunzioniHR.Approvazione.Rilasciato Then
                StatusException = Net.HttpStatusCode.Forbidden
                Throw New Exception("Impossibile modificare una richiesta rilasciata")
            End If

            ' Get employee data
            Dim DatiDipendente As New FunzioniHR.DatiHrDipendente
            DatiDipendente = FunzioniHR.PrelevaAnagraficaDatiHR(cnUtility, VariazionePermesso.Dipendente)
            If DatiDipendente.Codice.IsEmpty Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Impossibile trovare il dipendente con codice '" & VariazionePermesso.Dipendente & "'")
            End If

            ' Get and validate justification code
            If obj.Justificative.IsEmpty Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Non autorizzato ad inserire una richiesta")
            End If

            ' The code is looked up on cnUtility, outside the transaction; an empty Codice on the
            ' result means it does not exist, and the found Codice is what gets stored.
            Dim AnagGiustifUsed As FunzioniHR.AnagraficaGiustif = FunzioniHR.RecuperaAnagraficaGiustif(cnUtility, obj.Justificative)
            If AnagGiustifUsed.Codice.IsEmpty Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Impossibile trovare il giustificativo con codice '" & obj.Justificative & "'")
            End If

            ' Validate dates
            If Not obj.StartDate.IsValidDate OrElse Not obj.EndDate.IsValidDate Then
                StatusException = Net.HttpStatusCode.BadRequest
                ' Messages come from the HR_GestDipendenti dictionary in the login language when
                ' the key exists, otherwise from the Italian fallback written here.
                Throw New Exception(If(MyDizionario.ContainsKey("er_datagg"), MyDizionario("er_datagg"), "Data non valida"))
            End If

            ' Handle date range vs time range logic
            Dim ReturnValue As Boolean = False
            ' Requests spanning different calendar days are treated as whole-day ranges; same-day
            ' requests fall through to the ElseIf chain, which either keeps the given times, or,
            ' when both are at midnight, replaces them with the employee's shift times.
            If obj.EndDate.Date <> obj.StartDate.Date Then
                ' Date range
                obj.StartDate = obj.StartDate.Date ' Remove time
                ' Truncating both ends first means the order check below compares days only, so a
                ' range from day D 18:00 to day D+1 08:00 becomes D 00:00 to D+1 00:00.
                obj.EndDate = obj.EndDate.Date     ' Remove time
                If obj.EndDate.Date < obj.StartDate.Date Then
                    StatusException = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(MyDizionario.ContainsKey("er_datagg"), MyDizionario("er_datagg"), "Data non valida"))
                End If

                ' Both ends of a range must be today or later; a range starting yesterday is
                ' rejected even if it ends in the future.
                If obj.StartDate.Date < DateTime.Today Then
                    StatusException = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(MyDizionario.ContainsKey("at_range_datada"), MyDizionario("at_range_datada"), "Data inizio range non valida"))
                End If

                If obj.EndDate.Date < DateTime.Today Then
                    StatusException = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(MyDizionario.ContainsKey("at_range_dataa"), MyDizionario("at_range_dataa"), "Data fine range non valida"))
                End If
            ElseIf obj.StartDate.Date < Date.Today Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception(If(MyDizionario.ContainsKey("at_datagg"), MyDizionario("at_datagg"), "Data non valida"))
            ElseIf obj.EndDate < obj.StartDate Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception(If(MyDizionario.ContainsKey("er_giorno_orarioda_orarioa"), MyDizionario("er_giorno_orarioda_orarioa"), "Data non valida"))
            ElseIf obj.EndDate.IsMidNight AndAlso obj.StartDate.IsMidNight Then
                ' Time range - get shift times
                Dim DatiControlloAccessi As FunzioniHR.DatiControlloAccessi = FunzioniHR.RecuperaDatiControlloAccesso(cnUtility, VariazionePermesso.Dipendente)
                ' Concatenating with an empty string turns a Nothing code into an empty one, so
                ' Trim cannot fail on a missing record.
                If (DatiControlloAccessi.CodDipendente & "").Trim = "" Then
                    StatusException = Net.HttpStatusCode.BadRequest
                    Throw New Exception("Impossibile trovare dati controllo accesso per il dipendente '" & VariazionePermesso.Dipendente & "'")
                End If

                ' The shift calendar is keyed by the start day's year, obj.StartDate.ToInt, the
                ' employee's Squadra from the access-control data and the employee code.
                Dim CalendarioTurno As FunzioniHR.CalendarioTurni = FunzioniHR.RecuperaCalendarioTurno(cnUtility, obj.StartDate.Year, obj.StartDate.ToInt, DatiControlloAccessi.Squadra, VariazionePermesso.Dipendente)
                If (CalendarioTurno.CodiceTurno & "").Trim = "" Then
                    StatusException = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(MyDizionario.ContainsKey("at_nessunturnopresente"), MyDizionario("at_nessunturnopresente"), "Non è presente un turno per il giorno selezionato"))
                End If

                ' The calendar entry only names the shift; its start and end times come from this
                ' second lookup.
                Dim TurnoTrovato As FunzioniHR.Turno = FunzioniHR.RecuperaTurno(cnUtility, (CalendarioTurno.CodiceTurno & "").Trim, False)
                If (TurnoTrovato.Codice & "").Trim = "" Then
                    StatusException = Net.HttpStatusCode.InternalServerError
                    Throw New Exception(If(MyDizionario.ContainsKey("er_RecuperaTurno"), MyDizionario("er_RecuperaTurno"), "Impossibile recuperare il turno"))
                End If

                ' Both dates are still at midnight here, so adding the shift times yields the
                ' shift boundaries: with a shift 08:00 to 17:00, day D 00:00 to D 00:00 becomes D
                ' 08:00 to D 17:00.
                obj.StartDate = obj.StartDate.Add(TurnoTrovato.OraInizioTurno)
                obj.EndDate = obj.EndDate.Add(TurnoTrovato.OraFineTurno)

                ReturnValue = True ' Is time range
            End If

            ' Validate notice days
            Dim GiorniPreavvisoRichiesta As Integer = 1
            If MyParameters.ContainsKey("GIORNIPREAVVISORICHIESTA") AndAlso (MyParameters.Item("GIORNIPREAVVISORICHIESTA") & "").Trim <> "" Then
                GiorniPreavvisoRichiesta = Integer.Parse((MyParameters.Item("GIORNIPREAVVISORICHIESTA") & "").Trim)
            End If

            ' Check notice days for when the permit begins
            If GiorniPreavvisoRichiesta > 0 Then
                Dim GiorniPreavvisoRichiestaCalcoloDate As DateTime = Date.Today
                GiorniPreavvisoRichiestaCalcoloDate = GiorniPreavvisoRichiestaCalcoloDate.AddDays(GiorniPreavvisoRichiesta)

                ' The start must be on or after today plus the notice days: with 2 days, a start
                ' of today+1 fails and today+2 passes, since the comparison is strict and uses
                ' dates only.
                If GiorniPreavvisoRichiestaCalcoloDate.Date > obj.StartDate.Date Then
                    StatusException = Net.HttpStatusCode.BadRequest
                    ' %PARAMETRO% in the chosen message is replaced with the configured number of
                    ' notice days.
                    Throw New Exception(If(MyDizionario.ContainsKey("at_giornipreavviso"), MyDizionario("at_giornipreavviso"), "ogni richiesta necessita di almeno %PARAMETRO% giorni di avviso").Replace("%PARAMETRO%", GiorniPreavvisoRichiesta))
                End If
            End If

            ' Modify the permit
            If Not FunzioniHR.ModificaRichiestaPermesso(cnAzienda, odbTrans, PermitID, obj.StartDate, obj.EndDate, AnagGiustifUsed.Codice, obj.Note, ReturnValue) Then
                ' No status is assigned for this failure, so the Catch derives the response code
                ' from the exception.
                Throw New Exception("er_ModificaRichiestaPermesso_" & PermitID)
            End If

            Dim Responsabile As String = If(String.IsNullOrWhiteSpace(VariazionePermesso.Responsabile), Nothing, Utility.GetCodeValue(cnUtility, "an_hr_dipendenti", VariazionePermesso.Responsabile, "CODICE", "CONCAT(NOME, ' ', COGNOME)", True, Nothing, "", -1))

            ' Get modified permit and prepare result
            Dim ModifiedPermit As FunzioniHR.RichiestaPermesso = FunzioniHR.RecuperaRichiestaPermesso(cnAzienda, odbTrans, PermitID)
            If ModifiedPermit.Chiave <= 0 Then
                StatusException = Net.HttpStatusCode.InternalServerError
                Throw New Exception("er_RecuperaRichiestaPermesso_" & PermitID)
            End If
            ' Built while cnUtility and cnVenditori are still open because the constructor
            ' receives them; closing them earlier would leave it without connections.
            ResultData = New PermitInfo(ModifiedPermit,
                                                  Login,
                                                  Utility,
                                                  cnUtility,
                                                  cnVenditori,
                                                  MyDizionario,
                                                  Login.Lingua)

            cnVenditori.Close()
            ' The commit must precede cnAzienda.Close because the transaction belongs to that
            ' connection.
            odbTrans.Commit()
            cnAzienda.Close()
            cnUtility.Close()
            Return New GetResult(Of PermitInfo)(ResultData, "")

        Catch ex As Exception
            Log(ex)
            ' Undoes the update when any step after BeginTransaction failed, including the final
            ' re-read or the PermitInfo construction.
            If Not odbTrans Is Nothing Then odbTrans.Rollback()

            ' A status set by a check wins; otherwise the code comes from ex.StatusCode(), as for
            ' the failed update or a parse error.
            ctx.OutgoingResponse.StatusCode = If(StatusException = Net.HttpStatusCode.OK, ex.StatusCode(), StatusException)

            ' The result carries Nothing as data and the exception message, which for several
            ' checks is a dictionary key-like code such as er_RecuperaRichiestaPermesso_ followed
            ' by the ID.
            Return New GetResult(Of PermitInfo)(Nothing, ex.Message)
        Finally
            ' Runs on success and failure alike; connections already closed on the success path
            ' are skipped by the state checks.
            If cnAzienda.State <> ConnectionState.Closed Then cnAzienda.Close()
            If cnUtility.State <> ConnectionState.Closed Then cnUtility.Close()
            If cnVenditori.State <> ConnectionState.Closed Then cnVenditori.Close()
        End Try
    End Function

    ''' <summary>
    ''' Read-only call that gathers everything a client needs to build a permit request: the logged
    ''' employee, whether the user is an HR user, the subordinate tree, the employees and
    ''' justifications the user may choose, the notice and expiring days and whether the employee
    ''' may approve. No transaction is opened.
    ''' </summary>
    Public Function GetConfiguration() As GetResult(Of PermitConfiguration) Implements IHumanResourcesAPI.GetConfiguration
        Dim StatusException As Net.HttpStatusCode = Net.HttpStatusCode.OK

        Dim cnAzienda As New OdbcConnection
        Dim cnVenditori As New OdbcConnection

        Try
            FunzioniWS.InterceptRequest(ctx)
            cnVenditori.ConnectionString = Login.DBString
            cnVenditori.Open()

            Dim l_utenteLoggato As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(cnVenditori, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            cnAzienda.ConnectionString = Login.DBAziendaString
            cnAzienda.Open()

            Dim Configuration As New PermitConfiguration

            Dim MyFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(cnVenditori, "HR_GestDipendenti", "", True, False)

            Dim MyParameters As Dictionary(Of String, String) = Utility.GetParameters(cnVenditori, "HR_GestDipendenti", "", True)

            Dim MyDizionario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")

            Dim FunzioniHR As New PWKernel.FunzioniHR(Login)
            Dim Rapportini As New PWKernel.FunzioniRapportini(Login)
            Dim FunzAccessoWeb As New PWKernel.FunzioniPegasoWeb(Login)

            Dim CodDipendenteLoggato As String = FunzAccessoWeb.RecuperaDipendenteLegatoAdUtente(cnVenditori, Login.Azienda, Login.Utente)
            ' May be Nothing when the user is not linked to an employee; later steps treat it as
            ' empty, and the HR record lookup at the end then fails with 400.
            Configuration.Employee = CodDipendenteLoggato

            Dim UtentiHR As String = ""
            If MyParameters.ContainsKey("LISTAUTENTIHR") AndAlso (MyParameters.Item("LISTAUTENTIHR") & "").Trim <> "" Then
                UtentiHR = (MyParameters.Item("LISTAUTENTIHR") & "").Trim
            End If
            ' The HR list is split on commas and matched exactly against Login.Utente, without
            ' trimming: with "ANNA,MARCO" both users match, with "ANNA, MARCO" the entry " MARCO"
            ' does not match "MARCO".
            Configuration.IsHRUser = UtentiHR.Split(CChar(",")).Contains(Login.Utente)

            Dim ListDipendentiSottoposti As New ArrayList
            ' Without a linked employee the subordinate list stays an empty ArrayList instead of
            ' being loaded.
            If (CodDipendenteLoggato & "").Trim <> "" Then
                ListDipendentiSottoposti = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(cnAzienda, (CodDipendenteLoggato & "").Trim)
                If ListDipendentiSottoposti Is Nothing Then
                    Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & (CodDipendenteLoggato & "").Trim)
                End If
            End If
            ' Every element must be a String, otherwise Cast throws an InvalidCastException while
            ' building the list.
            Configuration.Subordinates = ListDipendentiSottoposti.Cast(Of String).ToList

            ' Base query over all employees filtered by the company and status condition built by
            ' Utility.SQL_DittaStato.
            Dim Sql As String = "SELECT CODICE,CONCAT(NOME, ' ', COGNOME) AS DESCRIZIONE FROM an_hr_dipendenti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            ' The IN restriction applies when GESTISCITUTTIDIP is missing, blank or parses to
            ' False; only a value parsing to True lists every employee, and a non-boolean value
            ' makes Boolean.Parse throw.
            If Not (MyFunzioni.ContainsKey("GESTISCITUTTIDIP") AndAlso (MyFunzioni.Item("GESTISCITUTTIDIP") & "").Trim <> "") OrElse Not Boolean.Parse((MyFunzioni.Item("GESTISCITUTTIDIP") & "").Trim) Then
                Sql = Sql & " AND CODICE IN ("
                For Each DipSottoposto As String In ListDipendentiSottoposti
                    If (DipSottoposto & "").Trim <> "" Then
                        ' Single quotes are doubled so codes can be embedded as SQL literals;
                        ' blank codes are skipped.
                        Sql = Sql & "'" & (DipSottoposto & "").Trim.Replace("'", "''") & "',"
                    End If
                Next
                ' The logged employee's own code always closes the list, so it is never empty:
                ' subordinates A01 and B'02 with logged M01 give IN ('A01','B''02','M01').
                Sql = Sql & "'" & (CodDipendenteLoggato & "").Trim.Replace("'", "''") & "')"
            End If

            ' Nothing from GetIEnumerator is reported as a server error; an empty result just
            ' yields an empty Employees list.
            Dim Employees As IEnumerator(Of DataRow) = Utility.GetIEnumerator(cnAzienda, Sql, New TimeSpan)
            If Employees Is Nothing Then
                StatusException = Net.HttpStatusCode.InternalServerError
                Throw New Exception("er_GetIEnumerator_GetEmployees")
            End If

            Configuration.Employees = New List(Of GenericCodeValue(Of String))

            Do While Employees.MoveNext
                ' Each row becomes a code/description pair, the description being name and surname
                ' joined by a space in the query.
                Configuration.Employees.Add(New GenericCodeValue(Of String)(Employees.Current("CODICE"), Employees.Current("DESCRIZIONE")))
            Loop

            Sql = "SELECT * FROM an_hr_giustif WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            ' Only justifications flagged as needing approval are offered.
            Sql = Sql & " AND RICHIESTAAPPROVAZIONE = 1"
            ' Same pattern as GESTISCITUTTIDIP: unless GESTISCIPRESENZE parses to True, the
            ' justification types are narrowed.
            If Not (MyFunzioni.ContainsKey("GESTISCIPRESENZE") AndAlso (MyFunzioni.Item("GESTISCIPRESENZE") & "").Trim <> "") OrElse Not Boolean.Parse((MyFunzioni.Item("GESTISCIPRESENZE") & "").Trim) Then
                If MyFunzioni.ContainsKey("TIPIGIUSTABIL") AndAlso (MyFunzioni.Item("TIPIGIUSTABIL") & "").Trim <> "" Then
                    ' TIPIGIUSTABIL is inserted into the IN clause exactly as configured, so it
                    ' must already be a comma-separated list valid in SQL.
                    Sql = Sql & " AND TIPOGIUST IN (" & (MyFunzioni.Item("TIPIGIUSTABIL") & "").Trim & ")"
                Else
                    ' Without a configured type list the filter falls back to TIPOGIUST = -1.
                    Sql = Sql & " AND TIPOGIUST = -1"
                End If
            End If
            Dim GiustifDisponibili As IEnumerator(Of DataRow) = Utility.GetIEnumerator(cnAzienda, Sql, New TimeSpan)
            If GiustifDisponibili Is Nothing Then
                StatusException = Net.HttpStatusCode.InternalServerError
                Throw New Exception("er_GetIEnumerator_GetJustif")
            End If

            Configuration.Justificatives = New List(Of JustificativeRegistry)

            Do While GiustifDisponibili.MoveNext
                ' Each row is mapped through RiempiStrutturaAnagraficaGiustif, which reads the
                ' enumerator's current row; results with an empty Codice are dropped.
                Dim Giustificativo As FunzioniHR.AnagraficaGiustif = FunzioniHR.RiempiStrutturaAnagraficaGiustif(GiustifDisponibili)
                If Giustificativo.Codice.IsNotEmpty Then
                    Configuration.Justificatives.Add(New JustificativeRegistry(Giustificativo))
                End If
            Loop

            ' Same default and parsing rule as the notice check in ModifyPermit, so the client
            ' sees the value the server enforces.
            Dim GiorniPreavvisoRichiesta As Integer = 1
            If MyParameters.ContainsKey("GIORNIPREAVVISORICHIESTA") AndAlso (MyParameters.Item("GIORNIPREAVVISORICHIESTA") & "").Trim <> "" Then
                GiorniPreavvisoRichiesta = Integer.Parse((MyParameters.Item("GIORNIPREAVVISORICHIESTA") & "").Trim)
            End If
            Configuration.NoticeDays = GiorniPreavvisoRichiesta

            ' Defaults to 1 when GIORNIRICHIESTAINSCADENZA is missing or blank; a non-numeric
            ' value throws.
            Dim GiorniRichiestaInScadenza As Integer = 1
            If MyParameters.ContainsKey("GIORNIRICHIESTAINSCADENZA") AndAlso (MyParameters.Item("GIORNIRICHIESTAINSCADENZA") & "").Trim <> "" Then
                GiorniRichiestaInScadenza = Integer.Parse((MyParameters.Item("GIORNIRICHIESTAINSCADENZA") & "").Trim)
            End If
            Configuration.ExpiringDays = GiorniRichiestaInScadenza

            Dim DatiDipendenteHR As FunzioniHR.DatiHrDipendente

            ' Looked up on cnAzienda here, while the other two methods use cnUtility for the same
            ' lookup.
            DatiDipendenteHR = FunzioniHR.PrelevaAnagraficaDatiHR(cnAzienda, CodDipendenteLoggato)
            If DatiDipendenteHR.Codice.IsEmpty Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Impossibile trovare il dipendente con codice '" & CodDipendenteLoggato & "'")
            End If
            ' Any approval level other than Nessuno counts as able to approve, the same rule
            ' ChangeApproval enforces.
            Configuration.CanApprove = DatiDipendenteHR.ApprovazionePermessi <> FunzioniHR.PermessoApprovazione.Nessuno
            cnAzienda.Close()

            cnVenditori.Close()

            ' Set explicitly because this path never touches StatusException.
            ctx.OutgoingResponse.StatusCode = Net.HttpStatusCode.OK

            Return New GetResult(Of PermitConfiguration)(Configuration, "")

        Catch ex As Exception
            Log(ex)

            ctx.OutgoingResponse.StatusCode = If(StatusException = Net.HttpStatusCode.OK, ex.StatusCode(), StatusException)

            Return New GetResult(Of PermitConfiguration)(Nothing, ex.Message)
        Finally
            If cnAzienda.State <> ConnectionState.Closed Then cnAzienda.Close()
            If cnVenditori.State <> ConnectionState.Closed Then cnVenditori.Close()
        End Try
    End Function

    ''' <summary>
    ''' Approves or rejects a submitted permit request on behalf of the logged employee. Three
    ''' connections carry their own transactions: cnAzienda from the start, cnVenditori and
    ''' cnManagerSystem only after every check has passed; all three are handed to
    ''' CambiaStatoApprovazioneRichiesta and committed together, while cnUtility serves lookups
    ''' without a transaction.
    ''' </summary>
    Public Function ChangeApproval(Key As String, Obj As PermitApproval) As GetResult(Of Boolean) Implements IHumanResourcesAPI.ChangeApproval
        Dim StatusException As Net.HttpStatusCode = Net.HttpStatusCode.OK

        Dim cnAzienda As New OdbcConnection
        Dim cnUtility As New OdbcConnection
        Dim odbTrans As OdbcTransaction = Nothing

        Dim cnVenditori As New OdbcConnection
        ' Begun only once authorization has succeeded, so rejected calls never open transactions
        ' on the Login.DBString connections.
        Dim odbTransVenditori As OdbcTransaction = Nothing

        Dim cnManagerSystem As New OdbcConnection
        Dim odbTransManagerSystem As OdbcTransaction = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim PermitID As Integer = 0
            If Not Integer.TryParse(Key, PermitID) OrElse PermitID <= 0 Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Invalid permit ID")
            End If
            cnVenditori.ConnectionString = Login.DBString
            cnVenditori.Open()

            Dim l_utenteLoggato As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(cnVenditori, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)
            cnAzienda.ConnectionString = Login.DBAziendaString
            cnAzienda.Open()

            cnUtility.ConnectionString = Login.DBAziendaString
            cnUtility.Open()

            odbTrans = cnAzienda.BeginTransaction()

            ' A second connection on Login.DBString, separate from cnVenditori, so each can carry
            ' its own transaction.
            cnManagerSystem.ConnectionString = Login.DBString
            cnManagerSystem.Open()

            Dim MyFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(cnVenditori, "HR_GestDipendenti", "", True, False)

            Dim MyParameters As Dictionary(Of String, String) = Utility.GetParameters(cnVenditori, "HR_GestDipendenti", "", True)

            Dim FunzioniHR As New PWKernel.FunzioniHR(Login)
            Dim FunzAccessoWeb As New PWKernel.FunzioniPegasoWeb(Login)

            ' Read through the cnAzienda transaction; a key of zero or less means the request does
            ' not exist and gives 404.
            Dim PermessoTrovato As FunzioniHR.RichiestaPermesso = FunzioniHR.RecuperaRichiestaPermesso(cnAzienda, odbTrans, PermitID)
            If PermessoTrovato.Chiave <= 0 Then
                StatusException = Net.HttpStatusCode.NotFound
                Throw New Exception("er_RecuperaRichiestaPermesso_" & PermitID)
            End If

            Dim UtentiHR As String = ""
            If MyParameters.ContainsKey("LISTAUTENTIHR") AndAlso (MyParameters.Item("LISTAUTENTIHR") & "").Trim <> "" Then
                UtentiHR = (MyParameters.Item("LISTAUTENTIHR") & "").Trim
            End If

            Dim MyDizionario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")

            Dim CodDipendenteLoggato As String = FunzAccessoWeb.RecuperaDipendenteLegatoAdUtente(cnVenditori, Login.Azienda, Login.Utente)

            ' Only Nothing is rejected; an empty code reaches the HR record lookup, whose empty
            ' result gives 400.
            If CodDipendenteLoggato Is Nothing Then
                StatusException = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Errore nel recupero del dipendente")
            End If
            Dim DatiDipendenteHR As FunzioniHR.DatiHrDipendente = FunzioniHR.PrelevaAnagraficaDatiHR(cnUtility, CodDipendenteLoggato)
            If DatiDipendenteHR.Codice.IsEmpty Then
                StatusException = Net.HttpStatusCode.BadRequest
                Throw New Exception("Impossibile trovare il dipendente con codice '" & CodDipendenteLoggato & "'")
            End If

            ' Employees whose approval level is Nessuno cannot approve anything, regardless of who
            ' owns the request.
            If DatiDipendenteHR.ApprovazionePermessi = FunzioniHR.PermessoApprovazione.Nessuno Then
                StatusException = Net.HttpStatusCode.Unauthorized
                Throw New Exception("Non autorizzato ad approvare permessi")
            End If
            ' Only requests in state Inviato can be decided; a request already approved, rejected
            ' or in any other state gives 403.
            If PermessoTrovato.StatoApprovazione <> FunzioniHR.Approvazione.Inviato Then
                StatusException = Net.HttpStatusCode.Forbidden
                Throw New Exception("Impossibile approvare una richiesta non rilasciata")
            End If

            Dim ListDipendentiSottoposti As New ArrayList
            If (CodDipendenteLoggato & "").Trim <> "" Then
                ' The full tree of employees under the logged one, loaded on cnUtility outside the
                ' transaction.
                ListDipendentiSottoposti = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(cnUtility, (CodDipendenteLoggato & "").Trim)
                If ListDipendentiSottoposti Is Nothing Then
                    Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & (CodDipendenteLoggato & "").Trim)
                End If
            End If
            ' Refusal needs all three: the user is not the request's Responsabile, is not in the
            ' HR list, and the last clause holds. Earlier checks guarantee a non-empty Codice and
            ' an approval level other than Nessuno, so that clause reduces to the subordinate tree
            ' missing either the request's Dipendente or its Responsabile; a manager whose tree
            ' holds both may approve for a subordinate responsible.
            If PermessoTrovato.Responsabile <> CodDipendenteLoggato AndAlso Not UtentiHR.Split(CChar(",")).Contains(Login.Utente) AndAlso
                    (Not ((DatiDipendenteHR.Codice & "" = "" OrElse DatiDipendenteHR.ApprovazionePermessi <> FunzioniHR.PermessoApprovazione.Nessuno) AndAlso ListDipendentiSottoposti IsNot Nothing AndAlso ListDipendentiSottoposti.Contains(PermessoTrovato.Dipendente)) OrElse Not ListDipendentiSottoposti.Contains(PermessoTrovato.Responsabile)) Then
                StatusException = Net.HttpStatusCode.Unauthorized
                Throw New Exception("Non autorizzato ad approvare la richiesta")
            End If

            ' Opened only now, after every check, and immediately before the single call that
            ' writes across the three databases.
            odbTransManagerSystem = cnManagerSystem.BeginTransaction()
            odbTransVenditori = cnVenditori.BeginTransaction()

            ' True maps to Approvato and False to Rifiutato; there is no way to return a request
            ' to another state through this call.
            Dim NuovoStato As FunzioniHR.Approvazione = If(Obj.Approved,
                                                           FunzioniHR.Approvazione.Approvato,
                                                           FunzioniHR.Approvazione.Rifiutato)

            ' The note is concatenated with an empty string so a missing note is passed as an
            ' empty one.
            If Not FunzioniHR.CambiaStatoApprovazioneRichiesta(cnUtility, cnAzienda, odbTrans, cnVenditori, odbTransVenditori, cnManagerSystem, odbTransManagerSystem, PermitID, NuovoStato, Obj.Note & "") Then
                ' No status is assigned here, so the Catch derives the response code from the
                ' exception; the message ends with the ID and the target state.
                Throw New Exception("er_CambiaStatoApprovazioneRichiesta_" & PermitID & "_" & NuovoStato)
            End If

            odbTrans.Commit()
            ' Each transaction is cleared right after its commit so the Catch does not try to roll
            ' back one that has already been committed.
            odbTrans = Nothing
            odbTransVenditori.Commit()
            odbTransVenditori = Nothing
            odbTransManagerSystem.Commit()
            odbTransManagerSystem = Nothing

            cnVenditori.Close()
            cnAzienda.Close()
            cnManagerSystem.Close()
            cnUtility.Close()

            ' True is returned only after all three commits have succeeded.
            Return New GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            Log(ex)
            ' Rolls back every transaction that was begun and not yet committed; those never begun
            ' or already cleared stay Nothing and are skipped.
            If Not odbTrans Is Nothing Then odbTrans.Rollback()
            If Not odbTransVenditori Is Nothing Then odbTransVenditori.Rollback()
            If Not odbTransManagerSystem Is Nothing Then odbTransManagerSystem.Rollback()

            ctx.OutgoingResponse.StatusCode = If(StatusException = Net.HttpStatusCode.OK, ex.StatusCode(), StatusException)

            ' False with the exception message; the HTTP status written just above tells the
            ' client which check failed.
            Return New GetResult(Of Boolean)(False, ex.Message)
        Finally
            ' Closes whatever the success path or the Catch left open, in both outcomes.
            If cnAzienda.State <> ConnectionState.Closed Then cnAzienda.Close()
            If cnManagerSystem.State <> ConnectionState.Closed Then cnManagerSystem.Close()
            If cnUtility.State <> ConnectionState.Closed Then cnUtility.Close()
            If cnVenditori.State <> ConnectionState.Closed Then cnVenditori.Close()
        End Try
    End Function


End Class
