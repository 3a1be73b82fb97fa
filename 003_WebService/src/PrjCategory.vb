Imports System.Runtime.Serialization

''' <summary>
''' Other is 0, so an unset or uninitialized category reads as unclassified.
''' </summary>
Public Enum PrjCategory
    ''' <summary>
    ''' Approvazione DDT sotto il custode
    ''' </summary>
    <EnumMember()>
    Approval = 1
    ''' <summary>
    ''' Abilitazione accesso a modulo/completamente
    ''' </summary>
    <EnumMember()>
    AccessApproval = 10
    ''' <summary>
    ''' Non Classificata
    ''' </summary>
    <EnumMember()>
    Other = 0
End Enum
