' Holds a unit of measure with a DecimalRounding integer and a company code; as a Structure it is
' copied by value.
Namespace Access
    Public Structure UnitOfMeasure
        <Runtime.Serialization.DataMember()> Public Property Code As String
        <Runtime.Serialization.DataMember()> Public Property Description As String
        <Runtime.Serialization.DataMember()> Public Property DecimalRounding As Int32
        <Runtime.Serialization.DataMember()> Public Property CompanyCode As String
    End Structure
End Namespace
