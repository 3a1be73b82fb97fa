' Describes a unit of measure with its code, description, decimal rounding and owning company
' code, each marked as a data member.
Imports System.Runtime.Serialization

Public Structure UnitOfMeasure
    ' Codice Unità Misura
    <DataMember()>
    Public Property Code As String

    ' Descrizione
    <DataMember()>
    Public Property Description As String


    ' Arrotondamento decimali
    <DataMember()>
    Public Property DecimalRounding As Decimal

    ' Proprietario
    <DataMember()>
    Public Property CompanyCode As String

End Structure
