' Values start at 2; zero and one match no member.
Imports System.Runtime.Serialization

<DataContract()> _
Public Enum ElementType
    <EnumMember()> Association = 2
    <EnumMember()> Carrier = 3
    <EnumMember()> Client = 4
End Enum
