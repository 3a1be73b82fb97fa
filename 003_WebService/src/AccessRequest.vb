' Builds the data contracts of the device access flow, and encodes access and approval data into
' delimited strings and back. Each piece is a value followed by a tag such as #DATE#, #DEVICE#,
' #SALT#, #APPR# or #USER#, and the pieces are joined with |SEP|. The String() constructors find
' pieces by their tag, so the order of the pieces does not matter. AccessRequestStatus turns a
' status into the text code sent back with the remaining attempts and an email.
Imports System.Runtime.Serialization

''' <summary>
''' Reply sent to the app; its fields are set only once, in the constructor.
''' </summary>
<DataContract>
Public Class AccessRequestStatus

    ''' <summary>
    ''' Specifica le varie opzioni in merito agli stati in cui può trovarsi la richiesta di accesso (specifica la pagina da dover ricaricare)
    ''' </summary>
    Public Enum AccessStatus
        noUserProvided              'Nessun utente valido selezionato
        mailConfirmation            'Attende Conferma inoltro MAIL
        managerRequest              'Attende conferma inoltro MAIL a manager
        waitingManagerApproval      'Attende approvazione DEVICE da parte manager
        waitingUserApproval         'Attende accettazione DEVICE da parte utente
        accessDenied                'Accesso Negato al dispositivo
        accessApproved              'Accesso Approvato da parte utente
        userLocked                  'Utente bloccato
        deviceLocked                'Dispositivo bloccato
        [error]                     'Impossibile procedere con la richiesta di accesso
    End Enum

    <DataMember()> Public ReadOnly status As String
    <DataMember()> Public ReadOnly attemptsLeft As Integer
    <DataMember()> Public ReadOnly email As String

    Public Sub New(_status As AccessStatus, _attempts As Integer, _email As String)
        status = getStatusCode(_status)
        attemptsLeft = _attempts
        email = _email
    End Sub

    Private Function getStatusCode(value As AccessStatus) As String
        Select Case value
            Case AccessStatus.noUserProvided
                Return "NO_USER"
            Case AccessStatus.mailConfirmation
                Return "MAIL_CONFIRM"
            Case AccessStatus.managerRequest
                Return "MANAGER_INFO"
            Case AccessStatus.waitingManagerApproval
                Return "WAIT_MANAGER_APPROVAL"
            Case AccessStatus.waitingUserApproval
                Return "WAIT_USER_APPROVAL"
            Case AccessStatus.accessDenied
                Return "DENIED"
            Case AccessStatus.accessApproved
                Return "APPROVED"
            Case AccessStatus.userLocked
                Return "USER_LOCKED"
            Case AccessStatus.deviceLocked
                Return "DEVICE_LOCKED"
            Case AccessStatus.error
                Return "ERROR"
            ' A value outside the ten members, such as CType(10, AccessStatus), yields an empty
            ' code.
            Case Else
                Return ""
        End Select
    End Function

End Class

''' <summary>
''' dateTime, salt and authToken carry no DataMember, so they are left out of the data contract and
''' only feed authData or the caller.
''' </summary>
<DataContract>
Public Class AccessRequest
    <DataMember()> Public name As String
    <DataMember()> Public surname As String
    <DataMember()> Public email As String
    <DataMember()> Public deviceId As String
    <DataMember()> Public model As String
    <DataMember()> Public brand As String
    Public dateTime As Date
    Public salt As Integer

    'Utilizzata per il riconoscimento del token RSA
    Public authToken As String

    Public Shared ReadOnly dataSperarator As String = "|SEP|"

    'Serve per la creazione della stringa da inviare all'utente
    Public ReadOnly Property authData() As String
        Get
            ' The date uses yyyyMMddHHmmss so the String() constructor can parse it back; with
            ' deviceId abc and salt 42 the string ends in |SEP|abc#DEVICE#|SEP|42#SALT#.
            Return dateTime.ToString("yyyyMMddHHmmss") & "#DATE#" & dataSperarator & deviceId & "#DEVICE#" & dataSperarator & salt & "#SALT#"
        End Get
    End Property

    Public Sub New()

    End Sub

    'Ricava i dati dalla stringa da confrontare
    Public Sub New(ByVal _authData As String())
        ' Takes the first element ending in #DATE#; appending empty text turns a missing piece
        ' into an empty string instead of Nothing.
        Dim DataString As String = (_authData.Where(Function(d) d.EndsWith("#DATE#")).FirstOrDefault & "").Replace("#DATE#", "")
        ' A missing or malformed date leaves dateTime at the default Date value, because
        ' TryParseExact does not throw.
        If DataString <> "" Then Date.TryParseExact(DataString, "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, dateTime)
        deviceId = _authData.Where(Function(d) d.EndsWith("#DEVICE#")).FirstOrDefault & ""
        deviceId = deviceId.Replace("#DEVICE#", "")
        ' The text is converted implicitly to Integer, so the array needs a piece with a numeric
        ' value before #SALT#; empty text does not convert.
        salt = (_authData.Where(Function(d) d.EndsWith("#SALT#")).FirstOrDefault & "").Replace("#SALT#", "")
    End Sub

    ''' <summary>
    ''' deviceId comes from the device; everything else, including dateTime, salt and authToken,
    ''' comes from the user record, so authData rebuilds that user's string.
    ''' </summary>
    Public Sub New(ByVal _user As MobileUser, ByVal _device As MobileDevice, ByVal _access As MobileRequest)
        name = _user.nome
        surname = _user.cognome
        email = _user.email
        deviceId = _device.id
        dateTime = _user.dataRichiesta
        salt = _user.salt
        authToken = _user.token
    End Sub
End Class

<DataContract>
Public Class ApprovalData
    <DataMember()> Public email As String
    Public userEmail As String
    Public deviceId As String
    Public dateTime As Date
    Public approved As Boolean
    Public Shared ReadOnly dataSperarator As String = "|SEP|"

    Default Public ReadOnly Property ApproveData(ByVal salt As Integer) As String
        Get
            ' This is the default indexer, so indexing an instance with a salt builds the string.
            ' The salt appears both before and after the date, and the approval flag is fixed at
            ' 1.
            Return salt & "#SALT#" & dataSperarator & dateTime.ToString("yyyyMMddHHmmss") & "#DATE#" & dataSperarator & salt & "#SALT#" & dataSperarator & deviceId & "#DEVICE#" & dataSperarator & "1#APPR#" & dataSperarator & userEmail & "#USER#"
        End Get
    End Property
    Public ReadOnly Property RejectData(salt As Integer) As String
        Get
            ' Same pieces in another order with flag 0, which the String() constructor reads as
            ' not approved.
            Return userEmail & "#USER#" & dataSperarator & "0#APPR#" & dataSperarator & dateTime.ToString("yyyyMMddHHmmss") & "#DATE#" & dataSperarator & deviceId & "#DEVICE#" & dataSperarator & salt & "#SALT#"
        End Get
    End Property

    Public Sub New()

    End Sub

    'Ricava i dati dalla stringa da confrontare
    Public Sub New(ByVal _authData As String())
        Dim DataString As String = (_authData.Where(Function(d) d.EndsWith("#DATE#")).FirstOrDefault & "").Replace("#DATE#", "")
        If DataString <> "" Then Date.TryParseExact(DataString, "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, dateTime)
        deviceId = _authData.Where(Function(d) d.EndsWith("#DEVICE#")).FirstOrDefault & ""
        deviceId = deviceId.Replace("#DEVICE#", "")
        ' True only for the exact text 1 before #APPR#; a missing piece or any other value gives
        ' False.
        approved = (_authData.Where(Function(d) d.EndsWith("#APPR#")).FirstOrDefault & "").Replace("#APPR#", "").Equals("1")
        userEmail = (_authData.Where(Function(d) d.EndsWith("#USER#")).FirstOrDefault & "").Replace("#USER#", "")
    End Sub

End Class
