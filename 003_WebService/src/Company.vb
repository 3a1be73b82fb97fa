' Values start at 1; a default zero matches no member.
Imports System.Runtime.Serialization

<DataContract()> _
Public Enum Company
    <EnumMember()> Italy = 1
    <EnumMember()> France = 2
End Enum
