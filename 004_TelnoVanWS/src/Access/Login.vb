' Carries the result of a user login: session identifier, user and employee data, language,
' current company, the companies available to the user with their settings, and a locked flag.
Imports System.Runtime.Serialization

Namespace Access
<DataContract>
Public Structure Login

#Region "Proprieta'"
    <DataMember> Public Property IDLogin As String
    <DataMember> Public Property UserCode As String
    <DataMember> Public Property UserName As String
    <DataMember> Public Property UserDescription As String
    <DataMember> Public Property EmployeeCode As String
    <DataMember> Public Property Language As String
    <DataMember> Public Property Company As String
    <DataMember> Public Property CompanyList As List(Of CompanyDescription)
    <DataMember> Public Property WebServiceVersion As String
    <DataMember> Public Property UserLocked As Boolean
#End Region

End Structure
End Namespace
