' Serializable data contract holding an entity's code, business name and type as three plain
' strings.
Imports PWKernel
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.ServiceModel

<Runtime.Serialization.DataContract()>
Public Structure Entity
    <Runtime.Serialization.DataMember()>
    Public Property Code As String
    <Runtime.Serialization.DataMember()>
    Public Property BusinessName As String
    ''' <summary>
    ''' Type is free text, so no set of allowed values is enforced here.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Type As String
End Structure
