Imports PWKernel
Imports System.Runtime.Serialization

Namespace eCommerce

    <DataContract()>
    Public Structure OperationResult
        <DataMember()>
        Public Result As Boolean
        ''' <summary>
        ''' A new OperationResult holds Nothing here until a list is assigned.
        ''' </summary>
        <DataMember()>
        Public ErrorList As List(Of String)
    End Structure

    Public Enum OrderOrigin
        <EnumMember> Store = 3
        <EnumMember> MKP = 4
        <EnumMember> BackOffice = 5
    End Enum

    ''' <summary>
    ''' The codes skip 3 to 5, so a new member needs an unused number.
    ''' </summary>
    Public Enum OrderType
        <EnumMember> Shop = 0
        <EnumMember> MKP = 1
        <EnumMember> ManoMano = 2
        <EnumMember> Decathlon = 6
        <EnumMember> LeroyMerlin = 7
        <EnumMember> Ebay = 8
        <EnumMember> All = 99
    End Enum

    Public Enum OrdCausalType
        <EnumMember> Normal = 0
        <EnumMember> Substitution = 1
    End Enum

    Public Enum UtilizzaRae
        ''' <summary>
        ''' An unassigned value defaults to 0, NotUse, not to NotSet.
        ''' </summary>
        <EnumMember> NotSet = -1
        <EnumMember> NotUse = 0
        <EnumMember> Use = 1
    End Enum

    Public Enum TipoPagamento
        ''' <summary>
        ''' This is bracketed because Nothing is a keyword, and 0 is the default for unassigned
        ''' values.
        ''' </summary>
        <EnumMember> [Nothing] = 0
        <EnumMember> Mastercard = 1
        <EnumMember> Visa = 2
        <EnumMember> PayPal = 3
        <EnumMember> MyBank = 4
        <EnumMember> MKP = 5
        <EnumMember> Findomestic = 6
        <EnumMember> BankTransfer = 7      'Bonifico
        <EnumMember> Internal = 8
        <EnumMember> Klarna = 9
        <EnumMember> DirectCredictCard = 10
    End Enum

    Public Enum ShippingProgress
        <EnumMember> [New] = 0
        <EnumMember> SetUpped = 1
        <EnumMember> Shipped = 2
        <EnumMember> Invoiced = 3
    End Enum

End Namespace
