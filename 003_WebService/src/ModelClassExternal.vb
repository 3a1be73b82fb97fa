''' <summary>
''' Carries a contact address record: a numeric Code plus text fields for street, civic number,
''' city, province, postal code and nation, and for phone, email, fax, website and mobile contacts.
''' All of them are data contract members, and any string field that is never set stays Nothing.
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Structure AddressStruct

    <System.Runtime.Serialization.DataMember()>
    Public Property Code As Integer
    <System.Runtime.Serialization.DataMember()>
    Public Property Address As String
    <System.Runtime.Serialization.DataMember()>
    Public Property CivicNumber As String
    <System.Runtime.Serialization.DataMember()>
    Public Property City As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Province As String
    <System.Runtime.Serialization.DataMember()>
    Public Property ZipCode As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Nation As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Phone As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Email As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Fax As String
    <System.Runtime.Serialization.DataMember()>
    Public Property WebSite As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Mobile As String

End Structure
