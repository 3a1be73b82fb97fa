' Defines the data contracts the project approval service exchanges: a project to list, an
' approval request, its result, and the dashboard's module and permission lists. Some members
' cannot be carried directly by the DataContract serializers: a dictionary, a list of tuples and a
' kernel extra object. These are marked to be ignored and instead travel through string properties
' whose getters serialize the typed member and whose setters parse it back. The IsEmpty check in
' ExtraStr comes from the imported TelnoVan.Extensions.
Imports TelnoVan.Extensions

Namespace PrjApproval

    <Runtime.Serialization.DataContract>
    Public Structure Project

        <Runtime.Serialization.DataMember> Public Property Key As Integer
        <Runtime.Serialization.DataMember> Public Property State As String
        <Runtime.Serialization.DataMember> Public Property Number As String
        <Runtime.Serialization.DataMember> Public Property Subject As String
        <Runtime.Serialization.DataMember> Public Property Description As String
        <Runtime.Serialization.DataMember> Public Property IsApprovable As Boolean
        <Runtime.Serialization.DataMember> Public Property Category As PWKernel.FunzioniTicket.Categoria
        <Runtime.Serialization.DataMember> Public Property Approved As ApprovedState
        <Runtime.Serialization.DataMember> Public Property AssignedUser As String
        <Runtime.Serialization.DataMember> Public Property IsUserAllowed As Boolean
        <Runtime.Serialization.DataMember> Public Property LastApproval As String
        ''' <summary>
        ''' Not written by the DataContract serializers; it crosses the wire only as the JSON text
        ''' held in OtherValuesStr below.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember> Public Property OtherValues As Dictionary(Of String, String)

        ''' <summary>
        ''' JsonIgnore keeps this string out of Newtonsoft output, while the DataContract
        ''' serializers use it. A Nothing dictionary is written as the text null, and reading null
        ''' back sets OtherValues to Nothing; for example {"a":"1"} yields a one-entry dictionary.
        ''' </summary>
        <Runtime.Serialization.DataMember, Newtonsoft.Json.JsonIgnore> Public Property OtherValuesStr As String
            Get
                Return Newtonsoft.Json.JsonConvert.SerializeObject(OtherValues)
            End Get
            Set(value As String)
                OtherValues = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(value)
            End Set
        End Property

    End Structure

    <Runtime.Serialization.DataContract>
    Public Structure ApproveProject
        <Runtime.Serialization.DataMember> Public Property Key As Integer
        <Runtime.Serialization.DataMember> Public Property User As String
        <Runtime.Serialization.DataMember> Public Property Company As String
        <Runtime.Serialization.DataMember> Public Property Result As ApprovedState
        <Runtime.Serialization.DataMember> Public Property GuestCode As String
        <Runtime.Serialization.DataMember> Public Property AccessGroup As String

        <Runtime.Serialization.DataMember> Public Property ConnectedEntitiesString As String
            Get
                ' Each tuple becomes a two-element array, e.g. ("A","1") gives ["A","1"].
                ' An unset ConnectedEntities is written as an empty list.
                Dim entities As List(Of String()) = If(ConnectedEntities, New List(Of Tuple(Of String, String))).Select(Function(KVP) New String() {KVP.Item1, KVP.Item2}).ToList()
                Dim serializer As New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(List(Of String())))
                Dim stream As New IO.MemoryStream()
                serializer.WriteObject(stream, entities)
                ' WriteObject leaves the stream positioned at its end, so it is rewound before
                ' reading; without this ReadToEnd would return an empty string.
                stream.Position = 0
                Dim reader As New IO.StreamReader(stream)
                Return reader.ReadToEnd()
            End Get
            Set(value As String)
                Dim serializer As New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(List(Of String())))
                ' The text is handed over as UTF-16 bytes, which DataContractJsonSerializer
                ' detects on its own. Each inner array needs at least two items: a shorter one
                ' throws, and any items past the second are dropped. A Nothing value fails in
                ' GetBytes.
                Dim entities As List(Of String()) = CType(serializer.ReadObject(New IO.MemoryStream(Text.Encoding.Unicode.GetBytes(value))), List(Of String()))
                ' Any previous list is replaced, not merged with the parsed entries.
                ConnectedEntities = New List(Of Tuple(Of String, String))
                For Each entity As String() In entities
                    ConnectedEntities.Add(New Tuple(Of String, String)(entity(0), entity(1)))
                Next
            End Set
        End Property
        <Runtime.Serialization.IgnoreDataMember>
        Public Property ConnectedEntities As List(Of Tuple(Of String, String))
        ''' <summary>
        ''' A field rather than a property, so only ExtraStr carries it across the wire.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember> Public Extra As PWKernel.FunzioniTicket.LinkApprovalExtra
        <Runtime.Serialization.DataMember> Public Property ExtraStr As String
            Get
                ' Nothing is written as an empty string, and the setter maps empty text back to
                ' Nothing, so an absent extra survives a serialize and parse cycle.
                If Extra Is Nothing Then
                    Return ""
                Else
                    Return Extra.Serialize()
                End If
            End Get
            Set(value As String)
                If value.IsEmpty Then
                    Extra = Nothing
                Else
                    Extra = PWKernel.FunzioniTicket.LinkApprovalExtra.Parse(value)
                End If
            End Set
        End Property
    End Structure

    <Runtime.Serialization.DataContract>
    Public Structure ApproveResult

#Region "Properties"
        <Runtime.Serialization.DataMember> Public Property result As TelnoVan.TelnoVan.stResult
        <Runtime.Serialization.DataMember> Public Property BadgeCode As String
        ''' <summary>
        ''' The brackets let this member be named Error, which is a Visual Basic keyword.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property [Error] As String
#End Region

    End Structure


    <Runtime.Serialization.DataContract>
    Public Class DashboardApprovalInfo
#Region "Properties"

        ''' <summary>
        ''' DataContract deserialization does not run field initializers, so these lists can be
        ''' Nothing on a received instance whose payload lacks them; they start empty only when the
        ''' object is built with New.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Modules As New List(Of DashboardApprovalModule)
        <Runtime.Serialization.DataMember> Public Permissions As New List(Of DashboardApprovalPermission)

#End Region

    End Class
End Namespace
