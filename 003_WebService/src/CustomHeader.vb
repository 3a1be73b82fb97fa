Imports System.ServiceModel.Web

Partial Public Class WSUtility
    ''' <summary>
    ''' These are the header names read from requests and written to responses. Authorization is the
    ''' standard header, and the pw- names are custom.
    ''' </summary>
    Public Class CustomHeader
        Public Const Authorization As String = "Authorization"
        Public Const EmailHeader As String = "pw-email"
        Public Const DeviceHeader As String = "pw-device"
        Public Const UserHeader As String = "pw-user"
        Public Const ApplicationHeader As String = "pw-application"
        Public Const NumberOfRecordHeader As String = "pw-max-elements"
        Public Const TotalRecordHeader As String = "pw-total-elements"
        Public Const LastId As String = "pw-last-id"
    End Class

    ''' <summary>
    ''' Selects which Basic credential pair (appSettings WSAUTH_ and the member's name) CheckAuthentication
    ''' compares against. A member with no entry in AuthCred makes the check return False.
    ''' </summary>
    Public Enum AuthSchema
        Warehouse
        Mobile
        Verify
        Approve
        MktPlatform
        PrjApproval
    End Enum

    Public Enum OrderDirection
        ascending
        descending
    End Enum

End Class
