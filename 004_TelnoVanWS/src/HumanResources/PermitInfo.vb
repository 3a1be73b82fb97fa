' Builds the read model of one permit request: the constructor copies a
' FunzioniHR.RichiestaPermesso, resolves descriptions and user objects through the two
' connections, and fills Approvals with the approval steps. When the request is linked to a
' ticket, the steps come from that ticket and its derived task tree; otherwise at most one step is
' made from the request's own approval state. The overall state, description, colour, date and
' approving user are then set from the request in either case. DescStato and ColoreStato turn a
' state into display text and a colour, and each failed lookup throws an Exception whose message
' starts with an er_ code.
Imports System.Globalization
Imports PWKernel
Imports PWKernel.FunzioniTicket
Imports PWKernel.FunzioniCommenti
Imports TelnoVan.Extensions
Imports TelnoVanWS.HumanResources
Imports System.Runtime.Serialization

Namespace HumanResources
<DataContract()>
Public Class PermitInfo

#Region "Public Properties"

    <DataMember(name:="key")>
    Public Key As Integer

    <DataMember(name:="employee")>
    Public Employee As String

    <DataMember(name:="employeeUserObj")>
    Public EmployeeUserObj As Utente

    <DataMember(name:="employeeDesc")>
    Public EmployeeDesc As String

    ''' <summary>
    ''' Request, start and end dates are exchanged as full timestamps in one fixed invariant
    ''' pattern; these setters use ParseExact, so Nothing or unmatched text throws during
    ''' deserialization.
    ''' </summary>
    <DataMember(name:="requestDate")>
    Public Property RequestDateString As String
        Get
            Return RequestDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
        Set(value As String)
            RequestDate = DateTime.ParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Set
    End Property
    Public RequestDate As DateTime

    <DataMember(name:="justificative")>
    Public Justificative As String

    <DataMember(name:="justificativeDesc")>
    Public JustificativeDesc As String

    <DataMember(name:="startDate")>
    Public Property StartDateString As String
        Get
            Return StartDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
        Set(value As String)
            StartDate = DateTime.ParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Set
    End Property
    Public StartDate As DateTime

    <DataMember(name:="endDate")>
    Public Property EndDateString As String
        Get
            Return EndDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
        Set(value As String)
            EndDate = DateTime.ParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Set
    End Property
    Public EndDate As DateTime

    <DataMember(name:="note")>
    Public Note As String

    <DataMember(name:="personInCharge")>
    Public PersonInCharge As String

    <DataMember(name:="personInChargeDesc")>
    Public PersonInChargeDesc As String

    <DataMember(name:="personInChargeUserObj")>
    Public PersonInChargeUserObj As Utente

    <DataMember(name:="projectKey")>
    Public ProjectKey As String

    <DataMember(name:="projectNumber")>
    Public ProjectNumber As String

    ''' <summary>
    ''' Created empty so the constructor can Add to it; it stays empty for an HR request whose state
    ''' is InAttesa.
    ''' </summary>
    <DataMember(name:="approvals")>
    Public Approvals As New List(Of PermitApprovalInfo)

    <DataMember(name:="approvalState")>
    Public ApprovalState As FunzioniHR.Approvazione

    <DataMember(name:="approvalStateDesc")>
    Public ApprovalStateDesc As String

    <DataMember(name:="approvalStateColor")>
    Public ApprovalStateColor As String

    ''' <summary>
    ''' Unlike the other dates this one is optional: unmatched text clears ApprovalDate rather than
    ''' throwing.
    ''' </summary>
    <DataMember(name:="approvalDate")>
    Public Property ApprovalDateString As String
        Get
            Return If(ApprovalDate.HasValue, ApprovalDate.Value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ"), Nothing)
        End Get
        Set(value As String)
            Dim tmp As DateTime = Nothing
            If DateTime.TryParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, tmp) Then
                ApprovalDate = tmp
            Else
                ApprovalDate = Nothing
            End If
        End Set
    End Property
    Public ApprovalDate As Nullable(Of DateTime)

    <DataMember(name:="approvalUser")>
    Public Approvaluser As String

    <DataMember(name:="approvalUserObj")>
    Public ApprovalUserObj As Utente

    <DataMember(name:="fullDay")>
    Public FullDay As Boolean

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates an instance with no lookups; every field keeps its default and Approvals is empty.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' DBData serves employee, justificative, ticket and state lookups and DBSys serves user
    ''' lookups; Language maps lowercase state keys to text and CodLingua picks the language for
    ''' ticket state descriptions.
    ''' </summary>
    Public Sub New(Richiesta As FunzioniHR.RichiestaPermesso, Login As TelnoVan.TelnoVan.StrutturaLogin, Utility As TelnoVan.TelnoVan, DBData As Odbc.OdbcConnection, DBSys As Odbc.OdbcConnection, Language As Dictionary(Of String, String), CodLingua As String)
        ' The three helpers share the caller's Login and live only for this constructor.
        Dim pw As New PWKernel.FunzioniPegasoWeb(Login)
        Dim FT As New PWKernel.FunzioniTicket(Login, Nothing)
        Dim FL As New PWKernel.FunzioniLingue(Login)

        Dim ReturnList As ArrayList
        Dim DictTipo As New Dictionary(Of String, PWKernel.FunzioniTicket.Tipologia)

        Key = Richiesta.Chiave
        Employee = Richiesta.Dipendente
        ' Employee and person in charge are described as first name and last name from
        ' an_hr_dipendenti; a blank code skips the query and gives an empty string.
        EmployeeDesc = If(Not String.IsNullOrWhiteSpace(Richiesta.Dipendente), Utility.GetCodeValue(DBData, "an_hr_dipendenti", Richiesta.Dipendente, "CODICE", "CONCAT(NOME, ' ', COGNOME)", True, Nothing, "", -1), "")
        RequestDate = IntegerExtensions.DateFromString(Richiesta.DataRichiesta)
        Justificative = Richiesta.CodGiustif
        ' Concatenating with an empty string turns a Nothing lookup result into "".
        JustificativeDesc = Utility.GetCodeValue(DBData, "an_hr_giustif", Richiesta.CodGiustif, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
        StartDate = Richiesta.DataInizio
        EndDate = Richiesta.DataFine
        Note = Richiesta.Nota
        PersonInCharge = Richiesta.Responsabile
        PersonInChargeDesc = If(Not String.IsNullOrWhiteSpace(Richiesta.Responsabile), Utility.GetCodeValue(DBData, "an_hr_dipendenti", Richiesta.Responsabile, "CODICE", "CONCAT(NOME, ' ', COGNOME)", True, Nothing, "", -1), "")
        ProjectKey = Richiesta.ChiaveTicket
        FullDay = Richiesta.GiornataIntera


        'Recupero dati dell'impiegato
        ReturnList = pw.RecuperaUtenteDaElementoCollegato(DBSys, Employee.Trim(), FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
        ' Employee is trimmed before the lookup, so it must not be Nothing. A Nothing list means
        ' the lookup failed and aborts construction; an empty list just leaves EmployeeUserObj as
        ' Nothing, and only the first match is kept.
        If ReturnList Is Nothing Then
            Throw New Exception("er_RecuperaUtenteDaElementoCollegato_Dipendente_" & Employee.Trim())
        ElseIf ReturnList.Count > 0 Then
            EmployeeUserObj = New Utente(CType(ReturnList(0), FunzioniPegasoWeb.StrutturaUtente))
        End If

        'Recupero dati del responsabile
        ReturnList = pw.RecuperaUtenteDaElementoCollegato(DBSys, PersonInCharge.Trim(), FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
        ' Same rules for the person in charge; an empty result only matters later, in the HR
        ' branch for a state other than InAttesa, Approvata and NonApprovata.
        If ReturnList Is Nothing Then
            Throw New Exception("er_RecuperaUtenteDaElementoCollegato_Dipendente_" & PersonInCharge.Trim())
        ElseIf ReturnList.Count > 0 Then
            PersonInChargeUserObj = New Utente(CType(ReturnList(0), FunzioniPegasoWeb.StrutturaUtente))
        End If

        ' A positive ticket key selects the ticket branch; zero or less uses the request's own HR
        ' approval state.
        If Richiesta.ChiaveTicket > 0 Then
            'Permesso legato ad un attività

            'Recupero Task e project collegati
            Dim ProjectKey As Integer = Richiesta.ChiaveTicket
            ' A Nothing task list aborts construction, and a fetched ticket whose key is zero or
            ' less counts as not found.
            Dim ListTask As List(Of PWKernel.FunzioniTicket.Ticket) = FT.RecuperaAlberoTaskDerivatiDaProject(DBData, Richiesta.ChiaveTicket, False, False)
            If ListTask Is Nothing Then Throw New Exception("er_RecuperaAlberoTaskDerivatiDaProject_" & Richiesta.ChiaveTicket)
            Dim OriginalTask As PWKernel.FunzioniTicket.Ticket = FT.RecuperaTicket(DBData, Richiesta.ChiaveTicket)
            If OriginalTask.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Richiesta.ChiaveTicket)
            ' Inserting at index 0 makes the linked ticket's own step the first entry of
            ' Approvals, followed by its derived tasks in the order returned.
            ListTask.Insert(0, OriginalTask)

            'Recupero dati Project e Task 
            ' aggiungo le informazioni sulle approvazioni
            For Each ActualTask As PWKernel.FunzioniTicket.Ticket In ListTask
                'verifico se è già stato recuperato la tipologia
                Dim TipoInfo As FunzioniTicket.Tipologia = Nothing
                ' DictTipo caches each type code, so RecuperaTipologia runs once per distinct
                ' type; a blank Codice means the type was not found and throws.
                If Not DictTipo.TryGetValue(ActualTask.Tipo, TipoInfo) Then
                    'Effettuo il recupero e verifico se è andato a buon fine
                    TipoInfo = FT.RecuperaTipologia(DBData, ActualTask.Tipo)
                    If TipoInfo.Codice.Trim() = "" Then Throw New Exception("er_RecuperaTipologia_" & ActualTask.Tipo)
                    'Aggiungo le informazioni al dizionario
                    DictTipo.Add(ActualTask.Tipo, TipoInfo)
                End If

                'verifico se si deve aggiungere le informazioni sullo stato di approvazione
                If TipoInfo.Approvazione AndAlso ActualTask.StatoTicket.StatoBase = PWKernel.FunzioniTicket.StatoBaseTicket.Aperto AndAlso ActualTask.Approvato = PWKernel.FunzioniTicket.approvazioneProject.NoApprovazone Then
                    'Recupero le informazioni sullo stato
                    Dim StateDesc As String = FL.RecuperaSingoloValore(DBData, "an_ticket_stati_desc", ActualTask.StatoTicket.Codice, CodLingua, FT.UsaDittaNuovo, Nothing)
                    ' This branch is taken when the type needs approval and the task is open and
                    ' still undecided, so the step is pending. Concatenating with "" turns a
                    ' Nothing translation into an empty string before trimming, and an empty
                    ' result falls back to the ticket state's own Descrizione.
                    StateDesc = If(StateDesc & "", "").Trim()
                    If StateDesc.IsEmpty Then StateDesc = ActualTask.StatoTicket.Descrizione

                    'Dettagli approvazioni
                    Dim ActualAssignedUser As String = If(Not ActualTask.UtenteAssegnato.IsEmpty, ActualTask.UtenteAssegnato, ActualTask.UtenteImmissione)

                    'Recupero utente e le informazioni collegate
                    Dim AssignedUserInfo As FunzioniPegasoWeb.StrutturaUtente = pw.RecuperaUtente(DBSys, ActualAssignedUser)
                    ' The step belongs to the assigned user, or to the user who entered the task
                    ' when none is assigned; a code that resolves to no user aborts construction.
                    If AssignedUserInfo.Codice.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & ActualAssignedUser)

                    'Aggiungo lo stato alla lista generale
                    Approvals.Add(New PermitApprovalInfo() With
                                  {
                                    .AssignedUser = ActualAssignedUser,
                                    .ApprovalDate = Nothing,
                                    .ApprovalState = FunzioniHR.Approvazione.InAttesa,
                                    .ApprovalStateDesc = StateDesc,
                                    .AssignedUserObj = New Utente(AssignedUserInfo),
                                    .ApprovalStateColor = ColoreStato(.ApprovalState),
                                    .Note = ""
                                  }
                    )
                Else
                    'Recupero utente di approvazione
                    Dim ApprovalUserInfo As FunzioniPegasoWeb.StrutturaUtente = pw.RecuperaUtente(DBSys, ActualTask.UtenteChiusura)
                    ' Every other task lands here, including types that need no approval and tasks
                    ' that are not open, and is treated as decided by the user who closed it; an
                    ' unknown closing user throws.
                    If ApprovalUserInfo.Codice.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & ActualTask.UtenteChiusura)

                    'Recupero la nota di approvazione
                    Dim ApprovalNote As String = ""
                    Dim AttivitaApprovazione As AttivitaTicket
                    ' The activities are requested with "DESC" and the loop stops at the first
                    ' Approvato activity, whose note is kept; with none found the note stays
                    ' empty.
                    Dim ActivityList As ArrayList = FT.RecuperaListaAttivitaTicket(DBData, ActualTask.Chiave, True, False, Nothing, "DESC", Nothing, DateTime.MinValue)
                    For Each Attivita As AttivitaTicket In ActivityList
                        AttivitaApprovazione = Attivita
                        If AttivitaApprovazione.Tipo <> FunzioniTicket.TipoAttivita.Approvato Then Continue For 'Escludo le attività non di approvazione
                        ApprovalNote = AttivitaApprovazione.Nota
                        Exit For 'Prendo l'ultima attività di approvazione che dovrebbe essere quello che è stata approvata
                    Next
                    ' Only NonApprovato maps to NonApprovata; any other Approvato value,
                    ' NoApprovazone included, is reported as Approvata with the closing date.
                    ' Within the initializer ApprovalState is assigned before .ApprovalState is
                    ' read for the description and colour, so that order must be kept.
                    Approvals.Add(New PermitApprovalInfo() With
                                  {
                                    .AssignedUser = ActualTask.UtenteChiusura,
                                    .ApprovalDate = ActualTask.DataChiusura,
                                    .ApprovalState = If(ActualTask.Approvato = FunzioniTicket.approvazioneProject.NonApprovato, FunzioniHR.Approvazione.NonApprovata, FunzioniHR.Approvazione.Approvata),
                                    .ApprovalStateDesc = DescStato(.ApprovalState, Language),
                                    .AssignedUserObj = New Utente(ApprovalUserInfo),
                                    .ApprovalStateColor = ColoreStato(.ApprovalState),
                                    .Note = ApprovalNote
                                  }
                    )

                End If
            Next

        Else
            'Permesso legato all'HR tradizionale
            If Richiesta.StatoApprovazione <> FunzioniHR.Approvazione.InAttesa Then
                ' An HR request still InAttesa adds no step. A decided request, Approvata or
                ' NonApprovata, gets one step from the approving user and approval date.
                If Richiesta.StatoApprovazione = FunzioniHR.Approvazione.Approvata OrElse Richiesta.StatoApprovazione = FunzioniHR.Approvazione.NonApprovata Then
                    'recupero informazioni sull'utente che ha approvato/non voluto approvare la ferie
                    Dim AssignedUserInfo As FunzioniPegasoWeb.StrutturaUtente = pw.RecuperaUtente(DBSys, Richiesta.UserApprovazione)
                    If AssignedUserInfo.Codice.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & Richiesta.UserApprovazione)
                    Approvals.Add(New PermitApprovalInfo() With
                                               {
                                                   .AssignedUser = Richiesta.UserApprovazione,
                                                   .ApprovalDate = Richiesta.DataApprovazione,
                                                   .ApprovalState = Richiesta.StatoApprovazione,
                                                   .ApprovalStateDesc = DescStato(Richiesta.StatoApprovazione, Language),
                                                   .AssignedUserObj = New Utente(AssignedUserInfo),
                                                   .ApprovalStateColor = ColoreStato(.ApprovalState),
                                                   .Note = ""
                                               })
                Else
                    'Recupero le informazioni sull'utente responsabile
                    If PersonInChargeUserObj Is Nothing OrElse PersonInChargeUserObj.code.IsEmpty Then Throw New Exception("er_UserResponsabile_" & Richiesta.Responsabile)
                    ' Any other non-pending state is assigned to the person in charge with no
                    ' date, reusing the object resolved earlier; the check above throws when that
                    ' lookup found nobody.
                    Approvals.Add(New PermitApprovalInfo() With
                                               {
                                                   .AssignedUser = PersonInChargeUserObj.code,
                                                   .ApprovalDate = Nothing,
                                                   .ApprovalState = Richiesta.StatoApprovazione,
                                                   .ApprovalStateDesc = DescStato(Richiesta.StatoApprovazione, Language),
                                                   .AssignedUserObj = PersonInChargeUserObj,
                                                   .ApprovalStateColor = ColoreStato(.ApprovalState),
                                                   .Note = ""
                                               })
                End If
            End If
        End If

        ' These summary fields come from the request in both branches, independent of what
        ' Approvals holds.
        ApprovalState = Richiesta.StatoApprovazione
        ApprovalStateDesc = DescStato(Richiesta.StatoApprovazione, Language)
        ApprovalStateColor = ColoreStato(Richiesta.StatoApprovazione)
        ' ApprovalDate is set only when the IsValidDate extension accepts the request's date;
        ' otherwise it stays Nothing and ApprovalDateString returns Nothing.
        If Richiesta.DataApprovazione.IsValidDate() Then
            ApprovalDate = Richiesta.DataApprovazione
        Else
            ApprovalDate = Nothing
        End If
        ' An empty approving user leaves both Approvaluser and ApprovalUserObj unset; a code that
        ' resolves to no user throws.
        If Richiesta.UserApprovazione.IsEmpty() Then
            Approvaluser = Nothing
        Else
            Me.Approvaluser = Richiesta.UserApprovazione
            Dim ApprovalUser As FunzioniPegasoWeb.StrutturaUtente = pw.RecuperaUtente(DBSys, Richiesta.UserApprovazione)
            If ApprovalUser.Codice.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & Richiesta.UserApprovazione)
            ApprovalUserObj = New Utente(ApprovalUser)
        End If

    End Sub
#End Region

#Region "Supporto"

    ''' <summary>
    ''' Converte il codice dello stato nella sua descrizione
    ''' </summary>
    ''' <param name="Stato">Stato da convertire</param>
    ''' <param name="Language">Dizionario delle lingue</param>
    ''' <returns>Descrizione dello stato passato</returns>
    Private Shared Function DescStato(Stato As FunzioniHR.Approvazione, Language As Dictionary(Of String, String)) As String
        ' Each named state is looked up by its lowercase key in Language and falls back to the key
        ' itself; for example, Approvata with no "approvata" entry yields "approvata". Any other
        ' value returns the enum name, and Language must not be Nothing for the four named states.
        Select Case Stato
            Case FunzioniHR.Approvazione.InAttesa
                Return If(Language.ContainsKey("inattesa"), Language("inattesa"), "inattesa")
            Case FunzioniHR.Approvazione.Rilasciata
                Return If(Language.ContainsKey("rilasciata"), Language("rilasciata"), "rilasciata")
            Case FunzioniHR.Approvazione.NonApprovata
                Return If(Language.ContainsKey("nonapprovata"), Language("nonapprovata"), "nonapprovata")
            Case FunzioniHR.Approvazione.Approvata
                Return If(Language.ContainsKey("approvata"), Language("approvata"), "approvata")
            Case Else
                Return Stato.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Rappresentazione in HTML del colore in base al valore
    ''' </summary>
    ''' <param name="Stato">Stato della quale recuperare il colore</param>
    ''' <returns>Rappresentazione dell'html del colore dello Stato richiesto</returns>
    ''' <remarks>Il colore ritorna in formato RGB. Nonostante il formato cambi se rapprensentato sotto forma di long, la structure Color ha le stesse proprietà dell'enumerato essendo deg type</remarks>
    Private Shared Function ColoreStato(Stato As FunzioniHR.Approvazione) As String
        ' Static keeps the array across calls, so the four colours are converted once; index 0
        ' serves both InAttesa and any unlisted state.
        Static Colori As String() = {
        System.Drawing.Color.Black.ToHTML(),
        System.Drawing.Color.DarkOrange.ToHTML(),
        System.Drawing.Color.DarkRed.ToHTML(),
        System.Drawing.Color.DarkGreen.ToHTML()
    }
        Select Case Stato
            Case FunzioniHR.Approvazione.InAttesa
                Return Colori(0)
            Case FunzioniHR.Approvazione.Rilasciata
                Return Colori(1)
            Case FunzioniHR.Approvazione.NonApprovata
                Return Colori(2)
            Case FunzioniHR.Approvazione.Approvata
                Return Colori(3)
            Case Else
                Return Colori(0)
        End Select
    End Function

#End Region

End Class
End Namespace
