' Defines the data contracts the access service exchanges: login and company/group selection
' input, the user profile with its companies, groups, active access and barcode options, the
' password change and reset payloads, and the reply to an access request. AccessRequestStatus
' turns an AccessStatus value into a fixed text code once, in its constructor, and exposes only
' read-only fields. Apart from that class, the only logic is the Valid property of
' ChangePasswordData. The user profile nests AccessCompany, AccessGroup, UserAccess,
' BarcodeOptions, AvailableApp and App, so a filled User is a tree of these objects and their
' lists.
Imports System.Runtime.Serialization
Imports TelnoVan.Extensions

Namespace Access
    <DataContract()> _
    Public Class AccessRequestStatus
        ''' <summary>
        ''' Holds the text code from getStatusCode, not the enum, so clients receive strings such as
        ''' WAIT_MANAGER_APPROVAL; being ReadOnly, it can only be assigned in Sub New.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public ReadOnly status As String
        ''' <summary>
        ''' Copied unchanged from the constructor argument; no range check is made, so zero or
        ''' negative counts pass through as given.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public ReadOnly attemptsLeft As Integer
        <Runtime.Serialization.DataMember()> Public ReadOnly email As String

        ''' <summary>
        ''' Sets all three fields once, converting the status here, so AccessStatus.error gives
        ''' ERROR and a value outside the enum gives an empty string. For example, New
        ''' AccessRequestStatus(AccessStatus.userLocked, 0, mail) yields status USER_LOCKED and
        ''' attemptsLeft 0.
        ''' </summary>
        Sub New(_status As AccessStatus, _attempts As Integer, _email As String)
            status = getStatusCode(_status)
            attemptsLeft = _attempts
            email = _email
        End Sub

        ''' <summary>
        ''' The first ten members take the values 0 to 9 in order; the upper-case names are aliases
        ''' sharing those values, not new states, so either spelling lands in the same Select Case
        ''' branch.
        ''' </summary>
        Enum AccessStatus
            noUserProvided
            mailConfirmation
            managerRequest
            waitingManagerApproval
            waitingUserApproval
            accessDenied
            accessApproved
            userLocked
            deviceLocked
            [error]
            ''' <summary>
            ''' NO_REQUEST equals noUserProvided (0), so passing it produces NO_USER rather than a
            ''' code of its own.
            ''' </summary>
            NO_REQUEST = noUserProvided
            CONFIRMATION_AWAITED = mailConfirmation
            CONFIRMATION_MANAGER = managerRequest
            WAITING_APPROVAL_MANAGER = waitingManagerApproval
            DENIED_REQUEST = accessDenied
            APPROVED_REQUEST = accessApproved
            USER_LOCKED = userLocked
            DEVICE_LOCKED = deviceLocked
            ''' <summary>
            ''' Aliases waitingManagerApproval (3), exactly as WAITING_APPROVAL_MANAGER does, so a
            ''' company wait and a manager wait both become WAIT_MANAGER_APPROVAL and cannot be told
            ''' apart afterwards. waitingUserApproval and error have no alias.
            ''' </summary>
            WAITING_APPROVAL_COMPANY = waitingManagerApproval
        End Enum

        ''' <summary>
        ''' Maps each of the ten distinct values to a fixed code; because aliases share those
        ''' values, every named member is covered. Only an integer cast to AccessStatus outside 0 to
        ''' 9, such as CType(12, AccessStatus), falls through to the final return.
        ''' </summary>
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
            End Select
            ' Reached only for undefined values; callers then see an empty status instead of an
            ' exception.
            Return ""
        End Function
    End Class

    <DataContract()> _
    Public Class LoginCredentials
        ''' <summary>
        ''' With no Name given to DataMember, the wire names match the field names exactly, so
        ''' renaming a field changes the contract.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public username As String
        <Runtime.Serialization.DataMember()> Public password As String
        <Runtime.Serialization.DataMember()> Public application As String
    End Class

    <DataContract()> _
    Public Class AccessCredentials
        <Runtime.Serialization.DataMember()> Public company As String
        <Runtime.Serialization.DataMember()> Public group As String
    End Class

    <DataContract()> _
    Public Class User
        <Runtime.Serialization.DataMember()> Public code As String
        <Runtime.Serialization.DataMember()> Public username As String
        <Runtime.Serialization.DataMember()> Public name As String
        <Runtime.Serialization.DataMember()> Public surname As String
        <Runtime.Serialization.DataMember()> Public color As String

        <Runtime.Serialization.DataMember()> Public passwordExpired As Boolean
        <Runtime.Serialization.DataMember()> Public userLocked As Boolean
        <Runtime.Serialization.DataMember()> Public language As String

        <Runtime.Serialization.DataMember()> Public webServiceVersion As String
        ''' <summary>
        ''' Each company carries its own groups list, so the profile is a two-level tree of
        ''' companies and then groups.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public companies As List(Of AccessCompany)
        ''' <summary>
        ''' Kept apart from companies; it holds the token together with a single company, a single
        ''' group and the options for that pair.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public activeAccess As UserAccess

    End Class

    Public Class AccessCompany
        <Runtime.Serialization.DataMember()> Public code As String
        <Runtime.Serialization.DataMember()> Public description As String
        <Runtime.Serialization.DataMember()> Public color As String
        <Runtime.Serialization.DataMember()> Public groups As List(Of AccessGroup)
    End Class

    Public Class AccessGroup
        <Runtime.Serialization.DataMember()> Public code As String
        <Runtime.Serialization.DataMember()> Public description As String
        ''' <summary>
        ''' The brackets let the reserved word Default serve as a field name; the field is still
        ''' serialized as default.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public [default] As Boolean
    End Class

    <DataContract()> _
     Public Class UserAccess
        <Runtime.Serialization.DataMember()> Public token As String
        <Runtime.Serialization.DataMember()> Public company As String
        <Runtime.Serialization.DataMember()> Public companyDescription As String
        <Runtime.Serialization.DataMember()> Public companyColor As String
        <Runtime.Serialization.DataMember()> Public group As String
        <Runtime.Serialization.DataMember()> Public groupDescription As String
        ''' <summary>
        ''' The scanner option flags travel inside each UserAccess, so every access object carries
        ''' its own set of settings.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public barcodeScannerOpt As BarcodeOptions
        <Runtime.Serialization.DataMember()> Public availableApps As List(Of AvailableApp)
    End Class

    Public Class BarcodeOptions
        <Runtime.Serialization.DataMember()> Public enablePickingList As Boolean
        <Runtime.Serialization.DataMember()> Public enableLoadingList As Boolean
        <Runtime.Serialization.DataMember()> Public enablePickingJobList As Boolean
        <Runtime.Serialization.DataMember()> Public enableLoadingJobList As Boolean
        <Runtime.Serialization.DataMember()> Public enableExternalLogistic As Boolean
        <Runtime.Serialization.DataMember()> Public enableCheckList As Boolean
        <Runtime.Serialization.DataMember()> Public enableManualCorrection As Boolean
        <Runtime.Serialization.DataMember()> Public enableAssetManualCorrection As Boolean
        <Runtime.Serialization.DataMember()> Public enablePickJobManualCorrection As Boolean
        <Runtime.Serialization.DataMember()> Public enableLoadJobManualCorrection As Boolean
        <Runtime.Serialization.DataMember()> Public enableManualMovimentation As Boolean
        <Runtime.Serialization.DataMember()> Public enableInventory As Boolean
        <Runtime.Serialization.DataMember()> Public enableProductSearch As Boolean
        <Runtime.Serialization.DataMember()> Public enableCreationTag As Boolean
        <Runtime.Serialization.DataMember()> Public enableSaleSetUp As Boolean
        <Runtime.Serialization.DataMember()> Public enableProductionOrders As Boolean
        <Runtime.Serialization.DataMember()> Public enableThirdPartyOrders As Boolean
        <Runtime.Serialization.DataMember()> Public enableWarehouse As Boolean
        <Runtime.Serialization.DataMember()> Public enableLoadThirdParty As Boolean
        <Runtime.Serialization.DataMember()> Public enableLoadingPurchases As Boolean
        <Runtime.Serialization.DataMember()> Public mandatorySite As Boolean
        <Runtime.Serialization.DataMember()> Public enableWarehouseStockCorrection As Boolean
        <Runtime.Serialization.DataMember()> Public useWithdrawalPassword As Boolean
        <Runtime.Serialization.DataMember()> Public withdrawalPassword As String
        <Runtime.Serialization.DataMember()> Public additionalOptionList As List(Of AdditionalOption)
        <Runtime.Serialization.DataMember()> Public baseUnitOfMeasure As String
        <Runtime.Serialization.DataMember()> Public unitOfMeasure As List(Of UnitOfMeasure)
        <Runtime.Serialization.DataMember()> Public enableCommercialReturns As Boolean
        <Runtime.Serialization.DataMember()> Public enableShowRoom As Boolean
        <Runtime.Serialization.DataMember()> Public requireInventoryPhoto As Warehouse.RequireInventoryPhoto
        <Runtime.Serialization.DataMember()> Public inventoryNotResetSite As Boolean
        ''' <summary>
        ''' Int32 defaults to 0 when it is not set, and no limit is checked here.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public inventoryMaxProductLength As Int32
        <Runtime.Serialization.DataMember()> Public inventoryRequireUM As Boolean
    End Class

    <DataContract()> _
    Public Class AvailableApp
        <Runtime.Serialization.DataMember()> Public argument As String
        <Runtime.Serialization.DataMember()> Public color As String
        <Runtime.Serialization.DataMember()> Public applications As List(Of App)
    End Class

    <DataContract()> _
    Public Class App
        <Runtime.Serialization.DataMember()> Public code As String
        <Runtime.Serialization.DataMember()> Public title As String
        <Runtime.Serialization.DataMember()> Public routeName As String
        <Runtime.Serialization.DataMember()> Public icon As String
    End Class

    <DataContract()> _
    Public Class ChangePasswordData
        ''' <summary>
        ''' Explicit Name values give camelCase wire names while the fields stay PascalCase;
        ''' renaming a field leaves the contract intact, but changing a Name breaks clients.
        ''' </summary>
        <Runtime.Serialization.DataMember(Name:="username")> Public Username As String
        <Runtime.Serialization.DataMember(Name:="oldPassword")> Public OldPassword As String
        <Runtime.Serialization.DataMember(Name:="newPassword")> Public NewPassword As String
        <Runtime.Serialization.DataMember(Name:="token")> Public Token As String

        ''' <summary>
        ''' True only when both passwords pass IsNotEmpty; Username and Token are not checked here,
        ''' and an old and new password that are equal still count as valid.
        ''' </summary>
        ReadOnly Property Valid As Boolean
            Get
                Return OldPassword.IsNotEmpty() AndAlso NewPassword.IsNotEmpty()
            End Get
        End Property
    End Class

    <DataContract()> _
    Public Class ResetPasswordEmailData
        <Runtime.Serialization.DataMember(Name:="user")> Public User As String
        <Runtime.Serialization.DataMember(Name:="mail")> Public Mail As String
        ''' <summary>
        ''' Serialized under the key origin, so the payload key differs from the field name
        ''' OriginSuggestion.
        ''' </summary>
        <Runtime.Serialization.DataMember(Name:="origin")> Public OriginSuggestion As String
        <Runtime.Serialization.DataMember(Name:="userID")> Public UserID As String
    End Class

    <DataContract()> _
    Public Class ResetPasswordInfo
        <Runtime.Serialization.DataMember(Name:="user")> Public User As GenericCodeValue(Of String)
        ''' <summary>
        ''' Serialized under the key string, not mail, so a client must send and read the address
        ''' under that name.
        ''' </summary>
        <Runtime.Serialization.DataMember(Name:="string")> Public Mail As String
        <Runtime.Serialization.DataMember(Name:="origin")> Public Origin As String
    End Class

    <DataContract()> _
    Public Class ResetPasswordData
        <Runtime.Serialization.DataMember(Name:="token")> Public Token As String
        <Runtime.Serialization.DataMember(Name:="newPassword")> Public NewPassword As String
    End Class
End Namespace
