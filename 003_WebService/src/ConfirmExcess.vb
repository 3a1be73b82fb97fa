' Eight serialized members numbered 0 to 7 with no gaps; an unset value reads QtaRemaining, the
' zero member.
Imports System.Runtime.Serialization

Public Enum ConfirmExcess
    <EnumMember()> QtaRemaining = 0
    <EnumMember()> QtaRead = 1
    <EnumMember()> MinQtaRemainingRead = 2
    <EnumMember()> MinQtaRemainingReadStock = 3
    <EnumMember()> MinQtaReadStock = 4
    <EnumMember()> MinQtaRemainingStock = 5
    <EnumMember()> QtaStock = 6
    <EnumMember()> QtaReadStockControl = 7
End Enum
