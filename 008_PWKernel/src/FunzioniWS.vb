' Runs the access-approval workflow for mobile devices. It keeps user, device and request rows in
' the auth database, builds and encrypts the approve and reject payloads carried by email links,
' and sends notification mails. On approval it creates a login account with accesses and rights.
' InserisciRichiestaAccesso and AggiornaRichiestaAccesso write the user, device and request rows
' in that order on one caller transaction; the Crea routines open a ticket and mark the request
' pending, and the Approva and Rifiuta routines call CambiaStatoApprovazioneAccesso before
' creating the account or sending the refusal. Each instance holds Login, Utility and the
' confirmation URL, encryption key and attempt limit that the constructor reads once from
' pw_mobile_config. The data methods log failures and return False, Nothing or stResult.Errore,
' whereas the ticket, approval and mail routines let exceptions reach the caller.
Imports System.Web
Imports System.Globalization
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

''' <summary>
''' Each instance is bound to the StrutturaLogin given to its constructor. Login supplies the audit
''' user and program written to the PWUTENTE and PWPROGRAMMA columns and the default SMTP settings.
''' The data methods work on connections and transactions passed in by the caller and never commit
''' or roll back themselves.
''' </summary>
Public Class FunzioniWS

#Region "Types"
    ''' <summary>
    ''' Tells InserisciRichiestaAccesso and AggiornaRichiestaAccesso what to do with the user row
    ''' and the device row before the request is written: Nessuno leaves the row untouched,
    ''' Inserisci adds it and Aggiorna overwrites it.
    ''' </summary>
    Public Enum AzioneAccessi As Integer
        Nessuno = 0
        Inserisci = 1
        Aggiorna = 2
        ''' <summary>
        ''' Richiesto and Retry are aliases, not new values: Richiesto equals 2 and Retry equals 1,
        ''' so a Select Case on this enum handles them exactly like Aggiorna and Inserisci.
        ''' </summary>
        Richiesto = Aggiorna : Retry = Inserisci
    End Enum

    ''' <summary>
    ''' Read from the TIPOFLUSSO column of pw_app_info into PWApplication.ApprovalType;
    ''' InviaConfermaEmail appends an extra query parameter to the verify link only for
    ''' PortaleClienti and DashBoard.
    ''' </summary>
    Public Enum ApprovalType As Integer
        Nessuno = 0
        Completo = 1
        PortaleClienti = 2
        DashBoard = 3
        ''' <summary>
        ''' Every name on this line aliases an earlier value except DenyRequired. NoApproval and
        ''' Automatic are 0, ApprovalRequired and Manual are 1, InternalApproval and UserRequested
        ''' are 2, InternalApprovalNUV is 3, and DenyRequired is the only member with value 4.
        ''' Because aliases share values, turning a stored number back into text gives one of the
        ''' names for that number, not necessarily the one used when it was written.
        ''' </summary>
        NoApproval = Nessuno : Automatic = Nessuno : ApprovalRequired = Completo : Manual = Completo : InternalApproval = PortaleClienti : UserRequested = PortaleClienti : InternalApprovalNUV = DashBoard : DenyRequired = 4
    End Enum
    ' TIPOFLUSSO values of pw_app_info, as named by the access services.
    Public Enum TipoFlussoApplicazione As Integer
        ''' <summary>
        ''' Defined through ApprovalType, so a TIPOFLUSSO value of 2 or 3 means the same thing
        ''' whichever of the two enums the code compares it with.
        ''' </summary>
        Portale = ApprovalType.PortaleClienti
        Dashboard = ApprovalType.DashBoard
    End Enum

    ''' <summary>
    ''' In-memory copy of one an_mobile_utenti row. salt, token and dataRichiesta are the values
    ''' AccessRequest's stored-record constructor reuses to rebuild a request, and tentativi and
    ''' bloccato follow the rejected-attempt counting done in SQL.
    ''' </summary>
    Public Class MobileUser
        Public email As String
        Public nome As String
        Public cognome As String
        Public dataRichiesta As DateTime
        Public token As String
        Public salt As Integer
        Public verificato As Boolean
        Public dataVerifica As DateTime
        Public tentativi As Integer
        Public bloccato As Boolean
        Public dataCreazione As DateTime
        Public lingua As String

        ''' <summary>
        ''' Cache for the CultureInfo property, filled on the first read and never cleared, so
        ''' changing lingua afterwards does not change the culture returned.
        ''' </summary>
        Private _ci As CultureInfo
        Public ReadOnly Property CultureInfo As CultureInfo
            Get
                If _ci IsNot Nothing Then Return _ci
                ' New CultureInfo throws for Nothing or an unrecognised name; any exception falls
                ' back to Italian (Italy) instead of reaching the caller.
                Try
                    _ci = New CultureInfo(Me.lingua)
                Catch ex As Exception
                    _ci = New CultureInfo("it-IT")
                End Try
                Return _ci
            End Get
        End Property

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Reads the row the enumerator is currently on, so the caller must already have called
        ''' MoveNext and got True. The three date columns may be NULL and then stay at DateTime's
        ''' default. Every other column goes through CStr, CInt or CBool, which throw on DBNull, so
        ''' those columns must be filled or the calling lookup ends in its Catch.
        ''' </summary>
        Public Sub New(ByVal RigheDati As IEnumerator(Of DataRow))
            Me.email = CStr(RigheDati.Current("EMAIL"))
            Me.nome = CStr(RigheDati.Current("NOME"))
            Me.cognome = CStr(RigheDati.Current("COGNOME"))
            Me.dataRichiesta = Nothing
            If Not RigheDati.Current("DATARICHIESTA") Is DBNull.Value Then Me.dataRichiesta = CDate(RigheDati.Current("DATARICHIESTA"))
            Me.token = CStr(RigheDati.Current("TOKEN"))
            Me.salt = CInt(RigheDati.Current("SALT"))
            Me.verificato = CBool(RigheDati.Current("VERIFICATO"))
            Me.dataVerifica = Nothing
            If Not RigheDati.Current("DATAVERIFICA") Is DBNull.Value Then Me.dataVerifica = CDate(RigheDati.Current("DATAVERIFICA"))
            Me.tentativi = CInt(RigheDati.Current("TENTATIVI"))
            Me.bloccato = CBool(RigheDati.Current("BLOCCATO"))
            Me.dataCreazione = Nothing
            If Not RigheDati.Current("DATACREAZIONE") Is DBNull.Value Then Me.dataCreazione = CDate(RigheDati.Current("DATACREAZIONE"))
            Me.lingua = CStr(RigheDati.Current("LINGUA"))
        End Sub

        ''' <summary>
        ''' True when the incoming request differs from the stored user: name or surname differing
        ''' other than by case (invariant comparison), or any difference in the token. The token
        ''' check uses the plain &lt;&gt; operator and so is case-sensitive under the default binary
        ''' comparison. Example: stored nome "anna" against request name "ANNA", with the same
        ''' surname and token, gives False; a new token alone gives True. nome and cognome must not
        ''' be Nothing, since Equals is called on them.
        ''' </summary>
        Public Function CheckAggiorna(accessData As AccessRequest) As Boolean
            Return (Not (nome.Equals(accessData.name, StringComparison.InvariantCultureIgnoreCase) AndAlso cognome.Equals(accessData.surname, StringComparison.InvariantCultureIgnoreCase))) OrElse (token <> accessData.authToken)
        End Function
    End Class

    ''' <summary>
    ''' In-memory copy of one an_mobile_dispositivi row, identified by the device id sent by the
    ''' client.
    ''' </summary>
    Public Class MobileDevice
        Public id As String
        Public modello As String
        Public brand As String
        Public tentativi As Integer
        Public bloccato As Boolean
        Public dataCreazione As DateTime

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Same contract as the user row constructor: the enumerator must be positioned on a row,
        ''' and only DATACREAZIONE may be NULL.
        ''' </summary>
        Public Sub New(ByVal RigheDati As IEnumerator(Of DataRow))
            id = CStr(RigheDati.Current("ID"))
            modello = CStr(RigheDati.Current("MODELLO"))
            brand = CStr(RigheDati.Current("BRAND"))
            tentativi = CInt(RigheDati.Current("TENTATIVI"))
            bloccato = CBool(RigheDati.Current("BLOCCATO"))
            dataCreazione = Nothing
            If Not RigheDati.Current("DATACREAZIONE") Is DBNull.Value Then dataCreazione = CDate(RigheDati.Current("DATACREAZIONE"))
        End Sub
        ''' <summary>
        ''' Field-by-field copy; all fields are strings, numbers, flags or dates, so the copy shares
        ''' no mutable state with the original.
        ''' </summary>
        Public Sub New(old As MobileDevice)
            id = old.id
            modello = old.modello
            brand = old.brand
            tentativi = old.tentativi
            bloccato = old.bloccato
            dataCreazione = old.dataCreazione
        End Sub
        ''' <summary>
        ''' True when the stored model or brand differs from the request, ignoring case with the
        ''' invariant culture; the device id itself is not compared here.
        ''' </summary>
        Public Function CheckAggiorna(accessData As AccessRequest) As Boolean
            Return (Not modello.Equals(accessData.model, StringComparison.InvariantCultureIgnoreCase)) OrElse (Not brand.Equals(accessData.brand, StringComparison.InvariantCultureIgnoreCase))
        End Function
    End Class

    ''' <summary>
    ''' In-memory copy of one dt_mobile_richieste row. The writing methods in this class identify a
    ''' request by the triple of user email, device id and application, and each UPDATE on it must
    ''' affect exactly one row.
    ''' </summary>
    Public Class MobileRequest
        Public emailUtente As String
        Public deviceId As String
        Public emailResponsabile As String
        Public dataRichiesta As DateTime
        Public dataRichiestaResponsabile As DateTime
        ''' <summary>
        ''' Approval state stored as an integer. InserisciRichiestaAccesso, AggiornaRichiestaAccesso
        ''' and an empty-email AggiornaDatiManagerRichiestaAccesso set it to InAttesa, and
        ''' CambiaStatoApprovazioneAccesso sets the final value.
        ''' </summary>
        Public statoApprovazione As StatoApprovazioneDoc
        Public dataApprovazione As DateTime
        ''' <summary>
        ''' Decides who gets the approval email in InviaApprovazioneEmail. It also filters
        ''' RecuperaUltimaRichiestaAccessoResponsabileDaEmail, which only returns requests routed to
        ''' Manager.
        ''' </summary>
        Public utenteApprovazione As DestinatarioApprovazione
        ''' <summary>
        ''' Starts at 1 on insert and grows by one on each AggiornaRichiestaAccesso and each
        ''' AggiornaDatiManagerRichiestaAccesso called with incrementaTentativi.
        ''' InviaEmailEsitoApprovazione subtracts it from MAX_ATTEMPTS to tell the user how many
        ''' tries remain.
        ''' </summary>
        Public tentativi As Integer
        Public dataCreazione As DateTime
        Public Applicazione As String

        ''' <summary>
        ''' Manager and AZIENDA both route the approval email to the manager address passed in;
        ''' Utente sends it to the requesting user.
        ''' </summary>
        Public Enum DestinatarioApprovazione As Integer
            Manager = 0
            Utente = 1
            AZIENDA = 2
        End Enum

        Public Sub New()
        End Sub
        Public Sub New(ByVal Old As MobileRequest)
            emailUtente = Old.emailUtente
            deviceId = Old.deviceId
            emailResponsabile = Old.emailResponsabile
            dataRichiesta = Old.dataRichiesta
            dataRichiestaResponsabile = Old.dataRichiestaResponsabile
            statoApprovazione = Old.statoApprovazione
            dataApprovazione = Old.dataApprovazione
            utenteApprovazione = Old.utenteApprovazione
            tentativi = Old.tentativi
            dataCreazione = Old.dataCreazione
            Applicazione = Old.Applicazione
        End Sub
        ''' <summary>
        ''' The enumerator must be on a row. STATOAPPROVAZIONE and UTENTEAPPROVAZIONE are read as
        ''' integers and converted implicitly to their enums, so any stored number is accepted even
        ''' if no member has it; the four date columns may be NULL.
        ''' </summary>
        Public Sub New(ByVal RigheDati As IEnumerator(Of DataRow))
            emailUtente = CStr(RigheDati.Current("EMAILUTENTE"))
            deviceId = CStr(RigheDati.Current("IDDISPOSITIVO"))
            emailResponsabile = CStr(RigheDati.Current("EMAILRESPONSABILE"))
            dataRichiesta = Nothing
            If Not RigheDati.Current("DATARICHIESTA") Is DBNull.Value Then dataRichiesta = CDate(RigheDati.Current("DATARICHIESTA"))
            dataRichiestaResponsabile = Nothing
            If Not RigheDati.Current("DATARICHIESTARESPONSABILE") Is DBNull.Value Then dataRichiestaResponsabile = CDate(RigheDati.Current("DATARICHIESTARESPONSABILE"))
            statoApprovazione = CInt(RigheDati.Current("STATOAPPROVAZIONE"))
            dataApprovazione = Nothing
            If Not RigheDati.Current("DATAAPPROVAZIONE") Is DBNull.Value Then dataApprovazione = CDate(RigheDati.Current("DATAAPPROVAZIONE"))
            utenteApprovazione = CInt(RigheDati.Current("UTENTEAPPROVAZIONE"))
            tentativi = CInt(RigheDati.Current("TENTATIVI"))
            dataCreazione = Nothing
            If Not RigheDati.Current("DATACREAZIONE") Is DBNull.Value Then dataCreazione = CDate(RigheDati.Current("DATACREAZIONE"))
            Applicazione = CStr(RigheDati.Current("APPLICAZIONE"))
        End Sub
    End Class

    ''' <summary>
    ''' Carries one approval decision. Only email is a DataMember, so a data-contract serializer
    ''' sees just the manager address; the other fields are filled in code or parsed back from
    ''' tagged pieces by the array constructor.
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Class ApprovalData
        <Runtime.Serialization.DataMember()> Public email As String
        Public userEmail As String
        Public deviceId As String
        Public dateTime As DateTime
        Public application As String
        Public approved As Boolean

        ''' <summary>
        ''' Joins the tagged pieces of ApproveData and RejectData; its text equals
        ''' AccessRequest.dataSeparator.
        ''' </summary>
        Public Shared ReadOnly dataSperarator As String = "|SEP|"

        ''' <summary>
        ''' Default property building the approve payload. Each piece is a value followed by its
        ''' tag, pieces are joined by dataSperarator, and the approval flag is fixed at 1. Example
        ''' with salt 7 and device D1: the text starts "7#SALT#|SEP|", then the 14-digit timestamp
        ''' with "#DATE#", a second "7#SALT#", "D1#DEVICE#", "1#APPR#", the user email with "#USER#"
        ''' and the application with "#APP#". The array constructor finds pieces by their suffix and
        ''' never reads the salt, so order and repetition do not affect it; with the random salt
        ''' InviaApprovazioneEmail passes, two links for the same request get different text.
        ''' </summary>
        Default Public ReadOnly Property ApproveData(ByVal salt As Integer) As String
            Get
                Return salt & "#SALT#" & dataSperarator &
                    dateTime.ToString("yyyyMMddHHmmss") & "#DATE#" & dataSperarator &
                    salt & "#SALT#" & dataSperarator &
                    deviceId & "#DEVICE#" & dataSperarator &
                    "1#APPR#" & dataSperarator &
                    userEmail & "#USER#" & dataSperarator &
                    application & "#APP#"
            End Get
        End Property
        ''' <summary>
        ''' Reject payload with the same tags in a different order, the salt only once and the
        ''' approval flag 0; read back through the array constructor it yields approved = False.
        ''' </summary>
        Public ReadOnly Property RejectData(ByVal salt As Integer) As String
            Get
                Return userEmail & "#USER#" & dataSperarator &
                    "0#APPR#" & dataSperarator &
                    dateTime.ToString("yyyyMMddHHmmss") & "#DATE#" & dataSperarator &
                    deviceId & "#DEVICE#" & dataSperarator &
                    salt & "#SALT#" & dataSperarator &
                    application & "#APP#"
            End Get
        End Property
        Public Sub New()
        End Sub
        Public Sub New(ByVal _email As String, ByVal _userEmail As String, ByVal _deviceId As String, ByVal _dateTime As DateTime, ByVal _application As String)
            email = _email
            userEmail = _userEmail
            deviceId = _deviceId
            dateTime = _dateTime
            application = _application
        End Sub
        ''' <summary>
        ''' Rebuilds the fields from pieces such as those produced by splitting ApproveData or
        ''' RejectData on dataSperarator. For each tag it takes the first piece ending with that tag
        ''' and removes the tag. A missing tag yields "", because FirstOrDefault gives Nothing and
        ''' &amp; "" turns it into an empty string. Neither email nor the salt is read here.
        ''' </summary>
        Public Sub New(ByVal _authData() As String)
            Dim tmp As String = (_authData.Where(Function(d) d.EndsWith("#DATE#")).FirstOrDefault() & "").Replace("#DATE#", "")
            ' The date is parsed only when a DATE piece exists, and it must be exactly
            ' yyyyMMddHHmmss; on a failed parse TryParseExact leaves dateTime at DateTime.MinValue
            ' and no error is raised.
            If tmp <> "" Then DateTime.TryParseExact(tmp, "yyyyMMddHHmmss", Nothing, DateTimeStyles.None, dateTime)
            deviceId = (_authData.Where(Function(d) d.EndsWith("#DEVICE#")).FirstOrDefault() & "").Replace("#DEVICE#", "")
            ' approved is True only when the APPR value is exactly "1"; a missing piece gives ""
            ' and therefore False.
            approved = (_authData.Where(Function(d) d.EndsWith("#APPR#")).FirstOrDefault() & "").Replace("#APPR#", "").Equals("1")
            userEmail = (_authData.Where(Function(d) d.EndsWith("#USER#")).FirstOrDefault() & "").Replace("#USER#", "")
            application = (_authData.Where(Function(d) d.EndsWith("#APP#")).FirstOrDefault() & "").Replace("#APP#", "")
        End Sub
    End Class

    ''' <summary>
    ''' Configuration row for one manager from an_mobile_configurazioni. manager has no DataMember,
    ''' so only the URLs and the lot and barcode settings are part of the data contract.
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Class AppConfiguration
        Public manager As String
        <Runtime.Serialization.DataMember()> Public api As String
        <Runtime.Serialization.DataMember()> Public mobile As String
        <Runtime.Serialization.DataMember()> Public lotLength As Integer
        <Runtime.Serialization.DataMember()> Public lotAlpha As Boolean
        <Runtime.Serialization.DataMember()> Public customBarcode As Boolean

        Public Sub New()
        End Sub
        ''' <summary>
        ''' The enumerator must be on a row, and none of the six columns may be NULL, since each is
        ''' converted with CStr, CInt or CBool.
        ''' </summary>
        Public Sub New(ByVal RigheDati As IEnumerator(Of DataRow))
            manager = CStr(RigheDati.Current("RESPONSABILE"))
            api = CStr(RigheDati.Current("APIURL"))
            mobile = CStr(RigheDati.Current("MOBILEURL"))
            lotLength = CInt(RigheDati.Current("LUNGHEZZALOTTO"))
            lotAlpha = CBool(RigheDati.Current("LOTTOALFANUMERICO"))
            customBarcode = CBool(RigheDati.Current("BARCODECUSTOM"))
        End Sub
    End Class

    ''' <summary>
    ''' Application entry from pw_app_info, built by RiempiStrutturaPWApplication. Description is
    ''' the fallback name in the mails when no translated description exists, and Link fills the
    ''' portal link in the approval mail.
    ''' </summary>
    Public Class PWApplication
        Public Code As String
        Public Description As String
        Public Link As String
        Public ApprovalType As ApprovalType

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Access request as received from the client. The DataMember fields come from the serialized
    ''' payload, while dateTime, salt and authToken are set in code and are absent from the
    ''' contract.
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Class AccessRequest
        <Runtime.Serialization.DataMember()> Public name As String
        <Runtime.Serialization.DataMember()> Public surname As String
        <Runtime.Serialization.DataMember()> Public email As String
        <Runtime.Serialization.DataMember()> Public deviceId As String
        <Runtime.Serialization.DataMember()> Public model As String
        <Runtime.Serialization.DataMember()> Public brand As String
        <Runtime.Serialization.DataMember()> Public application As String
        Public dateTime As DateTime
        Public salt As Integer
        Public authToken As String

        ''' <summary>
        ''' Same separator text as ApprovalData.dataSperarator.
        ''' </summary>
        Public Shared ReadOnly dataSeparator As String = "|SEP|"
        ''' <summary>
        ''' Serialises the time, device, salt and application into the same tagged format, for
        ''' example "&lt;timestamp&gt;#DATE#|SEP|D1#DEVICE#|SEP|7#SALT#|SEP|APP1#APP#"; the array
        ''' constructor reads back exactly these four fields.
        ''' </summary>
        Public ReadOnly Property authData As String
            Get
                Return dateTime.ToString("yyyyMMddHHmmss") & "#DATE#" & dataSeparator &
                    deviceId & "#DEVICE#" & dataSeparator &
                    salt & "#SALT#" & dataSeparator &
                    application & "#APP#"
            End Get
        End Property

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Reverse of authData, finding each value by its tag suffix. Missing DATE, DEVICE or APP
        ''' pieces leave MinValue or "". The salt goes through CInt, so a missing or non-numeric
        ''' SALT piece throws InvalidCastException out of the constructor.
        ''' </summary>
        Public Sub New(ByVal _authData() As String)
            Dim tmp As String = (_authData.Where(Function(d) d.EndsWith("#DATE#")).FirstOrDefault() & "").Replace("#DATE#", "")
            If tmp <> "" Then DateTime.TryParseExact(tmp, "yyyyMMddHHmmss", Nothing, DateTimeStyles.None, dateTime)
            deviceId = (_authData.Where(Function(d) d.EndsWith("#DEVICE#")).FirstOrDefault() & "").Replace("#DEVICE#", "")
            salt = CInt((_authData.Where(Function(d) d.EndsWith("#SALT#")).FirstOrDefault() & "").Replace("#SALT#", ""))
            application = (_authData.Where(Function(d) d.EndsWith("#APP#")).FirstOrDefault() & "").Replace("#APP#", "")
        End Sub
        ''' <summary>
        ''' Rebuilds a request from stored rows. The identity and token come from the user, model
        ''' and brand from the device, and the application from the request. dateTime and salt come
        ''' from the user's stored DATARICHIESTA and SALT, so authData built on this object depends
        ''' only on saved values. All three arguments must be non-null.
        ''' </summary>
        Public Sub New(ByVal _user As MobileUser, ByVal _device As MobileDevice, ByVal _access As MobileRequest)
            name = _user.nome
            surname = _user.cognome
            email = _user.email
            deviceId = _device.id
            brand = _device.brand
            model = _device.modello
            dateTime = _user.dataRichiesta
            salt = _user.salt
            authToken = _user.token
            application = _access.Applicazione
        End Sub
    End Class

    ''' <summary>
    ''' One mobile access token record binding a company, group, user and device to a token with an
    ''' optional expiry; the constructor reads the row the enumerator is on.
    ''' </summary>
    Public Class MobileAccess
        Public Azienda As String
        Public Gruppo As String
        Public Utente As String
        Public Device As String
        Public Token As String
        Public DataScadenza As DateTime
        Public DataAccesso As DateTime
        Public Applicazione As String
        Public TipoLogin As TipologiaLogin

        Public Sub New()
        End Sub
        Public Sub New(ByVal RigheDati As IEnumerator(Of DataRow))
            Azienda = CStr(RigheDati.Current("AZIENDA"))
            Gruppo = CStr(RigheDati.Current("GRUPPO"))
            Utente = CStr(RigheDati.Current("UTENTE"))
            Device = CStr(RigheDati.Current("DEVICE"))
            Token = CStr(RigheDati.Current("TOKEN"))
            DataScadenza = Nothing
            If Not RigheDati.Current("DATASCADENZA") Is DBNull.Value Then DataScadenza = CDate(RigheDati.Current("DATASCADENZA"))
            DataAccesso = Nothing
            If Not RigheDati.Current("DATAACCESSO") Is DBNull.Value Then DataAccesso = CDate(RigheDati.Current("DATAACCESSO"))
            Applicazione = CStr(RigheDati.Current("APPLICAZIONE"))
            TipoLogin = CInt(RigheDati.Current("TIPOLOGIN"))
        End Sub
        ''' <summary>
        ''' True only when both the user code and the device id match the record, each compared
        ''' ignoring case with the invariant culture.
        ''' </summary>
        Public Function ControllaCongruenzaUtenteDevice(ByVal UserCode As String, ByVal DeviceID As String) As Boolean
            Return String.Equals(Utente, UserCode, StringComparison.InvariantCultureIgnoreCase) AndAlso
                String.Equals(Device, DeviceID, StringComparison.InvariantCultureIgnoreCase)
        End Function
        ''' <summary>
        ''' True when the company or the group differs, ignoring case. String.Equals treats two
        ''' Nothing values as equal and Nothing against text as different, so going from Nothing to
        ''' "" counts as a change.
        ''' </summary>
        Public Shared Function ControllaCambioToken(ByVal OldAzienda As String, ByVal NewAzienda As String, ByVal OldGruppo As String, ByVal NewGruppo As String) As Boolean
            Return Not String.Equals(OldAzienda, NewAzienda, StringComparison.InvariantCultureIgnoreCase) OrElse
                Not String.Equals(OldGruppo, NewGruppo, StringComparison.InvariantCultureIgnoreCase)
        End Function
        ''' <summary>
        ''' Instance form comparing the stored Azienda and Gruppo with the new ones.
        ''' </summary>
        Public Function ControllaCambioToken(ByVal NewAzienda As String, ByVal NewGruppo As String) As Boolean
            Return ControllaCambioToken(Azienda, NewAzienda, Gruppo, NewGruppo)
        End Function
        ''' <summary>
        ''' A NULL DATASCADENZA leaves DataScadenza at its default, which equals Nothing, so the
        ''' token has no expiry. Otherwise it stays valid while the expiry lies in the future by the
        ''' local clock.
        ''' </summary>
        Public Function ControllaValidita() As Boolean
            Return DataScadenza = Nothing OrElse DataScadenza > DateTime.Now
        End Function
        ''' <summary>
        ''' Generates GUID strings until one is not yet present as TOKEN in pw_accessi_mobile, and
        ''' returns it. The count query runs on DBSys with no transaction, so DBSys must already be
        ''' open; the loop repeats only when a generated value already exists.
        ''' </summary>
        Public Shared Function CreateAccessToken(ByVal Utility As TelnoVan.TelnoVan, ByRef DBSys As Odbc.OdbcConnection) As String
            Dim newToken As String
            Do
                newToken = Guid.NewGuid.ToString
                Dim q As String = "SELECT COUNT(*) FROM pw_accessi_mobile WHERE TOKEN = '" & Utility.ValidateString(newToken, MatchType.StringaIntera) & "'"
                Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(q, DBSys)
                Dim CNTExists As Integer = CInt(cmd.ExecuteScalar())
                If CNTExists = 0 Then Exit Do
            Loop
            Return newToken
        End Function
        ''' <summary>
        ''' The expiry is the last second of the current month when the access day is before the
        ''' middle of the month, otherwise the last second of the next month. The time of
        ''' DataAccesso is dropped first. Example in a 30-day month: day 14 goes back to day 1, adds
        ''' 1 month and subtracts one second, giving the last day of that month at 23:59:59. Day 15
        ''' adds 2 months instead and lands on the last day of the following month at 23:59:59.
        ''' </summary>
        Public Shared Function CalcolaDataScadenzaToken(ByVal DataAccesso As Date) As Date
            Dim meseAggiunta As Integer = 1
            Dim dt As Date = DataAccesso.Date
            ' The threshold is floor(days in month / 2): 15 for 30- and 31-day months, 14 for 28
            ' days. Math.Floor works on the Double from the division, and a day equal to the
            ' threshold already takes two months.
            If dt.Day >= Math.Floor(Date.DaysInMonth(dt.Year, dt.Month) / 2) Then meseAggiunta = 2
            ' Moves to day 1 of the same month, so adding months never runs past the end of a
            ' short month and subtracting one second always lands on a month's last day.
            Dim tmp As Date = dt.AddDays(-dt.Day + 1)
            tmp = tmp.AddMonths(meseAggiunta)
            Return tmp.AddSeconds(-1)
        End Function
    End Class
#End Region

#Region "Dati Pegaso"
#Region "Utente"
    ''' <summary>
    ''' Looks up the active user (STATO NULL or empty) by email. It returns Nothing both when no row
    ''' matches and when the query or row conversion fails, the failure being logged, so callers
    ''' cannot tell the two apart.
    ''' </summary>
    Public Function RecuperaUtente(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal email As String) As MobileUser
        Try
            Dim q As String = "SELECT * FROM an_mobile_utenti " &
                "WHERE (STATO IS NULL OR STATO = '') " &
                "AND EMAIL='" & Utility.ValidateString(email, MatchType.StringaIntera) & "'"
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, DBAuthTran, q)
            Dim Utente As MobileUser = Nothing
            If rs.MoveNext Then
                Utente = New MobileUser(rs)
            End If
            Return Utente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Active user by confirmation token. Unlike RecuperaUtente, it returns an empty MobileUser
    ''' with all fields at their defaults when the token matches nothing, and Nothing only on error.
    ''' A caller can therefore treat a Nothing email as not found and a Nothing result as failure.
    ''' </summary>
    Public Function RecuperaUtenteDaTokenVerifica(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal token As String) As MobileUser
        Try
            Dim q As String = "SELECT * FROM an_mobile_utenti " &
                "WHERE (STATO IS NULL OR STATO = '') " &
                "AND TOKEN='" & Utility.ValidateString(token, MatchType.StringaIntera) & "'"
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, DBAuthTran, q)
            ' A Nothing enumerator is turned into an exception, so it is logged with the query
            ' text and the method returns Nothing.
            If rs Is Nothing Then Throw New Exception("er_GetIEnumerator " & q)
            If rs.MoveNext Then
                Dim Utente As MobileUser = New MobileUser(rs)
                Return Utente
            Else
                Return New MobileUser
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new user row on the caller's transaction: unverified (VERIFICATO 0, DATAVERIFICA
    ''' NULL), TENTATIVI 1 and not blocked, with token, salt and request time from accessData and
    ''' the detected language. Nothing strings become "". Anything other than exactly one inserted
    ''' row is logged and returns False.
    ''' </summary>
    Private Function InserisciAnagraficaUtente(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal accessData As AccessRequest, ByVal LinguaRilevata As String) As Boolean
        Try
            Dim sql = "INSERT INTO an_mobile_utenti (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, EMAIL, NOME, COGNOME, TOKEN, SALT, DATARICHIESTA, VERIFICATO, DATAVERIFICA, TENTATIVI, BLOCCATO, DATACREAZIONE, LINGUA) " &
                       "VALUES (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '', '', '" & Utility.ValidateString(If(accessData.email, ""), MatchType.StringaIntera) & "', '" & Utility.ValidateString(If(accessData.name, ""), MatchType.StringaIntera) & "', '" & Utility.ValidateString(If(accessData.surname, ""), MatchType.StringaIntera) & "', '" & Utility.ValidateString(If(accessData.authToken, ""), MatchType.StringaIntera) & "', " & accessData.salt & ", " & Utility.SQL_InsDateTime(accessData.dateTime) & ", 0, NULL, 1, 0, CURRENT_TIMESTAMP,'" & Utility.ValidateString(LinguaRilevata, MatchType.StringaIntera) & "')"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT an_mobile_utenti")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the name, surname, token and language of the user matched by email and stamps the
    ''' audit columns. LINGUA is always written, so omitting LinguaRilevata stores "". Zero or
    ''' several matching rows count as failure.
    ''' </summary>
    Private Function AggiornaAnagraficaUtente(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal accessData As AccessRequest, Optional LinguaRilevata As String = Nothing) As Boolean
        Try
            Dim q As String = "UPDATE an_mobile_utenti SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', NOME = '" & Utility.ValidateString(If(accessData.name, ""), MatchType.StringaIntera) & "', COGNOME = '" & Utility.ValidateString(If(accessData.surname, ""), MatchType.StringaIntera) & "', TOKEN = '" & Utility.ValidateString(If(accessData.authToken, ""), MatchType.StringaIntera) & "', LINGUA = '" & Utility.ValidateString(If(LinguaRilevata, ""), MatchType.StringaIntera) & "' WHERE EMAIL='" & Utility.ValidateString(If(accessData.email, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE an_mobile_utenti")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one to the user's rejected-attempt counter and recomputes BLOCCATO from the new count.
    ''' Standard SQL evaluates every SET expression against the row as it was before the update.
    ''' With MAX_ATTEMPTS 3, a count of 2 becomes 3 and stays unblocked, while 3 becomes 4 and is
    ''' blocked because 4 &gt; 3. BLOCCATO is rewritten on each call, so it is also set back to 0
    ''' whenever the new count is within the limit.
    ''' </summary>
    Private Function AggiornaTentativiUtente(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal email As String) As Boolean
        Try
            Dim q As String = "UPDATE an_mobile_utenti SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', TENTATIVI = TENTATIVI+1, BLOCCATO = CASE WHEN (TENTATIVI+1) > " & MAX_ATTEMPTS & " THEN 1 ELSE 0 END WHERE EMAIL = '" & Utility.ValidateString(If(email, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaTentativiUtente " & email)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Refreshes the request time, salt and token for the user matched by email and leaves the
    ''' name, verification state and counters alone; exactly one row must change.
    ''' </summary>
    Public Function AggiornaDatiVerificaEmail(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal accessData As AccessRequest) As Boolean
        Try
            Dim q As String = "UPDATE an_mobile_utenti SET " &
                " PWDATA = CURRENT_TIMESTAMP, " &
                "PWUTENTE = '" & Login.Utente & "', " &
                "PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', " &
                "DATARICHIESTA = " & Utility.SQL_InsDateTime(accessData.dateTime) & ", " &
                "SALT = " & accessData.salt & ", " &
                "TOKEN = '" & Utility.ValidateString(If(accessData.authToken, ""), MatchType.StringaIntera) & "' WHERE EMAIL = '" & Utility.ValidateString(If(accessData.email, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("Error on request update")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks the user matched by email as verified, with the database's current time; calling it
    ''' again only moves DATAVERIFICA forward.
    ''' </summary>
    Public Function VerificaEmail(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal email As String) As Boolean
        Try
            Dim q As String = "UPDATE an_mobile_utenti SET " &
                " PWDATA = CURRENT_TIMESTAMP, " &
                "PWUTENTE = '" & Login.Utente & "', " &
                "PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', " &
                "VERIFICATO=1, " &
                "DATAVERIFICA=CURRENT_TIMESTAMP WHERE EMAIL = '" & Utility.ValidateString(If(email, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("Error on request update")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "Device"
    ''' <summary>
    ''' Active device by id; as in RecuperaUtente, Nothing means either no row or a logged failure.
    ''' </summary>
    Public Function RecuperaDispositivo(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal deviceId As String) As MobileDevice
        Try
            Dim q As String = "SELECT * FROM an_mobile_dispositivi " &
                "WHERE (STATO IS NULL OR STATO = '') " &
                "AND ID='" & Utility.ValidateString(deviceId, MatchType.StringaIntera) & "'"
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, DBAuthTran, q)
            Dim Dispositivo As MobileDevice = Nothing
            If rs.MoveNext Then
                Dispositivo = New MobileDevice(rs)
            End If
            Return Dispositivo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts the device row with TENTATIVI 1 and BLOCCATO 0 on the caller's transaction; Nothing
    ''' values become "", and exactly one row must be inserted.
    ''' </summary>
    Private Function InserisciAnagraficaDispositivo(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal accessData As AccessRequest) As Boolean
        Try
            Dim sql = "INSERT INTO an_mobile_dispositivi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, ID, MODELLO, BRAND, TENTATIVI, BLOCCATO, DATACREAZIONE) " &
                       "VALUES (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '', '', '" & Utility.ValidateString(If(accessData.deviceId, ""), MatchType.StringaIntera) & "', '" & Utility.ValidateString(If(accessData.model, ""), MatchType.StringaIntera) & "', '" & Utility.ValidateString(If(accessData.brand, ""), MatchType.StringaIntera) & "', 1, 0, CURRENT_TIMESTAMP)"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT an_mobile_dispositivi")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the model and brand of the device matched by id; the counters and the block flag are
    ''' left as they are.
    ''' </summary>
    Private Function AggiornaAnagraficaDispositivo(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal accessData As AccessRequest) As Boolean
        Try
            Dim q As String = "UPDATE an_mobile_dispositivi SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', MODELLO = '" & Utility.ValidateString(If(accessData.model, ""), MatchType.StringaIntera) & "', BRAND = '" & Utility.ValidateString(If(accessData.brand, ""), MatchType.StringaIntera) & "' WHERE ID='" & Utility.ValidateString(If(accessData.deviceId, ""), MatchType.StringaIntera) & "'"
            Dim cmd As OdbcCommand = New OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE an_mobile_dispositivi")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Device counterpart of AggiornaTentativiUtente, with the same counting and blocking rule
    ''' against MAX_ATTEMPTS, matched by device id.
    ''' </summary>
    Public Function AggiornaTentativiDevice(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal deviceId As String) As Boolean
        Try
            Dim q As String = "UPDATE an_mobile_dispositivi SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', TENTATIVI = TENTATIVI+1, BLOCCATO = CASE WHEN (TENTATIVI+1) > " & MAX_ATTEMPTS & " THEN 1 ELSE 0 END WHERE ID = '" & Utility.ValidateString(If(deviceId, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaTentativiDevice " & deviceId)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "Accessi"
    ''' <summary>
    ''' Overload without a transaction; it passes Nothing as the transaction and keeps the same
    ''' result contract.
    ''' </summary>
    Public Function RecuperaRichiestaAccesso(ByVal DBAuth As Odbc.OdbcConnection, ByVal email As String, ByVal deviceId As String, ByVal application As String) As Tuple(Of MobileUser, MobileDevice, MobileRequest)
        Try
            Return RecuperaRichiestaAccesso(DBAuth, Nothing, email, deviceId, application)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the user, device and request for an email, device and application. Each tuple item
    ''' is Nothing when its row is missing or its own lookup failed. The whole tuple is Nothing only
    ''' when this method itself throws, for example on the request query.
    ''' </summary>
    Public Function RecuperaRichiestaAccesso(ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction, ByVal email As String, ByVal deviceId As String, ByVal application As String) As Tuple(Of MobileUser, MobileDevice, MobileRequest)
        Try
            ' With no email, the latest request of the device for this application decides which
            ' user is returned.
            If String.IsNullOrEmpty(email) Then Return RecuperaUltimaRichiestaDaDispositvo(DBAuth, DBAuthTran, deviceId, application)
            Dim ObjUtente As MobileUser = RecuperaUtente(DBAuth, DBAuthTran, email)
            Dim ObjDispositivo As MobileDevice = Nothing
            ' The device lookup is skipped for an empty id, leaving the device item Nothing; the
            ' request query below still uses deviceId as given.
            If deviceId.IsNotEmpty Then ObjDispositivo = RecuperaDispositivo(DBAuth, DBAuthTran, deviceId)
            ' Matches on all three keys; with no ORDER BY, if several rows matched, MoveNext takes
            ' the first one the database returns.
            Dim q As String = "SELECT * FROM dt_mobile_richieste " &
                "WHERE (STATO IS NULL OR STATO = '') AND EMAILUTENTE = '" & Utility.ValidateString(email, MatchType.StringaIntera) &
                "' AND IDDISPOSITIVO = '" & Utility.ValidateString(deviceId, MatchType.StringaIntera) &
                "' AND APPLICAZIONE = '" & Utility.ValidateString(application, MatchType.StringaIntera) & "'"
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, DBAuthTran, q)
            Dim Richiesta As MobileRequest = Nothing
            If rs.MoveNext Then
                Richiesta = New MobileRequest(rs)
            End If
            Return New Tuple(Of MobileUser, MobileDevice, MobileRequest)(ObjUtente, ObjDispositivo, Richiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Overload without a transaction, passing Nothing to the transactional version.
    ''' </summary>
    Private Function RecuperaUltimaRichiestaDaDispositvo(ByRef DBAuth As Odbc.OdbcConnection, ByVal deviceId As String, ByVal application As String) As Tuple(Of MobileUser, MobileDevice, MobileRequest)
        Try
            Return RecuperaUltimaRichiestaDaDispositvo(DBAuth, Nothing, deviceId, application)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the latest active request of the device for the application (DATARICHIESTA
    ''' descending), the device row and the user named in that request. The user stays Nothing when
    ''' there is no request or its EMAILUTENTE is empty.
    ''' </summary>
    Private Function RecuperaUltimaRichiestaDaDispositvo(ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction, ByVal deviceId As String, ByVal application As String) As Tuple(Of MobileUser, MobileDevice, MobileRequest)
        Try
            Dim ObjDispositivo As MobileDevice = RecuperaDispositivo(DBAuth, DBAuthTran, deviceId)
            Dim q As String = "SELECT * FROM dt_mobile_richieste " &
                "WHERE (STATO IS NULL OR STATO = '') AND IDDISPOSITIVO='" & Utility.ValidateString(deviceId, MatchType.StringaIntera) &
                "' AND APPLICAZIONE = '" & Utility.ValidateString(application, MatchType.StringaIntera) & "' " &
                "ORDER BY DATARICHIESTA DESC"
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, DBAuthTran, q)
            Dim Richiesta As MobileRequest = Nothing
            If rs.MoveNext Then
                Richiesta = New MobileRequest(rs)
            End If
            Dim User As MobileUser = Nothing
            If Richiesta IsNot Nothing AndAlso Richiesta.emailUtente <> "" Then
                User = RecuperaUtente(DBAuth, DBAuthTran, Richiesta.emailUtente)
            End If
            Return New Tuple(Of MobileUser, MobileDevice, MobileRequest)(User, ObjDispositivo, Richiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the latest active request of the user for the application, limited to requests
    ''' routed to the Manager recipient, together with the user row. Both queries run outside any
    ''' transaction.
    ''' </summary>
    Public Function RecuperaUltimaRichiestaAccessoResponsabileDaEmail(ByRef DBAuth As Odbc.OdbcConnection, ByVal email As String, ByVal application As String) As Tuple(Of MobileUser, MobileRequest)
        Try
            Dim ObjUtente As MobileUser = RecuperaUtente(DBAuth, Nothing, email)
            Dim q As String = "SELECT * FROM dt_mobile_richieste " &
                "WHERE (STATO IS NULL OR STATO = '') AND EMAILUTENTE='" & Utility.ValidateString(email, MatchType.StringaIntera) &
                "' AND APPLICAZIONE = '" & Utility.ValidateString(application, MatchType.StringaIntera) &
                "' AND UTENTEAPPROVAZIONE = " & CInt(MobileRequest.DestinatarioApprovazione.Manager) &
                " ORDER BY DATARICHIESTA DESC"
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, q)
            Dim Richiesta As MobileRequest = Nothing
            If rs.MoveNext Then
                Richiesta = New MobileRequest(rs)
            End If
            Return New Tuple(Of MobileUser, MobileRequest)(ObjUtente, Richiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the whole request on one caller transaction in a fixed order: the user row according
    ''' to azioneUtente, the device row according to azioneDevice, then a new pending request. A
    ''' failing step throws inside the Try, is logged and returns False. Earlier writes stay in the
    ''' transaction, so on False the transaction holds partial changes until the caller rolls it
    ''' back.
    ''' </summary>
    Public Function InserisciRichiestaAccesso(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal accessData As AccessRequest, ByVal azioneUtente As AzioneAccessi, ByVal azioneDevice As AzioneAccessi, ByVal utenteApprovazione As MobileRequest.DestinatarioApprovazione, ByVal LinguaRilevata As String) As Boolean
        Try
            ' Nessuno matches no Case, so that row is neither inserted nor updated.
            Select Case azioneUtente
                Case AzioneAccessi.Inserisci
                    If Not InserisciAnagraficaUtente(DBAuth, DBAuthTran, accessData, LinguaRilevata) Then
                        Throw New Exception("er_INSERT an_mobile_utenti")
                    End If
                Case AzioneAccessi.Aggiorna
                    If Not AggiornaAnagraficaUtente(DBAuth, DBAuthTran, accessData, LinguaRilevata) Then
                        Throw New Exception("er_UPDATE an_mobile_utenti")
                    End If
            End Select
            Select Case azioneDevice
                Case AzioneAccessi.Inserisci
                    If Not InserisciAnagraficaDispositivo(DBAuth, DBAuthTran, accessData) Then
                        Throw New Exception("er_INSERT an_mobile_dispositivi")
                    End If
                Case AzioneAccessi.Aggiorna
                    If Not AggiornaAnagraficaDispositivo(DBAuth, DBAuthTran, accessData) Then
                        Throw New Exception("er_UPDATE an_mobile_dispositivi")
                    End If
            End Select
            ' The request starts as InAttesa with TENTATIVI 1, no manager email and no approval
            ' date; DATARICHIESTA is the database time, not accessData.dateTime.
            Dim q As String = "INSERT INTO dt_mobile_richieste (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, EMAILUTENTE, IDDISPOSITIVO, DATARICHIESTA, EMAILRESPONSABILE, DATARICHIESTARESPONSABILE, UTENTEAPPROVAZIONE, STATOAPPROVAZIONE, DATAAPPROVAZIONE, TENTATIVI, DATACREAZIONE, APPLICAZIONE) " &
                "VALUES (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '', '', '" & Utility.ValidateString(If(accessData.email, ""), MatchType.StringaIntera) & "', '" & Utility.ValidateString(If(accessData.deviceId, ""), MatchType.StringaIntera) & "', CURRENT_TIMESTAMP, " & "'', NULL, " & utenteApprovazione & ", " & StatoApprovazioneDoc.InAttesa & ", NULL, 1, CURRENT_TIMESTAMP, '" & Utility.ValidateString(If(accessData.application, ""), MatchType.StringaIntera) & "')"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT dt_mobile_richieste")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Handles the user and the device as InserisciRichiestaAccesso does, then resets the existing
    ''' request matched by device, email and application. That means a new request time, cleared
    ''' manager data and approval date, the new recipient, state InAttesa and TENTATIVI one higher.
    ''' The request row must already exist, since exactly one row must be updated.
    ''' </summary>
    Public Function AggiornaRichiestaAccesso(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal accessData As AccessRequest, ByVal azioneUtente As AzioneAccessi, ByVal azioneDevice As AzioneAccessi, ByVal utenteApprovazione As MobileRequest.DestinatarioApprovazione, ByVal LinguaRilevata As String) As Boolean
        Try
            Select Case azioneUtente
                Case AzioneAccessi.Inserisci
                    If Not InserisciAnagraficaUtente(DBAuth, DBAuthTran, accessData, LinguaRilevata) Then
                        Throw New Exception("er_INSERT an_mobile_utenti")
                    End If
                Case AzioneAccessi.Aggiorna
                    If Not AggiornaAnagraficaUtente(DBAuth, DBAuthTran, accessData, LinguaRilevata) Then
                        Throw New Exception("er_UPDATE an_mobile_utenti")
                    End If
            End Select
            Select Case azioneDevice
                Case AzioneAccessi.Inserisci
                    If Not InserisciAnagraficaDispositivo(DBAuth, DBAuthTran, accessData) Then
                        Throw New Exception("er_INSERT an_mobile_dispositivi")
                    End If
                Case AzioneAccessi.Aggiorna
                    If Not AggiornaAnagraficaDispositivo(DBAuth, DBAuthTran, accessData) Then
                        Throw New Exception("er_UPDATE an_mobile_dispositivi")
                    End If
            End Select
            Dim q As String = "UPDATE dt_mobile_richieste SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', DATARICHIESTA = CURRENT_TIMESTAMP, EMAILRESPONSABILE = '', " &
                "DATARICHIESTARESPONSABILE = NULL, UTENTEAPPROVAZIONE = " & utenteApprovazione & ", STATOAPPROVAZIONE = " & StatoApprovazioneDoc.InAttesa &
                ", DATAAPPROVAZIONE = NULL, TENTATIVI = TENTATIVI+1 WHERE IDDISPOSITIVO='" & Utility.ValidateString(If(accessData.deviceId, ""), MatchType.StringaIntera) & "' AND EMAILUTENTE = '" & Utility.ValidateString(If(accessData.email, ""), MatchType.StringaIntera) & "' AND APPLICAZIONE = '" & Utility.ValidateString(If(accessData.application, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_mobile_richieste " & accessData.email & " " & accessData.deviceId)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records the manager address and the time the manager was asked on the request matched by
    ''' device, user email and application. A default dateTime writes NULL, and incrementaTentativi
    ''' adds one to TENTATIVI. An empty email also resets the state to InAttesa. Example: the Crea
    ''' ticket routines pass email "" and the current time, so EMAILRESPONSABILE becomes "",
    ''' DATARICHIESTARESPONSABILE the current time and the state InAttesa.
    ''' </summary>
    Public Function AggiornaDatiManagerRichiestaAccesso(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal apprData As ApprovalData, Optional incrementaTentativi As Boolean = False) As Boolean
        Try
            Dim q As String = "UPDATE dt_mobile_richieste SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE='" & Login.Utente & "', PWPROGRAMMA='" & Login.ApplicazioneDelTab & "', EMAILRESPONSABILE='" & Utility.ValidateString(If(apprData.email, ""), MatchType.StringaIntera) & "', DATARICHIESTARESPONSABILE=" & If(apprData.dateTime = Nothing, "NULL", Utility.SQL_InsDateTime(apprData.dateTime)) & If(incrementaTentativi, ", TENTATIVI = TENTATIVI + 1", "") & If(String.IsNullOrEmpty(apprData.email), ", STATOAPPROVAZIONE = " & StatoApprovazioneDoc.InAttesa, "") & " WHERE IDDISPOSITIVO='" & Utility.ValidateString(If(apprData.deviceId, ""), MatchType.StringaIntera) & "' AND EMAILUTENTE = '" & Utility.ValidateString(If(apprData.userEmail, ""), MatchType.StringaIntera) & "' AND APPLICAZIONE = '" & Utility.ValidateString(If(apprData.application, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("Error on request registration")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the final state and the approval time on the request. For Rifiutata it also adds one to
    ''' the attempt counters of both the user and the device, which can block them. The request
    ''' update comes first, so if a counter update fails the method returns False with the state
    ''' already changed in the transaction.
    ''' </summary>
    Public Function CambiaStatoApprovazioneAccesso(ByRef DBAuth As Odbc.OdbcConnection, ByRef DBAuthTran As Odbc.OdbcTransaction, ByVal email As String, ByVal deviceId As String, ByVal application As String, ByVal approvazione As StatoApprovazioneDoc) As Boolean
        Try
            Dim q As String = "UPDATE dt_mobile_richieste SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE='" & Login.Utente & "', PWPROGRAMMA='" & Login.ApplicazioneDelTab & "', STATOAPPROVAZIONE=" & approvazione & ", DATAAPPROVAZIONE=CURRENT_TIMESTAMP WHERE IDDISPOSITIVO='" & Utility.ValidateString(If(deviceId, ""), MatchType.StringaIntera) & "' AND EMAILUTENTE = '" & Utility.ValidateString(If(email, ""), MatchType.StringaIntera) & "' AND APPLICAZIONE = '" & Utility.ValidateString(If(application, ""), MatchType.StringaIntera) & "'"
            Dim cmd As Odbc.OdbcCommand = New OdbcCommand(q, DBAuth, DBAuthTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_CambiaStatoApprovazione " & email & " " & deviceId)
            If approvazione = StatoApprovazioneDoc.Rifiutata Then
                If Not AggiornaTentativiUtente(DBAuth, DBAuthTran, email) Then Throw New Exception("er_AggiornaTentativiUtente " & email)
                If Not AggiornaTentativiDevice(DBAuth, DBAuthTran, deviceId) Then Throw New Exception("er_AggiornaTentativiDevice_ " & deviceId)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "Portale Aziendale"
    ''' <summary>
    ''' Opens a ticket from the template named by parameter MODELLOTICKETAUTH, fills the template's
    ''' placeholders with device, user and application data, and then marks the request as handed
    ''' over. There is no Try, so every check throws to the caller. The ticket is written on
    ''' DBData/DBDataTran and the request update on DBAuth/DBAuthTran, two transactions the caller
    ''' commits or rolls back.
    ''' </summary>
    Public Sub CreaTicketAccessoPortale(ByVal DBSys As Odbc.OdbcConnection, ByVal DBDataRead As Odbc.OdbcConnection, ByVal DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction,
                                        ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction,
                                        ByVal Richiesta As FunzioniWS.MobileRequest, ByVal Dispositivo As MobileDevice, ByVal Utente As MobileUser, ByVal Applicazione As PWApplication, ByVal ParametriPW As Dictionary(Of String, String))
        ' The first FunzioniPegasoWeb, built on the caller's login, only loads the system login of
        ' the same company; the helpers below are then built on that system login.
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim LoginSistema As TelnoVan.TelnoVan.StrutturaLogin = FPW.CaricaLoginSystem(DBSys, Nothing, Login.Azienda)
        Dim UtilitySistema As New TelnoVan.TelnoVan(LoginSistema)
        FPW = New FunzioniPegasoWeb(LoginSistema)
        Dim FTic As New FunzioniTicket(LoginSistema, Nothing)
        Dim FWS As New FunzioniWS(LoginSistema)
        'Modello Ticket
        Dim CodiceModello As Integer = 0
        ' A missing, non-numeric or non-positive parameter stops the routine before anything is
        ' written.
        If Not ParametriPW.TryGetValue("MODELLOTICKETAUTH", CodiceModello) OrElse CodiceModello <= 0 Then Throw New Exception("er_Parametro MODELLOTICKETAUTH")
        Dim ObjModello = FTic.RecuperaModelloTicket(DBDataRead, CodiceModello, True)
        ' A template key of zero or less is treated as not found.
        If ObjModello.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & CodiceModello)
        'CREAZIONE TICKET
        Dim dataInizio As Integer = Date.Today.ToInt
        Dim urgenza As FunzioniTicket.Priorita = FunzioniTicket.Priorita.NonVariare
        Dim ViaEmail As Boolean = False : Dim ModificaProgetto As Boolean = True
        'Recupera albero Task
        Dim ListaTask As List(Of FunzioniTicket.TicketSave) = FTic.RecuperaAlberoTaskDerivatiDaModelloProject(DBDataRead, CodiceModello, False, False)
        ' One GUID identifies this ticket tree, and every key in ParametriReplace below starts
        ' with it.
        Dim IDAlbero As Guid = Guid.NewGuid()
        'Crei nuova Lista per la creazione
        Dim ListaTicket As New List(Of FunzioniTicket.AlberoModelliTicketCreazione)
        'Navigazione ULTERIORE ALBERO
        ListaTicket.Add(New FunzioniTicket.AlberoModelliTicketCreazione With {.ChiaveModello = CodiceModello, .IDAlbero = IDAlbero, .Selezionato = True, .ObjModello = ObjModello, .IDPadre = ""})

        ' Each derived task becomes a node; its Figli and IDPadre are filled by the next loop.
        For Each figlio In ListaTask
            ListaTicket.Add(New FunzioniTicket.AlberoModelliTicketCreazione With {.ChiaveModello = figlio.Chiave, .IDAlbero = IDAlbero, .Selezionato = True, .ObjModello = figlio})
        Next
        'Ricerco nella lista chi abbia come TicketOrigine il ticket che sto esplorando
        For i = 0 To ListaTicket.Count - 1
            ' The children of node i are the nodes whose template TicketOrigine equals node i's
            ' key, and its parent is the first node whose key equals node i's own TicketOrigine.
            ' Node i is replaced with a copy carrying both links. Example: root key 10 and tasks
            ' 11 and 12 with TicketOrigine 10 give the root Figli [IDUnico of 11, IDUnico of 12]
            ' and give both tasks the root's IDUnico as IDPadre.
            Dim Figli = ListaTicket.Where(Function(e) e.ObjModello.TicketOrigine = ListaTicket(i).ChiaveModello)
            ListaTicket(i) = New FunzioniTicket.AlberoModelliTicketCreazione(ListaTicket(i)) With {
                .Figli = (From T In Figli Select T.IDUnico).ToList(),
                .IDPadre = ListaTicket.FirstOrDefault(Function(T) T.ChiaveModello = ListaTicket(i).ObjModello.TicketOrigine).IDUnico}
        Next

        ' Keys follow "<tree GUID>_<template code>_<field>", for example "<GUID>_12_MAIL" for
        ' template 12. A missing device or user gives "" values, but Richiesta and Applicazione
        ' must be non-null.
        Dim ParametriReplace As New Dictionary(Of String, Object)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_DISP", Richiesta.deviceId)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_DISPMOD", If(Dispositivo Is Nothing, "", Dispositivo.modello))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_DISPBRAND", If(Dispositivo Is Nothing, "", Dispositivo.brand))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_NOME", If(Utente Is Nothing, "", Utente.nome))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_COGNOME", If(Utente Is Nothing, "", Utente.cognome))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_MAIL", Richiesta.emailUtente)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_APP", Richiesta.Applicazione)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_APPDESC", Applicazione.Description)

        Dim SoggettoEmail As String = "", MessaggioEmail As String = "", IndirizziAllegatiEmail = ""
        Dim IndiceMaxEmail As Integer = 0, indiceMaxMessaggi As Integer = 0
        Dim NomeMittente As String = ""
        ' The ticket is created without email sending and with an empty recipient list; the ByRef
        ' email outputs are not read afterwards.
        Dim ChiaveTicket As Integer = FTic.CreaTicketDaModello(DBDataRead, DBData, DBDataTran, ListaTicket, dataInizio, 0, urgenza, ViaEmail, New String() {}, SoggettoEmail, MessaggioEmail, IndirizziAllegatiEmail, NomeMittente, IndiceMaxEmail, ModificaProgetto, ParametriReplace, indiceMaxMessaggi, Date.MinValue, Date.MinValue, Nothing)

        ' A non-positive ticket key means creation failed.
        If ChiaveTicket <= 0 Then Throw New Exception("er_CreaTicketDaModello_" & CodiceModello)

        ' The empty manager email makes AggiornaDatiManagerRichiestaAccesso also reset the state
        ' to InAttesa. FWS is built on LoginSistema, so PWUTENTE and PWPROGRAMMA are taken from
        ' the system login.
        Dim apprData As New ApprovalData() With {.application = Richiesta.Applicazione, .deviceId = Richiesta.deviceId, .email = "", .dateTime = DateTime.Now, .userEmail = Richiesta.emailUtente}
        If Not FWS.AggiornaDatiManagerRichiestaAccesso(DBAuth, DBAuthTran, apprData) Then Throw New Exception("er_AggiornaDatiManagerRichiestaAccesso_" & apprData.deviceId & "_" & apprData.userEmail & "_" & apprData.application)

    End Sub
    ''' <summary>
    ''' Approves a portal request and creates its login, in this order. It reads the parameters,
    ''' loads the application and the user, sets the request to Approvata, and creates the account
    ''' with a password from GenerateStrongPassword(16). It then links the selected entities, adds
    ''' the default access and finally mails the credentials. No step catches exceptions, so a
    ''' failure reaches the caller with the DBSys and DBAuth transactions holding partial work; the
    ''' mail goes out only after every write has succeeded.
    ''' </summary>
    Public Sub ApprovaAccessoPortale(ByVal DBSys As Odbc.OdbcConnection, ByVal DBSysTran As Odbc.OdbcTransaction,
                                     ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction,
                                     ByVal Richiesta As MobileRequest, ByVal EntitaCollegate As List(Of Tuple(Of String, String)))
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim LoginSistema As TelnoVan.TelnoVan.StrutturaLogin = FPW.CaricaLoginSystem(DBSys, DBSysTran, Login.Azienda)
        Dim UtilitySistema As New TelnoVan.TelnoVan(LoginSistema)
        FPW = New FunzioniPegasoWeb(LoginSistema)
        Dim FTic As New FunzioniTicket(LoginSistema, Nothing)
        Dim parameters As Dictionary(Of String, String) = UtilitySistema.GetParameters("GestionePegasoWeb", "", True)

        ' Company and group of the access created for the new user; both are required, as checked
        ' just below.
        Dim AziendaAccessoUtente As String = parameters.GetString("AZIENDAACCESSOUTENTE", "")
        Dim GruppoAccessoUtente As String = parameters.GetString("GRUPPOACCESSOUTENTE", "")
        ' When the parameter yields -1, the expiry calculation below takes the group-based
        ' branches instead.
        Dim GGScadPswUtente As Integer = parameters.GetInt("GGSCADPSWUTENTE", -1, -1, Integer.MaxValue)
        If AziendaAccessoUtente.IsEmpty OrElse GruppoAccessoUtente.IsEmpty Then Throw New Exception("er_Param PW AZIENDAACCESSOUTENTE GRUPPOACCESSOUTENTE " & Login.Azienda)

        Dim res As PWApplication = Nothing
        Select Case RecuperaApplicazione(DBSys, DBSysTran, Richiesta.Applicazione, res)
            Case stResult.Errore
                Throw New Exception("er_RecuperaApplicazione_" & Richiesta.Applicazione)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaApplicazione_" & Richiesta.Applicazione)
        End Select

        Dim Utente As MobileUser = RecuperaUtente(DBAuth, DBAuthTran, Richiesta.emailUtente)
        If Utente Is Nothing OrElse Utente.email.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & Richiesta.emailUtente)

        ' Comma-separated company codes whose elements may be linked to the user. Empty entries
        ' are dropped, and the resulting map decides which EntitaCollegate entries are considered.
        Dim AziendeEntita As String() = parameters.GetString("AZIENDEENTITA", "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim AziendaXEntita As Dictionary(Of String, FunzioniPegasoWeb.StrutturaAzienda) = FPW.RecuperaAziende(AziendeEntita)
        Dim complexPsw As Integer = parameters.GetInt("COMPLXPSWDASH", -1, -1, 3)

        ' The approval is written before the account exists; if a later step throws, only the
        ' caller's rollback undoes it.
        If Not CambiaStatoApprovazioneAccesso(DBAuth, DBAuthTran, Richiesta.emailUtente, Richiesta.deviceId, Richiesta.Applicazione, StatoApprovazioneDoc.Approvata) Then Throw New Exception("er_CambiaStatoApprovazioneAccesso Device:'" & Richiesta.deviceId & "' Email: '" & Richiesta.emailUtente & "' App: '" & Richiesta.Applicazione & "'")

        ' The login name is the lower-cased request email.
        Dim UserName As String = Richiesta.emailUtente.ToLower()
        Dim Password As String = Utility.GenerateStrongPassword(16)
        Dim Nome As String = Utente.nome
        Dim Cognome As String = Utente.cognome
        Dim Email As String = Richiesta.emailUtente
        ' Falls back to "IT" when the stored language is empty; the mail at the end still receives
        ' the raw Utente.lingua.
        Dim Lingua As String = If(Utente.lingua.IsNotEmpty, Utente.lingua, "IT")

        ' A blank colour result is treated as failure.
        Dim xResult As String = FPW.GeneraNuovoColorePerUtente(DBSys, DBSysTran, "")
        If (If(xResult, "").Trim = "") Then
            Throw New Exception("er_GeneraNuovoColorePerUtente")
        End If

        Dim ultimoCambioPW As Integer = 0
        Dim GruppoAziendaPadre = FPW.RecuperaGruppoAzienda(DBSys, DBSysTran, Login.GruppoAzienda)
        If (If(GruppoAziendaPadre.Codice, "").Trim() = "") Then
            Throw New Exception("er_RecuperaGruppoAzienda_" & Login.GruppoAzienda)
        End If

        ' ultimoCambioPW is a date before today that falls on today's weekday. First N days are
        ' subtracted, then the weekday difference minus 7, which moves back a further 1 to 13
        ' days. Example with N 30 on a Wednesday: 30 days back is a Monday, the shift is 3 - 1 - 7
        ' = -5, and the result is the Wednesday 35 days before today. The branches differ only in
        ' how N is chosen: the parameter, 30 when the group never expires, or the group's own
        ' setting.
        If (GGScadPswUtente > -1) Then
            Dim tempData As Date = Date.Now.AddDays(-GGScadPswUtente)
            tempData = tempData.AddDays(CInt(Date.Now.DayOfWeek) - CInt(tempData.DayOfWeek) - 7)
            ultimoCambioPW = tempData.ToInt
        ElseIf (GruppoAziendaPadre.GGScadPass = FunzioniPegasoWeb.ScadenzaPwd.Mai) Then
            GGScadPswUtente = 30
            Dim tempData As Date = Date.Now.AddDays(-GGScadPswUtente)
            tempData = tempData.AddDays(CInt(Date.Now.DayOfWeek) - CInt(tempData.DayOfWeek) - 7)
            ultimoCambioPW = tempData.ToInt
        Else
            ' Otherwise both the expiry days and the date come from the group setting.
            GGScadPswUtente = GruppoAziendaPadre.GGScadPass
            Dim tempData As Date = Date.Now.AddDays(-CInt(GruppoAziendaPadre.GGScadPass))
            tempData = tempData.AddDays(CInt(Date.Now.DayOfWeek) - CInt(tempData.DayOfWeek) - 7)
            ultimoCambioPW = tempData.ToInt
        End If

        ' An empty id means the user was not created.
        Dim IDUtente As String = FPW.InserisciUtente(DBSys, DBSysTran, Login.GruppoAzienda, "", "", UserName, Password, Nome, Cognome,
                                                     Email, Lingua, "", "", False, True, GGScadPswUtente,
                                                     ultimoCambioPW, 0, "", TipologiaUtente.UtenteFinale, "", complexPsw, xResult, TipologiaLogin.Mobile)
        If IDUtente.IsEmpty Then Throw New Exception("er_inserisciutente")

        ' Each entry is a company code and an element code. Entries for companies outside
        ' AZIENDEENTITA, and elements that do not exist, are skipped silently; a lookup error or a
        ' failed link throws. The caller's own company reuses LoginSistema, and other companies
        ' load their own system login.
        For Each entita In EntitaCollegate
            If Not AziendaXEntita.ContainsKey(entita.Item1) Then Continue For
            Dim LoginAziedaEsterna As TelnoVan.TelnoVan.StrutturaLogin = Nothing
            If entita.Item1 = Login.Azienda Then
                LoginAziedaEsterna = LoginSistema
            Else
                LoginAziedaEsterna = FPW.CaricaLoginSystem(DBSys, DBSysTran, entita.Item1)
            End If
            Dim FEle As New FunzioniElementi(LoginAziedaEsterna)
            Select Case FEle.EsisteElementoConCodice(entita.Item2, True)
                Case stResult.Nessuno
                    Continue For
                Case stResult.Errore
                    Throw New Exception("er_EsisteElementoConCodice_" & LoginAziedaEsterna.Azienda & "_" & entita.Item2)
            End Select
            If Not FPW.InserisciLegameElementoUtente(DBSys, DBSysTran, entita.Item1, IDUtente, entita.Item2,
                                                    FunzioniPegasoWeb.TipoEleCollegato.Elemento, True) _
                Then Throw New Exception("er_InserisciLegameElementoUtente_" & entita.Item1 & "_" & IDUtente & "_" & entita.Item2)
        Next

        ' The new user gets one default access to the configured company and group.
        If Not FPW.InserisciAccesso(LoginSistema, DBSys, DBSysTran, New FunzioniPegasoWeb.StrutturaAccesso With {.Azienda = AziendaAccessoUtente, .Gruppo = GruppoAccessoUtente, .Predefinito = True, .Utente = IDUtente}) _
            Then Throw New Exception("er_InserisciAccesso_" & AziendaAccessoUtente & "_" & GruppoAccessoUtente & "_" & IDUtente)

        ' Sends the username and the generated password to the request email; it throws when the
        ' template is missing or the send fails.
        InviaMailApprovazioneAccessoPortale(Richiesta, res, UserName, Password, Utente.lingua)
    End Sub
    ''' <summary>
    ''' Rejects a portal request. It sets Rifiutata first, which also counts a failed attempt on the
    ''' user and the device, then loads the application and the user only to send the rejection
    ''' mail. Failures throw to the caller.
    ''' </summary>
    Public Sub RifiutaAccessoPortale(ByVal DBSys As Odbc.OdbcConnection, ByVal DBSysTran As Odbc.OdbcTransaction,
                                     ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction,
                                     ByVal Richiesta As FunzioniWS.MobileRequest)
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim LoginSistema As TelnoVan.TelnoVan.StrutturaLogin = FPW.CaricaLoginSystem(DBSys, DBSysTran, Login.Azienda)
        Dim UtilitySistema As New TelnoVan.TelnoVan(LoginSistema)
        FPW = New FunzioniPegasoWeb(LoginSistema)
        Dim FTic As New FunzioniTicket(LoginSistema, Nothing)

        If Not CambiaStatoApprovazioneAccesso(DBAuth, DBAuthTran, Richiesta.emailUtente, Richiesta.deviceId, Richiesta.Applicazione, StatoApprovazioneDoc.Rifiutata) Then Throw New Exception("er_CambiaStatoApprovazioneAccesso Device:'" & Richiesta.deviceId & "' Email: '" & Richiesta.emailUtente & "' App: '" & Richiesta.Applicazione & "'")

        Dim res As PWApplication = Nothing
        Select Case RecuperaApplicazione(DBSys, DBSysTran, Richiesta.Applicazione, res)
            Case stResult.Errore
                Throw New Exception("er_RecuperaApplicazione_" & Richiesta.Applicazione)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaApplicazione_" & Richiesta.Applicazione)
        End Select

        Dim Utente As MobileUser = RecuperaUtente(DBAuth, DBAuthTran, Richiesta.emailUtente)
        If Utente Is Nothing OrElse Utente.email.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & Richiesta.emailUtente)

        InviaMailRifiutoAccessoPortale(Richiesta, res, Utente.lingua)
    End Sub
#End Region
#Region "Dashboard"
    ''' <summary>
    ''' Dashboard version of CreaTicketAccessoPortale, taking the template from MODTICKETAUTHDASH.
    ''' The closing update runs on this instance rather than on a system-login instance, so PWUTENTE
    ''' there comes from the caller's Login.
    ''' </summary>
    Public Sub CreaTicketAccessoDashboard(ByVal DBSys As Odbc.OdbcConnection, ByVal DBDataRead As Odbc.OdbcConnection, ByVal DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction,
                                           ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction,
                                           ByVal Richiesta As FunzioniWS.MobileRequest, ByVal Dispositivo As MobileDevice, ByVal Utente As MobileUser, ByVal Applicazione As PWApplication, ByVal ParametriPW As Dictionary(Of String, String))
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim LoginSistema As TelnoVan.TelnoVan.StrutturaLogin = FPW.CaricaLoginSystem(DBSys, Nothing, Login.Azienda)
        Dim UtilitySistema As New TelnoVan.TelnoVan(LoginSistema)
        FPW = New FunzioniPegasoWeb(LoginSistema)
        Dim FTic As New FunzioniTicket(LoginSistema, Nothing)
        'Modello Ticket
        Dim CodiceModello As Integer = 0
        If Not ParametriPW.TryGetValue("MODTICKETAUTHDASH", CodiceModello) OrElse CodiceModello <= 0 Then Throw New Exception("er_Parametro MODTICKETAUTHDASH")
        Dim ObjModello = FTic.RecuperaModelloTicket(DBDataRead, CodiceModello, True)
        If ObjModello.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & CodiceModello)
        'CREAZIONE TICKET
        Dim dataInizio As Integer = Date.Today.ToInt
        Dim urgenza As FunzioniTicket.Priorita = FunzioniTicket.Priorita.NonVariare
        Dim ViaEmail As Boolean = False : Dim ModificaProgetto As Boolean = True
        'Recupera albero Task
        Dim ListaTask As List(Of FunzioniTicket.TicketSave) = FTic.RecuperaAlberoTaskDerivatiDaModelloProject(DBDataRead, CodiceModello, False, False)
        Dim IDAlbero As Guid = Guid.NewGuid()
        'Crei nuova Lista per la creazione
        Dim ListaTicket As New List(Of FunzioniTicket.AlberoModelliTicketCreazione)
        'Navigazione ULTERIORE ALBERO
        ListaTicket.Add(New FunzioniTicket.AlberoModelliTicketCreazione With {.ChiaveModello = CodiceModello, .IDAlbero = IDAlbero, .Selezionato = True, .ObjModello = ObjModello, .IDPadre = ""})

        For Each figlio In ListaTask
            ListaTicket.Add(New FunzioniTicket.AlberoModelliTicketCreazione With {.ChiaveModello = figlio.Chiave, .IDAlbero = IDAlbero, .Selezionato = True, .ObjModello = figlio})
        Next
        'Ricerco nella lista chi abbia come TicketOrigine il ticket che sto esplorando
        For i = 0 To ListaTicket.Count - 1
            Dim Figli = ListaTicket.Where(Function(e) e.ObjModello.TicketOrigine = ListaTicket(i).ChiaveModello)
            ListaTicket(i) = New FunzioniTicket.AlberoModelliTicketCreazione(ListaTicket(i)) With {
                .Figli = (From T In Figli Select T.IDUnico).ToList(),
                .IDPadre = ListaTicket.FirstOrDefault(Function(T) T.ChiaveModello = ListaTicket(i).ObjModello.TicketOrigine).IDUnico}
        Next

        Dim ParametriReplace As New Dictionary(Of String, Object)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_DISP", Richiesta.deviceId)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_DISPMOD", If(Dispositivo Is Nothing, "", Dispositivo.modello))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_DISPBRAND", If(Dispositivo Is Nothing, "", Dispositivo.brand))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_NOME", If(Utente Is Nothing, "", Utente.nome))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_COGNOME", If(Utente Is Nothing, "", Utente.cognome))
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_MAIL", Richiesta.emailUtente)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_APP", Richiesta.Applicazione)
        ParametriReplace.Add(IDAlbero.ToString & "_" & CodiceModello & "_APPDESC", Applicazione.Description)

        Dim SoggettoEmail As String = "", MessaggioEmail As String = "", IndirizziAllegatiEmail = ""
        Dim IndiceMaxEmail As Integer = 0, indiceMaxMessaggi As Integer = 0
        Dim NomeMittente As String = ""
        Dim ChiaveTicket As Integer = FTic.CreaTicketDaModello(DBDataRead, DBData, DBDataTran, ListaTicket, dataInizio, 0, urgenza, ViaEmail, New String() {}, SoggettoEmail, MessaggioEmail, IndirizziAllegatiEmail, NomeMittente, IndiceMaxEmail, ModificaProgetto, ParametriReplace, indiceMaxMessaggi, Date.MinValue, Date.MinValue, Nothing)

        If ChiaveTicket <= 0 Then Throw New Exception("er_CreaTicketDaModello_" & CodiceModello)

        Dim apprData As New ApprovalData() With {.application = Richiesta.Applicazione, .deviceId = Richiesta.deviceId, .email = "", .dateTime = DateTime.Now, .userEmail = Richiesta.emailUtente}
        If Not AggiornaDatiManagerRichiestaAccesso(DBAuth, DBAuthTran, apprData) Then Throw New Exception("er_AggiornaDatiManagerRichiestaAccesso_" & apprData.deviceId & "_" & apprData.userEmail & "_" & apprData.application)

    End Sub
    ''' <summary>
    ''' Approves a dashboard request with the same checks, approval and account creation as the
    ''' portal version. It reads AZIENDAACCESSOUTDASH and GGSCADPSWDASH instead and creates no
    ''' entity links. After the access it activates the Dashboard modules and sets every Dashboard
    ''' function for the new user, then mails the credentials with the portal approval template.
    ''' </summary>
    Public Sub ApprovaAccessoDashboard(ByVal DBSys As Odbc.OdbcConnection, ByVal DBSysTran As Odbc.OdbcTransaction,
                                        ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction,
                                        ByVal Richiesta As FunzioniWS.MobileRequest, ByVal ModuliAttivi As List(Of String), ByVal Funzioni As Dictionary(Of String, String))
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim LoginSistema As TelnoVan.TelnoVan.StrutturaLogin = FPW.CaricaLoginSystem(DBSys, DBSysTran, Login.Azienda)
        Dim UtilitySistema As New TelnoVan.TelnoVan(LoginSistema)
        FPW = New FunzioniPegasoWeb(LoginSistema)
        Dim FTic As New FunzioniTicket(LoginSistema, Nothing)
        Dim parameters As Dictionary(Of String, String) = UtilitySistema.GetParameters("GestionePegasoWeb", "", True)
        Dim AziendaAccessoUtente As String = parameters.GetString("AZIENDAACCESSOUTDASH", "")
        ' As in the portal routine, -1 sends the expiry date to the group-based branches.
        Dim GGScadPswUtente As Integer = parameters.GetInt("GGSCADPSWDASH", -1, -1, 90)
        Dim complexPsw As Integer = parameters.GetInt("COMPLXPSWDASH", -1, -1, 3)
        Dim GruppoAccessoUtente As String = parameters.GetString("GRUPPOACCESSOUTENTE", "")
        If AziendaAccessoUtente.IsEmpty OrElse GruppoAccessoUtente.IsEmpty Then Throw New Exception("er_Param PW AZIENDAACCESSOUTENTE GRUPPOACCESSOUTENTE " & Login.Azienda)

        Dim res As PWApplication = Nothing
        Select Case RecuperaApplicazione(DBSys, DBSysTran, Richiesta.Applicazione, res)
            Case stResult.Errore
                Throw New Exception("er_RecuperaApplicazione_" & Richiesta.Applicazione)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaApplicazione_" & Richiesta.Applicazione)
        End Select

        Dim Utente As MobileUser = RecuperaUtente(DBAuth, DBAuthTran, Richiesta.emailUtente)
        If Utente Is Nothing OrElse Utente.email.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & Richiesta.emailUtente)

        ' The approval is written before the account and its rights are created; a later throw
        ' leaves it to the caller's rollback.
        If Not CambiaStatoApprovazioneAccesso(DBAuth, DBAuthTran, Richiesta.emailUtente, Richiesta.deviceId, Richiesta.Applicazione, StatoApprovazioneDoc.Approvata) Then Throw New Exception("er_CambiaStatoApprovazioneAccesso Device:'" & Richiesta.deviceId & "' Email: '" & Richiesta.emailUtente & "' App: '" & Richiesta.Applicazione & "'")

        Dim UserName As String = Richiesta.emailUtente.ToLower()
        Dim Password As String = Utility.GenerateStrongPassword(16)
        Dim Nome As String = Utente.nome
        Dim Cognome As String = Utente.cognome
        Dim Email As String = Richiesta.emailUtente
        Dim Lingua As String = If(Utente.lingua.IsNotEmpty, Utente.lingua, "IT")
        Dim xResult As String = FPW.GeneraNuovoColorePerUtente(DBSys, DBSysTran, "")
        If (If(xResult, "").Trim = "") Then Throw New Exception("er_GeneraNuovoColorePerUtente")

        Dim ultimoCambioPW As Integer = 0
        Dim GruppoAziendaPadre = FPW.RecuperaGruppoAzienda(DBSys, DBSysTran, Login.GruppoAzienda)
        If (If(GruppoAziendaPadre.Codice, "").Trim() = "") Then
            Throw New Exception("er_RecuperaGruppoAzienda_" & Login.GruppoAzienda)
        End If

        If (GGScadPswUtente > -1) Then
            Dim tempData As Date = Date.Now.AddDays(-GGScadPswUtente)
            tempData = tempData.AddDays(CInt(Date.Now.DayOfWeek) - CInt(tempData.DayOfWeek) - 7)
            ultimoCambioPW = tempData.ToInt
        ElseIf (GruppoAziendaPadre.GGScadPass = FunzioniPegasoWeb.ScadenzaPwd.Mai) Then
            GGScadPswUtente = 30
            Dim tempData As Date = Date.Now.AddDays(-GGScadPswUtente)
            tempData = tempData.AddDays(CInt(Date.Now.DayOfWeek) - CInt(tempData.DayOfWeek) - 7)
            ultimoCambioPW = tempData.ToInt
        Else
            GGScadPswUtente = GruppoAziendaPadre.GGScadPass
            Dim tempData As Date = Date.Now.AddDays(-CInt(GruppoAziendaPadre.GGScadPass))
            tempData = tempData.AddDays(CInt(Date.Now.DayOfWeek) - CInt(tempData.DayOfWeek) - 7)
            ultimoCambioPW = tempData.ToInt
        End If


        Dim IDUtente As String = FPW.InserisciUtente(DBSys, DBSysTran, Login.GruppoAzienda, "", "", UserName, Password, Nome, Cognome,
                                                     Email, Lingua, "", "", False, True, GGScadPswUtente,
                                                     ultimoCambioPW, 0, "", TipologiaUtente.UtenteFinale, "", complexPsw, xResult, TipologiaLogin.Mobile)
        If IDUtente.IsEmpty Then Throw New Exception("er_inserisciutente")
        If Not FPW.InserisciAccesso(LoginSistema, DBSys, DBSysTran, New FunzioniPegasoWeb.StrutturaAccesso With {.Azienda = AziendaAccessoUtente, .Gruppo = GruppoAccessoUtente, .Predefinito = True, .Utente = IDUtente}) _
               Then Throw New Exception("er_InserisciAccesso_" & AziendaAccessoUtente & "_" & GruppoAccessoUtente & "_" & IDUtente)

        ' Called first with an empty module list, then with the requested modules joined by
        ' commas, for example ["A","B"] becoming "A,B"; either call failing throws.
        If Not FPW.AttivaModuliApplicazioneSuAccesso(DBSys, DBSysTran, AziendaAccessoUtente, GruppoAccessoUtente, IDUtente, "Dashboard", "") _
             Then Throw New Exception("er_AttivaModuliApplicazioneSuAccesso")
        If Not FPW.AttivaModuliApplicazioneSuAccesso(DBSys, DBSysTran, AziendaAccessoUtente, GruppoAccessoUtente, IDUtente, "Dashboard", String.Join(",", ModuliAttivi)) _
             Then Throw New Exception("er_AttivaModuliApplicazioneSuAccesso")

        ' Groups every Dashboard function by its GruppoFunzioni into one Hashtable per group,
        ' mapping each function code to the caller's value, or to Nothing when Funzioni lacks that
        ' code. Example: F1 and F2 in group G1 and F3 in G2, with Funzioni {F1: "x"}, give G1 {F1:
        ' "x", F2: Nothing} and G2 {F3: Nothing}. The list comes from Utility, built on the
        ' caller's Login, not from UtilitySistema.
        Dim ListaFunzioniMod As New Dictionary(Of String, Hashtable)
        For Each item As TelnoVan.TelnoVan.StrutturaFunzione In Utility.RecuperaListaFunzioni("Dashboard", Nothing, TelnoVan.TelnoVan.TipoVisualizzazione.SoloFunzioni)
            Dim Codice As String = item.Codice, GruppoFunz As String = item.GruppoFunzioni
            Dim DictTmp As Hashtable = Nothing
            If Not ListaFunzioniMod.TryGetValue(GruppoFunz, DictTmp) Then
                DictTmp = New Hashtable
                ListaFunzioniMod.Add(GruppoFunz, DictTmp)
            End If
            Dim tmp As String = Nothing
            Funzioni.TryGetValue(Codice, tmp)
            ' The indexer adds or overwrites, so a repeated code keeps the last value.
            DictTmp(Codice) = tmp
        Next
        ' One call per function group; ImpostaFunzioniApplicazione receives no connection or
        ' transaction from this routine.
        For Each item In ListaFunzioniMod
            If Not FPW.ImpostaFunzioniApplicazione(AziendaAccessoUtente, GruppoAccessoUtente, IDUtente, "Dashboard", item.Key, item.Value) _
            Then Throw New Exception("er_ImpostaFunzioniApplicazione_" & AziendaAccessoUtente & "_" & GruppoAccessoUtente & "_" & IDUtente & "_Dashboard_" & item.Key)
        Next

        InviaMailApprovazioneAccessoPortale(Richiesta, res, UserName, Password, Utente.lingua)
    End Sub
    ''' <summary>
    ''' Dashboard rejection, identical in order and effects to RifiutaAccessoPortale.
    ''' </summary>
    Public Sub RifiutaAccessoDashboard(ByVal DBSys As Odbc.OdbcConnection, ByVal DBSysTran As Odbc.OdbcTransaction,
                                    ByVal DBAuth As Odbc.OdbcConnection, ByVal DBAuthTran As Odbc.OdbcTransaction,
                                    ByVal Richiesta As FunzioniWS.MobileRequest)
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim LoginSistema As TelnoVan.TelnoVan.StrutturaLogin = FPW.CaricaLoginSystem(DBSys, DBSysTran, Login.Azienda)
        Dim UtilitySistema As New TelnoVan.TelnoVan(LoginSistema)
        FPW = New FunzioniPegasoWeb(LoginSistema)
        Dim FTic As New FunzioniTicket(LoginSistema, Nothing)

        If Not CambiaStatoApprovazioneAccesso(DBAuth, DBAuthTran, Richiesta.emailUtente, Richiesta.deviceId, Richiesta.Applicazione, StatoApprovazioneDoc.Rifiutata) Then Throw New Exception("er_CambiaStatoApprovazioneAccesso Device:'" & Richiesta.deviceId & "' Email: '" & Richiesta.emailUtente & "' App: '" & Richiesta.Applicazione & "'")

        Dim res As PWApplication = Nothing
        Select Case RecuperaApplicazione(DBSys, DBSysTran, Richiesta.Applicazione, res)
            Case stResult.Errore
                Throw New Exception("er_RecuperaApplicazione_" & Richiesta.Applicazione)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaApplicazione_" & Richiesta.Applicazione)
        End Select

        Dim Utente As MobileUser = RecuperaUtente(DBAuth, DBAuthTran, Richiesta.emailUtente)
        If Utente Is Nothing OrElse Utente.email.IsEmpty Then Throw New Exception("er_RecuperaUtente_" & Richiesta.emailUtente)

        InviaMailRifiutoAccessoPortale(Richiesta, res, Utente.lingua)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Configuration for one manager: an empty AppConfiguration when no active row matches, Nothing
    ''' on error. The query runs without a transaction.
    ''' </summary>
    Public Function RecuperaConfigurazione(ByRef DBAuth As Odbc.OdbcConnection, ByVal responsabile As String) As AppConfiguration
        Try
            Dim q As String = "SELECT * FROM an_mobile_configurazioni " &
                "WHERE (STATO IS NULL OR STATO = '') " &
                "AND RESPONSABILE = '" & Utility.ValidateString(responsabile, MatchType.StringaIntera) & "'"
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, q)
            If rs Is Nothing Then
                Throw New Exception("er_RecuperoConfigurazione_" & responsabile)
            End If
            If rs.MoveNext Then
                Return New AppConfiguration(rs)
            End If
            Return New AppConfiguration
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Variabili e costruttore"
    Private Const EMAIL_FONT_FAMILY As String = "font-family:'Montserrat','Roboto',Arial,Helvetica,sans-serif;"
    ''' <summary>
    ''' Base address for the verify and access links and for the images and privacy link in
    ''' GeneraCorpoMail; it stays "" when the constructor finds no usable configuration.
    ''' </summary>
    Private ReadOnly CONFIRMATION_URL As String = ""
    ''' <summary>
    ''' Key used by CryptToken and DecryptToken.
    ''' </summary>
    Private ReadOnly CONFIRMATION_PWD As String = ""
    ''' <summary>
    ''' Stays 0 unless the constructor finds a configuration row, where it becomes 3 or the positive
    ''' MAXATTEMPTS value. The SQL lockout checks and InviaEmailEsitoApprovazione compare against
    ''' it.
    ''' </summary>
    Public ReadOnly MAX_ATTEMPTS As Integer
    ''' <summary>
    ''' Codes of mail templates looked up by RecuperaModelloMailSistema in the user's language, with
    ''' English as the fallback.
    ''' </summary>
    Private Const CodiceModelloConfermaMail As String = "PW_CONFERMA_MAIL"
    Private Const CodiceModelloApprovazioneMail As String = "PW_APPROVAZIONE_MAIL"
    Private Const CodiceModelloNessunaCorrPortale As String = "PW_NO_CORRISP_PORTALE"
    Private Const CodiceModelloPresaInCaricoPortale As String = "PW_PRESA_CARICO_PORTALE"
    Private Const CodiceModelloApprovazionePortale As String = "PW_APPROVAZIONE_PORTALE"
    Private Const CodiceModelloRifiutoPortale As String = "PW_RIFIUTO_PORTALE"
    Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ReadOnly Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Stores the login, builds Utility on it, then opens a separate connection from Login.DBString
    ''' to read the mobile settings. Any error is logged and swallowed, so the instance is still
    ''' created, possibly with an empty URL and key and MAX_ATTEMPTS 0.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Login)
        Dim DBAuth As New Odbc.OdbcConnection
        Try
            DBAuth.ConnectionString = Login.DBString
            DBAuth.Open()
            If Utility.DoesTableExists(DBAuth, "pw_mobile_config", False) Then
                ' Accepts a row for this company or a row with no company; with no ORDER BY, if
                ' both exist the first one the database returns is used.
                Dim q As String = "SELECT * FROM pw_mobile_config WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAuth, q, Nothing)
                If rs Is Nothing Then Throw New Exception("er_GetIEnumerator " & q)
                If rs.MoveNext Then
                    ' Both columns must exist and be non-NULL and non-empty; otherwise the thrown
                    ' error is logged and all three fields keep their defaults.
                    If Not (rs.Current.Table.Columns.Contains("URLCONFERMAMOBILE") AndAlso rs.Current("URLCONFERMAMOBILE") IsNot DBNull.Value) OrElse String.IsNullOrEmpty(rs.Current("URLCONFERMAMOBILE")) Then Throw New Exception("er_URLCONFERMAMOBILE")
                    If Not (rs.Current.Table.Columns.Contains("PWDCONFERMAMOBILE") AndAlso rs.Current("PWDCONFERMAMOBILE") IsNot DBNull.Value) OrElse String.IsNullOrEmpty(rs.Current("PWDCONFERMAMOBILE")) Then Throw New Exception("er_PWDCONFERMAMOBILE")
                    CONFIRMATION_URL = CStr(rs.Current("URLCONFERMAMOBILE"))
                    CONFIRMATION_PWD = CStr(rs.Current("PWDCONFERMAMOBILE"))
                    MAX_ATTEMPTS = 3
                    Dim tempAttempts As Integer = 0
                    ' MAXATTEMPTS is taken only when the column exists and holds a positive
                    ' integer: "5" gives 5, while "0", "-2" or "abc" keep 3.
                    If rs.Current.Table.Columns.Contains("MAXATTEMPTS") AndAlso Integer.TryParse(rs.Current("MAXATTEMPTS"), tempAttempts) AndAlso tempAttempts > 0 Then
                        MAX_ATTEMPTS = Integer.Parse(rs.Current("MAXATTEMPTS"))
                    End If
                End If
            End If
            DBAuth.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection only if it is still open, which covers the error path where
            ' the Close above was skipped.
            If DBAuth.State <> ConnectionState.Closed Then DBAuth.Close()
        End Try
    End Sub

#End Region

#Region "Supporto Password"
    ''' <summary>
    ''' Builds the verify link from CONFIRMATION_URL and the URL-encoded token, loads template
    ''' PW_CONFERMA_MAIL in Lingua or English, and fills %provenienza%, %nome% and %linkConferma%.
    ''' Errors are logged under "PWNET" and rethrown.
    ''' </summary>
    Public Sub InviaConfermaEmail(ByVal accessData As AccessRequest, ByVal App As PWApplication, ByVal Lingua As String)
        Try
            Dim Url As String = CONFIRMATION_URL & "/verify?token=" & HttpUtility.UrlEncode(accessData.authToken)
            ' For PortaleClienti and DashBoard flows the link gets an "int" parameter with no
            ' value.
            If App.ApprovalType = ApprovalType.PortaleClienti OrElse App.ApprovalType = ApprovalType.DashBoard Then
                Url += "&int="
            End If
            Dim FPW As New FunzioniPegasoWeb(Login)
            Dim ObjModello As FunzioniPegasoWeb.ModelloMailSistema = New FunzioniPegasoWeb.ModelloMailSistema
            Select Case FPW.RecuperaModelloMailSistema(CodiceModelloConfermaMail, Lingua, "EN", ObjModello)
                Case stResult.Errore
                    Throw New Exception("er_RecuperaModelloMailSistema_PW_CONFERMA_MAIL_" & Lingua)
                Case stResult.Nessuno
                    Throw New Exception("no_RecuperaModelloMailSistema_PW_CONFERMA_MAIL_" & Lingua)
            End Select
            Dim FLing As New FunzioniLingue(Login)
            ' The translated application description is looked up in the language the template was
            ' actually found in, which may be English after the fallback; an empty result falls
            ' back to App.Description.
            Dim provenienza As String = FLing.RecuperaSingoloValore(Login.DBString, "pw_app_info_desc", App.Code, ObjModello.Lingua, False, Nothing)
            If provenienza.IsEmpty Then provenienza = App.Description
            Dim Oggetto As String = ObjModello.Oggetto.Replace("%provenienza%", provenienza)
            ' Only the name is HTML-encoded; the link and the description go in as they are.
            Dim Body As String = ObjModello.Corpo.Replace("%provenienza%", provenienza).Replace("%nome%", HttpUtility.HtmlEncode(accessData.name)).Replace("%linkConferma%", Url)
            ' Sends through the template's SMTP settings and throws when the send reports failure.
            SendEmail_Exc(ObjModello, accessData.email, Oggetto, Body)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Mails an approve link and a reject link for the request. Each link carries ApproveData or
    ''' RejectData with its own random salt, encrypted by CryptToken and URL-encoded. Manager and
    ''' AZIENDA requests go to managerEmail and Utente requests to the user; for any other stored
    ''' value the recipient stays "". Errors are logged and rethrown.
    ''' </summary>
    Public Sub InviaApprovazioneEmail(ByVal approvalData As ApprovalData, ByVal ObjUtente As MobileUser, ByVal ObjDevice As MobileDevice, ByVal ObjRichiesta As MobileRequest, ByVal dataRichiesta As DateTime, ByVal managerEmail As String, ByVal Lingua As String)
        Try
            ' Random.Next returns a non-negative Integer, which becomes the salt text inside the
            ' payload.
            Dim Approvalurl As String = CONFIRMATION_URL & "/access?r=" & HttpUtility.UrlEncode(CryptToken(approvalData.ApproveData(New Random().Next())))
            Dim Rejecrurl As String = CONFIRMATION_URL & "/access?r=" & HttpUtility.UrlEncode(CryptToken(approvalData.RejectData(New Random().Next())))
            Dim Subject As String = ""
            Dim Sezione As String = ""
            Dim Destinatario As String = ""
            Select Case ObjRichiesta.utenteApprovazione
                Case MobileRequest.DestinatarioApprovazione.Manager, MobileRequest.DestinatarioApprovazione.AZIENDA
                    Subject = ObjUtente.cognome & " " & ObjUtente.nome & " - Richiesta accesso Pegaso"
                    Sezione = "<p>&Egrave; stato richiesto un nuovo accesso all'applicazione <b>Pegaso</b>,</p>"
                    Destinatario = managerEmail
                Case MobileRequest.DestinatarioApprovazione.Utente
                    Subject = "Pegaso - Richiesta nuovo accesso"
                    Sezione = "<p>Hai richiesto l' accesso all'applicazione <b>Pegaso</b> da un nuovo dispositivo,</p>"
                    Destinatario = ObjUtente.email
            End Select
            ' The user, email and device values are HTML-encoded; the date is formatted as
            ' day/month/year hour:minute.
            Dim Body_dati As String = Sezione & "<table style=""margin:auto;text-align:left;font-size:16px;font-family:'Montserrat','Roboto',Arial,Helvetica,sans-serif;"">" &
            "    <tbody>" &
            "       <tr>" &
            "          <td>Utente</td>" &
            "          <td><b>" & HttpUtility.HtmlEncode(ObjUtente.cognome) & " " & HttpUtility.HtmlEncode(ObjUtente.nome) & "</b></td>" &
            "       </tr>" &
            "       <tr>" &
            "          <td>Email</td>" &
            "          <td><b>" & HttpUtility.HtmlEncode(ObjUtente.email) & "</b></td>" &
            "       </tr>" &
            "       <tr>" &
            "          <td>Dispositivo</td>" &
            "          <td><b>" & HttpUtility.HtmlEncode(ObjDevice.brand) & " " & HttpUtility.HtmlEncode(ObjDevice.modello) & "</b></td>" &
            "       </tr>" &
            "       <tr>" &
            "          <td>Data</td>" &
            "          <td><b>" & dataRichiesta.ToString("dd/MM/yyyy HH:mm") & "</b></td>" &
            "       </tr>" &
            "    </tbody>" &
            "</table>"

            ' Two buttons linking to the encrypted approve and reject URLs built above.
            Dim Body_controls As String = "<br><table style=""width:50%;margin:auto;font-size:16px;font-family:'Montserrat','Roboto',Arial,Helvetica,sans-serif;"">" &
            "    <tbody>" &
            "        <tr>" &
            "            <td style=""background-color:#4CAF50;text-align:center;padding:13px 15px;font-size:16px;text-transform:uppercase;"">" &
            "                <a style=""text-decoration:none;color:#fff;"" href=""" & Approvalurl & """>Approva</a>" &
            "            </td>" &
            "        </tr>" &
            "        <tr><td>&nbsp;</td></tr>" &
            "        <tr>" &
            "            <td style=""background-color:#FF5252;text-align:center;padding:13px 15px;font-size:16px;text-transform:uppercase;"">" &
            "                <a style=""text-decoration:none;color:#fff;"" href=""" & Rejecrurl & """>Respingi</a>" &
            "            </td>" &
            "        </tr>" &
            "    </tbody>" &
            "</table>"

            Dim Body As String = GeneraCorpoMail(Body_dati, Body_controls)

            ' Goes through the login's SMTP settings, not through a mail template.
            SendEmail_Exc(Destinatario, Subject, Body)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub

#Region "Supporto Accessi Dispositivi Portale"

    ''' <summary>
    ''' Sends template PW_NO_CORRISP_PORTALE to the request email, with the HTML-encoded device id
    ''' in %DISP%. There is no Try, so template or send failures throw to the caller.
    ''' </summary>
    Public Sub InviaMailNessunaCorrispondenza(ByVal Richiesta As MobileRequest, ByVal Applicazione As PWApplication, ByVal Lingua As String)
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim ObjModello As FunzioniPegasoWeb.ModelloMailSistema = New FunzioniPegasoWeb.ModelloMailSistema
        Select Case FPW.RecuperaModelloMailSistema(CodiceModelloNessunaCorrPortale, Lingua, "EN", ObjModello)
            Case stResult.Errore
                Throw New Exception("er_RecuperaModelloMailSistema_PW_NO_CORRISP_PORTALE_" & Lingua)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaModelloMailSistema_PW_NO_CORRISP_PORTALE_" & Lingua)
        End Select
        Dim FLing As New FunzioniLingue(Login)
        Dim provenienza As String = FLing.RecuperaSingoloValore(Login.DBString, "pw_app_info_desc", Applicazione.Code, ObjModello.Lingua, False, Nothing)
        If provenienza.IsEmpty Then provenienza = Applicazione.Description
        Dim Oggetto As String = ObjModello.Oggetto.Replace("%provenienza%", provenienza)
        Dim Body As String = ObjModello.Corpo.Replace("%DISP%", HttpUtility.HtmlEncode(Richiesta.deviceId)).Replace("%provenienza%", provenienza)
        SendEmail_Exc(ObjModello, Richiesta.emailUtente, Oggetto, Body)
    End Sub
    ''' <summary>
    ''' Sends template PW_PRESA_CARICO_PORTALE to the request email with the device id, model and
    ''' brand HTML-encoded; a Nothing device leaves the model and brand empty.
    ''' </summary>
    Public Sub InviaMailPresaInCaricoRichiestaAccesso(ByVal Richiesta As MobileRequest, ByVal Dispositivo As MobileDevice, ByVal Applicazione As PWApplication, ByVal Lingua As String)
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim ObjModello As FunzioniPegasoWeb.ModelloMailSistema = New FunzioniPegasoWeb.ModelloMailSistema
        Select Case FPW.RecuperaModelloMailSistema(CodiceModelloPresaInCaricoPortale, Lingua, "EN", ObjModello)
            Case stResult.Errore
                Throw New Exception("er_RecuperaModelloMailSistema_PW_PRESA_CARICO_PORTALE_" & Lingua)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaModelloMailSistema_PW_PRESA_CARICO_PORTALE_" & Lingua)
        End Select
        Dim FLing As New FunzioniLingue(Login)
        Dim provenienza As String = FLing.RecuperaSingoloValore(Login.DBString, "pw_app_info_desc", Applicazione.Code, ObjModello.Lingua, False, Nothing)
        If provenienza.IsEmpty Then provenienza = Applicazione.Description
        Dim Oggetto As String = ObjModello.Oggetto.Replace("%provenienza%", provenienza)
        Dim Body As String = ObjModello.Corpo.Replace("%DISP%", HttpUtility.HtmlEncode(Richiesta.deviceId)).Replace("%provenienza%", provenienza).Replace("%DISPMOD%", HttpUtility.HtmlEncode(If(Dispositivo Is Nothing, "", Dispositivo.modello))).Replace("%DISPBRAND%", HttpUtility.HtmlEncode(If(Dispositivo Is Nothing, "", Dispositivo.brand)))
        SendEmail_Exc(ObjModello, Richiesta.emailUtente, Oggetto, Body)
    End Sub
    ''' <summary>
    ''' Sends template PW_APPROVAZIONE_PORTALE with the HTML-encoded username and password; an
    ''' application without a Link puts "_blank" in place of %linkportale%.
    ''' </summary>
    Public Sub InviaMailApprovazioneAccessoPortale(ByVal Richiesta As MobileRequest, ByVal Applicazione As PWApplication, ByVal UserName As String, ByVal Password As String, ByVal Lingua As String)
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim ObjModello As FunzioniPegasoWeb.ModelloMailSistema = New FunzioniPegasoWeb.ModelloMailSistema
        Select Case FPW.RecuperaModelloMailSistema(CodiceModelloApprovazionePortale, Lingua, "EN", ObjModello)
            Case stResult.Errore
                Throw New Exception("er_RecuperaModelloMailSistema_PW_APPROVAZIONE_PORTALE_" & Lingua)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaModelloMailSistema_PW_APPROVAZIONE_PORTALE_" & Lingua)
        End Select
        Dim FLing As New FunzioniLingue(Login)
        Dim provenienza As String = FLing.RecuperaSingoloValore(Login.DBString, "pw_app_info_desc", Applicazione.Code, ObjModello.Lingua, False, Nothing)
        If provenienza.IsEmpty Then provenienza = Applicazione.Description

        Dim link As String = Applicazione.Link
        If link.IsEmpty Then link = "_blank"

        Dim Oggetto As String = ObjModello.Oggetto.Replace("%provenienza%", provenienza)
        Dim Body As String = ObjModello.Corpo.Replace("%provenienza%", provenienza).Replace("%username%", System.Web.HttpUtility.HtmlEncode(UserName)).Replace("%password%", System.Web.HttpUtility.HtmlEncode(Password)).Replace("%linkportale%", link)
        SendEmail_Exc(ObjModello, Richiesta.emailUtente, Oggetto, Body)
    End Sub
    ''' <summary>
    ''' Sends template PW_RIFIUTO_PORTALE; only %provenienza% is replaced.
    ''' </summary>
    Public Sub InviaMailRifiutoAccessoPortale(ByVal Richiesta As MobileRequest, ByVal Applicazione As PWApplication, ByVal Lingua As String)
        Dim FPW As New FunzioniPegasoWeb(Login)
        Dim ObjModello As FunzioniPegasoWeb.ModelloMailSistema = New FunzioniPegasoWeb.ModelloMailSistema
        Select Case FPW.RecuperaModelloMailSistema(CodiceModelloRifiutoPortale, Lingua, "EN", ObjModello)
            Case stResult.Errore
                Throw New Exception("er_RecuperaModelloMailSistema_PW_RIFIUTO_PORTALE_" & Lingua)
            Case stResult.Nessuno
                Throw New Exception("no_RecuperaModelloMailSistema_PW_RIFIUTO_PORTALE_" & Lingua)
        End Select
        Dim FLing As New FunzioniLingue(Login)
        Dim provenienza As String = FLing.RecuperaSingoloValore(Login.DBString, "pw_app_info_desc", Applicazione.Code, ObjModello.Lingua, False, Nothing)
        If provenienza.IsEmpty Then provenienza = Applicazione.Description
        Dim Oggetto As String = ObjModello.Oggetto.Replace("%provenienza%", provenienza)
        Dim Body As String = ObjModello.Corpo.Replace("%provenienza%", provenienza)
        SendEmail_Exc(ObjModello, Richiesta.emailUtente, Oggetto, Body)
    End Sub

#End Region

    ''' <summary>
    ''' Sends the outcome with fixed Italian text through the login's SMTP, and reports any state
    ''' other than Approvata as refused. For Rifiutata the remaining tries are MAX_ATTEMPTS minus
    ''' the request's tentativi. With 3 and 2 it states one try ("tentativo"), with 3 and 1 two
    ''' tries, and at 3 or more it tells the user the tries are exhausted.
    ''' </summary>
    Public Sub InviaEmailEsitoApprovazione(ByVal approvalState As StatoApprovazioneDoc, ByVal ObjRichiesta As MobileRequest, ByVal Lingua As String)
        Try
            Dim Esito As String = If(approvalState = StatoApprovazioneDoc.Approvata, "APPROVATA", "RIFIUTATA")
            Dim Oggetto As String = Esito & " - Richiesta accesso Pegaso"
            Dim Corpo_dati As String = "<p>La tua richiesta di accesso &egrave; stata <b>" & Esito.ToLower & "</b>!</p>"
            If approvalState = StatoApprovazioneDoc.Rifiutata Then
                Dim rimanenti As Integer = MAX_ATTEMPTS - ObjRichiesta.tentativi
                Dim TextPlay As String = If(rimanenti = 1, "tentativo", "tentativi")
                If rimanenti > 0 Then
                    Corpo_dati += "<p>Hai a disposizione ancora <b>" & rimanenti & " " & TextPlay & "</b> prima che il dispositivo venga bloccato.</p>"
                Else
                    Corpo_dati += "<p>Hai esaurito i tentativi a tua disposizione, ti preghiamo di contattare il tuo referente.</p>"
                End If
            End If
            Dim Corpo_controls As String = ""
            Dim Corpo As String = GeneraCorpoMail(Corpo_dati, Corpo_controls)

            SendEmail_Exc(ObjRichiesta.emailUtente, Oggetto, Corpo)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Wraps the body and control sections in a fixed HTML frame with a logo header and a footer
    ''' notice with a privacy link; every image and link address is built from CONFIRMATION_URL.
    ''' Both sections are inserted as raw HTML, so callers encode their own values first.
    ''' </summary>
    Private Function GeneraCorpoMail(ByVal SezioneCorpo As String, ByVal SezioneControlli As String) As String
        Dim url_logo_pegaso As String = CONFIRMATION_URL & "/Images/Desktop/LogoPW.png"
        Dim url_logo_weldarel As String = CONFIRMATION_URL & "/Images/Desktop/WELDAREL.png"
        Dim url_privacy As String = CONFIRMATION_URL & "/privacy"

        Dim body_tmp = "<div style=""margin:0;padding:0;"">" &
        "    <div style=""width:100%;background-color:#fff;padding-top:60px;padding-bottom:60px;font-family:'Montserrat','Roboto',Arial,Helvetica,sans-serif;"">" &
        "       <div style=""padding:30px 45px;text-align:center;padding-top:0px;"">" &
        "           <img src=""" & url_logo_pegaso & """ alt=""logo_pegaso""/>" &
        "       </div>" &
        "       <div style=""padding:30px 45px;font-size:16px;line-height:1.7em;padding-top:20px;text-align:center;"">" & SezioneCorpo &
        "       </div>" &
        "       <div style=""padding:0;text-align:center;margin:auto;"">" & SezioneControlli &
        "           <div><span style=""font-weight:bolder"">&nbsp;</span></div>" &
        "       </div>" &
        "       <div style=""padding:30px 10px;text-align:center;padding-top:0px;"">" &
        "           <img src=""" & url_logo_weldarel & """ alt=""logo_weldarel"" width=""150""/>" &
        "           <p style=""font-size:11px;text-align:left;"">" &
        "               <i>In caso di necessità La preghiamo di contattare il suo referente aziendale per <q>Pegaso Web</q></i><br/>" &
        "               <i>Qualora Lei non fosse la persona a cui il presente messaggio è destinato o Le fosse pervenuto per errore, La invitiamo ad eliminarlo dal Suo sistema ed a distruggere le varie copie o stampe. Ogni utilizzo improprio è contrario ai principi del Reg. UE 2016/679.</i><br/>" &
        "               <i>L'informativa completa ai sensi dell’ art. 13 del Reg. UE 2016/679 può essere consultata qui:&nbsp;<a href=""" & url_privacy & """>Informativa Privacy</a></i>" &
        "           </p>" &
        "       </div>" &
        "   </div>" &
        "</div>"
        Return body_tmp
    End Function

    ''' <summary>
    ''' The two SendEmail overloads log failures and return normally, while the SendEmail_Exc
    ''' overloads log and rethrow. This one uses the login's sender and SMTP server.
    ''' </summary>
    Private Sub SendEmail(ByVal Destinatario As String, ByVal Oggetto As String, ByVal Corpo As String)
        Try
            Utility.SendMail(Login.MAILSender, Destinatario, "", "", Login.SMTP,
                             Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL,
                             Corpo, True, Oggetto, Nothing, False, False)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Template-based send that passes the template's CC and CCN addresses.
    ''' </summary>
    Private Sub SendEmail(ByVal Mail As FunzioniPegasoWeb.ModelloMailSistema, ByVal Destinatario As String, ByVal Oggetto As String, ByVal Corpo As String)
        Try
            Utility.SendMail(Mail.SMTP.Sender, Destinatario, Mail.CC, Mail.CCN, Mail.SMTP.Server,
                             Mail.SMTP.User, Mail.SMTP.Password, Mail.SMTP.Port, Mail.SMTP.SSL,
                             Corpo, True, Oggetto, Nothing, Mail.ConfermaLettura, False)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Same as the first SendEmail, but the error reaches the caller.
    ''' </summary>
    Private Sub SendEmail_Exc(ByVal Destinatario As String, ByVal Oggetto As String, ByVal Corpo As String)
        Try
            Utility.SendMail(Login.MAILSender, Destinatario, "", "", Login.SMTP,
                             Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL,
                             Corpo, True, Oggetto, Nothing, False, False)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Template-based send that also throws when SendMail returns False; unlike the non-throwing
    ''' template overload, it passes empty CC and CCN.
    ''' </summary>
    Private Sub SendEmail_Exc(ByVal Mail As FunzioniPegasoWeb.ModelloMailSistema, ByVal Destinatario As String, ByVal Oggetto As String, ByVal Corpo As String)
        Try
            If Not Utility.SendMail(Mail.SMTP.Sender, Destinatario, "", "", Mail.SMTP.Server,
                             Mail.SMTP.User, Mail.SMTP.Password, Mail.SMTP.Port, Mail.SMTP.SSL,
                             Corpo, True, Oggetto, Nothing, Mail.ConfermaLettura, False) _
                Then Throw New Exception("er_Utility.SendMail")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' AES-256 with CONFIRMATION_PWD as the key. DecryptToken reverses it only with the same key,
    ''' so changing PWDCONFERMAMOBILE makes links already sent unreadable.
    ''' </summary>
    Public Function CryptToken(ByVal Token As String) As String
        Return Utility.AES_Encrypt(Token, CONFIRMATION_PWD, TelnoVan.TelnoVan.AESKeySize.AES256)
    End Function
    Public Function DecryptToken(ByVal Token As String) As String
        Return Utility.AES_Decrypt(Token, CONFIRMATION_PWD, TelnoVan.TelnoVan.AESKeySize.AES256)
    End Function
#End Region

    ''' <summary>
    ''' Maps a pw_app_info row, with TIPOFLUSSO becoming ApprovalType. Any NULL among the four
    ''' columns throws inside the Try, and the method returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaPWApplication(ByVal RigheDati As IEnumerator(Of DataRow)) As PWApplication
        Try

            Dim Result As New PWApplication
            Result.Code = CStr(RigheDati.Current("CODICE"))
            Result.Description = CStr(RigheDati.Current("DESCRIZIONE"))
            Result.Link = CStr(RigheDati.Current("LINK"))
            ' The integer is converted without a check, so 4 becomes DenyRequired and values with
            ' no member are kept as plain numbers.
            Result.ApprovalType = CInt(RigheDati.Current("TIPOFLUSSO"))

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns OK with OutApplication set when a row with this CODICE exists, and Nessuno with
    ''' OutApplication untouched when none does. Any exception gives a logged Errore, including a
    ''' Nothing result from RiempiStrutturaPWApplication or an empty Code.
    ''' </summary>
    Public Function RecuperaApplicazione(ByVal DBSys As Odbc.OdbcConnection, ByVal DBSysTran As Odbc.OdbcTransaction,
                                         ByVal Applicazione As String, ByRef OutApplication As PWApplication) As stResult
        Try
            Dim q As String = "SELECT * FROM pw_app_info " &
                "WHERE CODICE = '" & Utility.ValidateString(Applicazione, MatchType.StringaIntera) & "'"

            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBSys, DBSysTran, q, Nothing)
            If rs.MoveNext = True Then
                Dim Application_Info As PWApplication = RiempiStrutturaPWApplication(rs)
                If Application_Info.Code.IsEmpty Then Throw New Exception("er_RiempiStrutturaPWApplication")
                OutApplication = Application_Info
                Return TelnoVan.TelnoVan.stResult.OK
            End If
            Return TelnoVan.TelnoVan.stResult.Nessuno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

End Class
