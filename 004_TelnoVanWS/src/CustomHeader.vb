''' <summary>
''' Keeps HTTP header names in one place so that every use shares the same spelling. It holds the
''' two standard headers, Authorization and Accept-Language, plus custom headers prefixed "pw-",
''' including a second device header variant, pw-device-v2.
''' </summary>
Public Module CustomHeader
    Public Const Authorization As String = "Authorization"
    Public Const AcceptLanguage As String = "Accept-Language"
    Public Const EmailHeader As String = "pw-email"
    Public Const DeviceHeader As String = "pw-device"
    Public Const DeviceHeaderV2 As String = "pw-device-v2"
    Public Const UserHeader As String = "pw-user"
    Public Const ApplicationHeader As String = "pw-application"
    Public Const NumberOfRecordHeader As String = "pw-max-elements"
    Public Const TotalRecordHeader As String = "pw-total-elements"
    Public Const LastId As String = "pw-last-id"
    Public Const CompanyHeader As String = "pw-company"
End Module
