' Describes one detail line of a note as a serializable structure. It holds a type, an integer
' date, text fields, an amount built from quantity, unit price, currency and exchange rate, and an
' optional pwKey. All thirteen properties are DataMembers.
Namespace SelnovanMobile

    <System.Runtime.Serialization.DataContract()>
    Public Structure notaSpesaRow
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
        ''' <summary>
        ''' Value is stored exactly as it is given. Nothing in this structure computes it from
        ''' quantity, unitPrice or exchangeRate, so a caller must keep these consistent.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()>
        Public Property value As Decimal
        <System.Runtime.Serialization.DataMember()>
        Public Property pwKey As Integer?


        ''' <summary>
        ''' Copies all thirteen properties, including the nullable pwKey, so the copy keeps any
        ''' difference between Nothing and a set value.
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

    End Structure


End Namespace
