' List-level error codes; zero is NoError, so an unset value reports no failure.
Imports System.Runtime.Serialization

<DataContract()> _
Public Enum ErrorTypeList
    <EnumMember()> NoError = 0
    <EnumMember()> CreateList = 1
    <EnumMember()> GenericError = 2
    <EnumMember()> NoDefaultWarehouse = 3
    <EnumMember()> NotValidWarehouse = 4
    <EnumMember()> NegativeWithdrawal = 5
End Enum
