Imports System.Runtime.Serialization

''' <summary>
''' NotSet is -1, so "not chosen yet" stays distinct from NotUse, which is 0.
''' </summary>
Public Enum UtilizzaRae
    <EnumMember()> NotSet = -1
    <EnumMember()> NotUse = 0
    <EnumMember()> Use = 1
End Enum
<DataContract>
Public Enum ListState
    <EnumMember> Open
    <EnumMember> InProgress
    <EnumMember> Closed
End Enum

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
End Enum

<DataContract>
Public Enum TagReadingType
    <EnumMember> Standard
    <EnumMember> NoTag
    <EnumMember> Dordavio
End Enum
''' <summary>
''' Starts at 1, so the default 0 is not a valid row type.
''' </summary>
<DataContract>
Public Enum RowType
    <EnumMember> Classic = 1
    <EnumMember> FreeRow = 2
End Enum
Public Enum tipoRigaNota
    <EnumMember> Km
    <EnumMember> Spesa
End Enum
<DataContract>
Public Enum UserOrigin
    <EnumMember> HR
    <EnumMember> Ospiti
    ''' <summary>
    ''' NotSetted has no EnumMember, so the DataContract serializer rejects a field holding it.
    ''' </summary>
    NotSetted = -1
End Enum
Public Enum OperationType
    <EnumMember> No_Operation
    <EnumMember> Load
    <EnumMember> Withdrawal
End Enum
Public Enum SearchOperationType
    <EnumMember> No_Operation
    <EnumMember> SearchJobCode
    <EnumMember> SearchEmployeeCode
    <EnumMember> SiteWarehouseStock
    <EnumMember> ProductionOrderNumber
    <EnumMember> Supplier
    <EnumMember> Customer
End Enum
''' <summary>
''' Other is 0, so a reading whose unit was never set reads as Other.
''' </summary>
Public Enum TorqueUM
    Other = 0
    Nm = 1
    Ftlb = 2
    Inlb = 3
    Kpm = 4
    Kgfm = 5
    Kgm = 6
End Enum
''' <summary>
''' Low is 0, so an unset status reads as Low, not Ok.
''' </summary>
Public Enum TorqueStatus
    Low = 0
    Ok = 1
    High = 2
End Enum
''' <summary>
''' NOk is 0, so an unset tightening result counts as failed.
''' </summary>
Public Enum TighteningStatus
    NOk = 0
    Ok = 1
End Enum
Public Enum PowerStatus
    NOk = 0
    Ok = 1
End Enum
Public Enum OrdCausalType
    <EnumMember()> Normal
    <EnumMember()> Substitution
End Enum
Public Enum RequireInventoryPhoto
    <EnumMember()> No
    <EnumMember()> Always
    <EnumMember()> OnManualInput
End Enum
Public Enum SiteUse
    <EnumMember()> Include
    <EnumMember()> Exclude
End Enum
Public Enum OrderType
    <EnumMember()> Shop
    <EnumMember()> MKP
    <EnumMember()> ManoMano
    ''' <summary>
    ''' All is 99, outside 0 to 2, so it never equals a single order type.
    ''' </summary>
    <EnumMember()> All = 99
End Enum
''' <summary>
''' Values start at 3 and are explicit, so the default 0 names no origin.
''' </summary>
Public Enum OrderOrigin
    <EnumMember()> Store = 3
    <EnumMember()> MKP = 4
    <EnumMember()> BackOffice = 5
End Enum
Public Enum TipoPagamento
    ''' <summary>
    ''' Brackets are needed because Nothing is a keyword; as 0 it is also the default.
    ''' </summary>
    <EnumMember()> [Nothing]
    <EnumMember()> Mastercard
    <EnumMember()> Visa
    <EnumMember()> PayPal
    <EnumMember()> MyBank
    <EnumMember()> MKP
    <EnumMember()> Findomestic
    <EnumMember()> BankTransfer
    <EnumMember()> Internal
    <EnumMember()> Klarna
End Enum

Public Enum ShippingProgress
    ''' <summary>
    ''' Brackets are needed because New is a keyword.
    ''' </summary>
    <EnumMember()> [New]
    <EnumMember()> SetUpped
    <EnumMember()> Shipped
    <EnumMember()> Invoiced
End Enum
