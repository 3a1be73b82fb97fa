' Serializes four GenericCodeValue(Of String) fields: customer, operator, projectType and
' projectArgument, each pairing a code with display text.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class ActivityReportConfiguration
    <DataMember()> Public customer As GenericCodeValue(Of String)
    <DataMember()> Public [operator] As GenericCodeValue(Of String)
    <DataMember()> Public projectType As GenericCodeValue(Of String)
    <DataMember()> Public projectArgument As GenericCodeValue(Of String)
End Class
