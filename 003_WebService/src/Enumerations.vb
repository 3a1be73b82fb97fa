Imports System.Runtime.Serialization

''' <summary>
''' Values follow declaration order, so inserting a member renumbers every member after it.
''' </summary>
<DataContract>
Public Enum ListType
    <EnumMember> WarehouseWithdrawal
    <EnumMember> WarehouseLoad
    <EnumMember> LoadPurchase
    <EnumMember> Loadcontractor
    <EnumMember> Logistic
    <EnumMember> AllVenWithdrawal
    <EnumMember> ProdOrdWithdrawal
    <EnumMember> ThrPartyWithdrawal
    <EnumMember> DDTTraWithdrawal
    <EnumMember> PurchaseRecive
    <EnumMember> ThirdPartyRecive   'Conto di lavoro/terzista
End Enum

''' <summary>
''' Numbering starts at 1, so an unset field (0) matches no member.
''' </summary>
<DataContract>
Public Enum PersonType
    <EnumMember> LegalPerson = 1
    <EnumMember> FisicalPerson = 2
    <EnumMember> PrivatePerson = 3
    Company = LegalPerson
    Individual = FisicalPerson
    TaxCode = PrivatePerson
End Enum
''' <summary>
''' Starts at 1, so the default 0 is not a valid row type.
''' </summary>
<DataContract>
Public Enum RowType
    <EnumMember> Classic = 1
    <EnumMember> FreeRow = 2
End Enum
