' Data contract for one complaint comment, whose creation time travels as text through
' CreatedAtValue while the DateTime field itself is never serialized.
Imports System.Runtime.Serialization

Namespace ComplaintPortal
<DataContract>
Public Class ComplaintComment
    <DataMember(Name:="key")>
    Public Key As Integer
    <DataMember(Name:="createdBy")>
    Public CreatedBy As GenericCodeValue(Of String)
    Public CreatedAt As DateTime
    <DataMember(Name:="createdAt")>
    Property CreatedAtValue As String
        Get
            Return CreatedAt.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
        Set(value As String)
            ' Unlike the other date setters here, ParseExact throws on text that does not match
            ' the pattern, so a malformed createdAt fails deserialization.
            Me.CreatedAt = DateTime.ParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
        End Set
    End Property
    <DataMember(Name:="content")>
    Public Content As String
End Class
End Namespace
