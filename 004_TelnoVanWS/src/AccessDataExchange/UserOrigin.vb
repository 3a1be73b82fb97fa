' Origin of a user; NotSetted has no EnumMember, so it is excluded from the serialized contract.
Imports System.Runtime.Serialization

Namespace AccessDataExchange
<DataContract>
Public Enum UserOrigin
    NotSetted = -1
    <EnumMember>
    HR
    <EnumMember>
    Ospiti
End Enum
End Namespace
