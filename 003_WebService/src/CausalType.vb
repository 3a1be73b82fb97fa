' Serialized enum whose zero member is Nothing, so an unset value means no type.
Imports System.Runtime.Serialization

<DataContract()> _
Public Enum CausalType
    <EnumMember()> [Nothing] = 0
    <EnumMember()> Invoice = 1
    <EnumMember()> CreditNote = 2
    <EnumMember()> BillOfSale = 3
    <EnumMember()> PassiveBillOfSale = 4
    <EnumMember()> Expense = 5
End Enum
