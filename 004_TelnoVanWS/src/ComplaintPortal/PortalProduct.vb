' Data contract for a product offered in the complaint portal, plus a composed display text. It
' carries both attribute sets, so Json.NET and the data contract serializer use the same names.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports TelnoVan.Extensions

Namespace ComplaintPortal
<DataContract()>
Public Class PortalProduct
    <JsonProperty("key")>
    <DataMember(Name:="key")>
    Public Key As String
    <JsonProperty("description")>
    <DataMember(Name:="description")>
    Public Description As String
    <JsonProperty("clientReferenceCode")>
    <DataMember(Name:="clientReferenceCode")>
    Public ClientReferenceCode As String
    <JsonProperty("clientReferenceDesc")>
    <DataMember(Name:="clientReferenceDesc")>
    Public ClientReferenceDesc As String
    ''' <summary>
    ''' Output only: the setter (which the data contract serializer asks for) stores nothing, so an incoming desc is dropped.
    ''' </summary>
    <JsonProperty("desc")>
    <DataMember(Name:="desc")>
    Public Property FullDescription As String
        Set(value As String)
        End Set
        Get
            ' Example: key P1, description Bolt, reference code C9 and an empty reference
            ' description give "P1 - Bolt", a line break, then "C9". An empty reference code drops
            ' the whole second line, including any reference description.
            Return Key & " - " & Description & If(
                (ClientReferenceCode).IsEmpty(),
                String.Empty,
                Environment.NewLine & ClientReferenceCode & If(
                    (ClientReferenceDesc).IsEmpty(),
                    String.Empty,
                    " - " & ClientReferenceDesc
                )
            )
        End Get
    End Property
End Class
End Namespace
