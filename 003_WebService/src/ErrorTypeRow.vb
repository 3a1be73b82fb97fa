' Row-level error codes; NoError is zero, and NegativeWithdrawal is 5, as in ErrorTypeList.
Imports System.Runtime.Serialization

<DataContract()> _
Public Enum ErrorTypeRow
    <EnumMember()> NoError = 0
    <EnumMember()> GenericError = 1
    <EnumMember()> RowNotFound = 2
    <EnumMember()> DeleteWithdrawal = 3
    <EnumMember()> ProductNotFound = 4
    <EnumMember()> NegativeWithdrawal = 5
End Enum
