' Lists the ways a tag can be read, serialized by data contract.
Imports System.Runtime.Serialization

Namespace Access
<DataContract>
Public Enum TagReadingType
    <EnumMember>
    Standard
    <EnumMember>
    NoTag
    <EnumMember>
    Dordavio
End Enum
End Namespace
