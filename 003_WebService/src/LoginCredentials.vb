' Two data contracts: LoginCredentials carries username and password, and AccessCredentials
' carries company and group.
Imports System.Runtime.Serialization

<DataContract>
Public Class LoginCredentials
    <DataMember()> Public username As String
    <DataMember()> Public password As String
End Class

<DataContract>
Public Class AccessCredentials
    <DataMember()> Public company As String
    <DataMember()> Public group As String
End Class
