' Withdrawal error codes with NoError as zero; NegativeWithdrawal is 10 here but 5 in
' ErrorTypeList and ErrorTypeRow, so numeric codes differ between these enums.
Imports System.Runtime.Serialization

<DataContract()> _
Public Enum ErrorTypeWithdrawal
    <EnumMember()> NoError = 0
    <EnumMember()> GenericError = 1
    <EnumMember()> LotNumberNotRequired = 2
    <EnumMember()> LotNumberRequired = 3
    <EnumMember()> InvalidLotDate = 4
    <EnumMember()> InvalidLotDateExp = 5
    <EnumMember()> LotCreation = 6
    <EnumMember()> InvalidLot = 7
    <EnumMember()> OriginSiteError = 8
    <EnumMember()> DestinationSiteError = 9
    <EnumMember()> NegativeWithdrawal = 10
End Enum
