' Values are out of numeric order; an unset zero reads NotApproved, not Pending.
Imports System.Runtime.Serialization

Public Enum ApprovedState
    <EnumMember()> Pending = -1
    <EnumMember()> Approved = 1
    <EnumMember()> NotApproved = 0
End Enum
