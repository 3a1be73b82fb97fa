' Carries the header of a note between service and client as a data-contract structure: key,
' number, integer date, description, payment state, three decimal totals, the user, and an
' optional pwKey. Every property is a DataMember, so all of them serialize.
Imports PWKernel

Namespace SelnovanMobile

    <System.Runtime.Serialization.DataContract()>
    Public Structure notaSpesa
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
        ''' Nullable, so Nothing means no pwKey has been assigned, which is different from zero.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()>
        Public Property pwKey As Integer?

        ''' <summary>
        ''' Copies each of the ten properties from another instance. Strings end up shared, not
        ''' duplicated, which is harmless because .NET strings are immutable.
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

    End Structure


End Namespace
