' Include or exclude choice; both members are marked for data-contract serialization.
Imports System.Runtime.Serialization

Public Enum SiteUse
    <EnumMember()>
    Include
    <EnumMember()>
    Exclude
End Enum
