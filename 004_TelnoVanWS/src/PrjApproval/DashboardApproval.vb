Imports System.Runtime.Serialization

Namespace PrjApproval
    ''' <summary>A dashboard module the company has, and whether the user has it by default.</summary>
    <DataContract> Public Class DashboardApprovalModule
        <DataMember> Public Code As String
        <DataMember> Public Description As String
        <DataMember> Public EnabledByDefault As Boolean
    End Class

    ''' <summary>A dashboard permission; Extra holds the JSON list of choices (v, d) where the type has them.</summary>
    <DataContract> Public Class DashboardApprovalPermission
        <DataMember> Public Code As String
        <DataMember> Public Description As String
        <DataMember> Public Type As DashboardApprovalPermissionType
        <DataMember> Public Extra As String
    End Class
End Namespace
