' Declares the approval enumerations: the data type of a dashboard approval permission, with
' aliases sharing the main members' values, and a three-valued approval state.
Imports System.Web
Imports System.Web.Caching
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Http.Formatting
Imports System.Globalization.CultureInfo
Imports TelnoVan.SelnovanPortals
Imports TelnoVan.Logging
Imports TelnoVan.SelnovanBusiness
Imports System.Runtime.Caching

Imports PWKernel.FilterBuilder
Imports PWKernel

Namespace PrjApproval

#Region "Enumerazioni"

    Public Enum DashboardApprovalPermissionType
        <System.Runtime.Serialization.EnumMember()> [Boolean] = 1
        <System.Runtime.Serialization.EnumMember()> [SingleChoice] = 2
        <System.Runtime.Serialization.EnumMember()> [MultipleChoice] = 3
        <System.Runtime.Serialization.EnumMember()> [Text] = 4
        ''' <summary>
        ''' String, List and CodeList are aliases of Text, SingleChoice and MultipleChoice, so 4 may
        ''' print as either name, and only the four attributed members are marked for data-contract
        ''' serialization.
        ''' </summary>
        [String] = [Text]
        List = SingleChoice
        CodeList = MultipleChoice
    End Enum

    Public Enum [ApprovedState]
        ''' <summary>
        ''' Pending is -1, so an unset ApprovedState field defaults to NotApproved (0), not Pending.
        ''' </summary>
        <System.Runtime.Serialization.EnumMember()> [Pending] = -1
        <System.Runtime.Serialization.EnumMember()> [Approved] = 1
        <System.Runtime.Serialization.EnumMember()> [NotApproved] = 0
    End Enum

#End Region

End Namespace
