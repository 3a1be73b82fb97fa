' Defines the serializable shapes the web service exchanges: an expense-note header (notaSpesa),
' its detail lines (notaSpesaRow), a wrapper that carries both along with an outcome
' (notaSpesaSync), and a generic search reply holding code/value pairs. Every type is a
' DataContract structure, so the data contract serializer writes and reads only the members marked
' DataMember. Because they are value types, assignment copies them whole. A row refers back to its
' header through noteKey, and both header and rows carry a nullable pwKey next to their own key.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports PWKernel
Imports TelnoVan
Imports GestioneOrdiniProduzione

<System.Runtime.Serialization.DataContract()>
Public Structure notaSpesa

    ''' <summary>
    ''' Copies each property one by one. Any property added to notaSpesa must also be copied here,
    ''' or the new instance keeps that property's default value (zero, Nothing or null).
    ''' </summary>
    Public Sub New(other As notaSpesa)
        Me.key = other.key
        Me.number = other.number
        Me.date = other.date
        Me.description = other.description
        Me.paymentState = other.paymentState
        Me.total = other.total
        Me.approvedTotal = other.approvedTotal
        Me.paidTotal = other.paidTotal
        Me.user = other.user
        Me.pwKey = other.pwKey
    End Sub
    <System.Runtime.Serialization.DataMember()>
    Public Property key As Integer

    <System.Runtime.Serialization.DataMember()>
    Public Property number As String

    <System.Runtime.Serialization.DataMember()>
    Public Property [date] As Integer

    <System.Runtime.Serialization.DataMember()>
    Public Property description As String

    <System.Runtime.Serialization.DataMember()>
    Public Property paymentState As FunzioniNoteSpesa.StatoPagamento

    <System.Runtime.Serialization.DataMember()>
    Public Property total As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property approvedTotal As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property paidTotal As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property user As String

    ''' <summary>
    ''' Nullable, so a header can have no value here; it then serializes as nil rather than zero.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property pwKey As Integer?

End Structure

<System.Runtime.Serialization.DataContract()>
Public Structure notaSpesaRow

    ''' <summary>
    ''' Uses the same member-by-member copy as the header's constructor, so keep it in step with the
    ''' property list below.
    ''' </summary>
    Public Sub New(other As notaSpesaRow)
        Me.key = other.key
        Me.noteKey = other.noteKey
        Me.type = other.type
        Me.date = other.date
        Me.description = other.description
        Me.expenceType = other.expenceType
        Me.location = other.location
        Me.quantity = other.quantity
        Me.unitPrice = other.unitPrice
        Me.currency = other.currency
        Me.exchangeRate = other.exchangeRate
        Me.value = other.value
        Me.pwKey = other.pwKey
    End Sub

    <System.Runtime.Serialization.DataMember()>
    Public Property key As Integer

    <System.Runtime.Serialization.DataMember()>
    Public Property noteKey As Integer

    <System.Runtime.Serialization.DataMember()>
    Public Property type As tipoRigaNota

    <System.Runtime.Serialization.DataMember()>
    Public Property [date] As Integer

    <System.Runtime.Serialization.DataMember()>
    Public Property description As String

    <System.Runtime.Serialization.DataMember()>
    Public Property expenceType As String

    <System.Runtime.Serialization.DataMember()>
    Public Property location As String

    <System.Runtime.Serialization.DataMember()>
    Public Property quantity As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property unitPrice As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property currency As String

    <System.Runtime.Serialization.DataMember()>
    Public Property exchangeRate As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property value As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property pwKey As Integer?

End Structure

<System.Runtime.Serialization.DataContract()>
Public Structure notaSpesaSync

    <System.Runtime.Serialization.DataMember()>
    Public Property header As notaSpesa

    ''' <summary>
    ''' A reference-type list: a default notaSpesaSync leaves it Nothing, and copying the structure
    ''' shares the same list instead of duplicating the rows.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property rows As List(Of notaSpesaRow)

    ''' <summary>
    ''' Nullable, which gives three states: Nothing when no outcome has been set, and True or False
    ''' once one has; error is a separate text field.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property result As Boolean?

    <System.Runtime.Serialization.DataMember()>
    Public Property [error] As String

End Structure

<System.Runtime.Serialization.DataContract()>
Public Structure searchResult
    <System.Runtime.Serialization.DataMember()>
    Public Property [success] As Boolean

    <System.Runtime.Serialization.DataMember()>
    Public Property strResult As String

    <System.Runtime.Serialization.DataMember()>
    Public Property strError As String

    ''' <summary>
    ''' Stays Nothing unless filled; each entry pairs a code with its value.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property resultList As List(Of searchCodeValue)

End Structure

<System.Runtime.Serialization.DataContract()>
Public Structure searchCodeValue
    <System.Runtime.Serialization.DataMember()>
    Public Property code As String
    <System.Runtime.Serialization.DataMember()>
    Public Property value As String

End Structure
