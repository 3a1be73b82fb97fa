' Values 0 to 2; BillOfSale is 0 here but 3 in CausalType.
Imports System.Runtime.Serialization

Public Enum Fatturazione
    <EnumMember()> BillOfSale = 0
    <EnumMember()> Invoice = 1
    <EnumMember()> FacilitatedTaxSystem = 2
End Enum
