' Pairs a typed code with string text, serialized under the lowercase names code and value; the
' constructor sets both.
Imports System.Runtime.Serialization

<DataContract()> _
<DebuggerDisplay("`{Code}`: `{Value}`")> _
Public Structure GenericCodeValue(Of T)

    <DataMember(name:="code")> Public Property Code As T
    <DataMember(name:="value")> Public Property Value As String

    Public Sub New(ByVal C As T, ByVal V As String)
        Code = C
        Value = V
    End Sub

End Structure
