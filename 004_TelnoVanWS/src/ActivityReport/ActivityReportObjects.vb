' Defines the request payloads for creating and updating an activity report, together with the
' signature each one carries. Both classes keep the report date in a DateTime field that is not
' serialized. A string property, sent under the name date, converts to and from that field. The
' update payload identifies the report by key and sends lists of time entries to delete and to
' add, instead of a whole timetable.
Imports System.Runtime.Serialization
Imports System.Collections.Generic

Namespace ActivityReport

    <DataContract()>
    Public Class CreateActivityReportObject
        ''' <summary>
        ''' Code should read and set this field, because only JSONdate moves its value on the wire.
        ''' </summary>
        Public [date] As DateTime
        <DataMember(Name:="date")>
        Public Property JSONdate() As String
            Get
                ' Format o is the round-trip ISO 8601 pattern, which keeps fractional seconds and
                ' the offset or Z marker.
                Return [date].ToString("o")
            End Get
            Set(value As String)
                With Me
                    ' Date.Parse follows the current culture and throws on Nothing or text it
                    ' cannot read, which makes the whole request fail to deserialize.
                    .date = Date.Parse(value)
                End With
            End Set
        End Property
        <DataMember()>
        Public customer As String
        <DataMember()>
        Public note As String
        <DataMember()>
        Public signature As Signature
        <DataMember()>
        Public timetable As List(Of ActivityTime)
        <DataMember()>
        Public materials As List(Of ActivityReportMaterial)
        <DataMember()>
        Public workOrder As String
        <DataMember()>
        Public additionalNotes As String
    End Class

    <DataContract()>
    Public Class UpdateActivityReportObject
        <DataMember()>
        Public key As Integer
        Public [date] As DateTime
        <DataMember(Name:="date")>
        Public Property JSONdate() As String
            Get
                Return [date].ToString("o")
            End Get
            Set(value As String)
                With Me
                    .date = Date.Parse(value)
                End With
            End Set
        End Property
        <DataMember()>
        Public customer As String
        <DataMember()>
        Public note As String
        <DataMember()>
        Public signature As Signature
        <DataMember()>
        Public deletedTimes As List(Of Integer)
        <DataMember()>
        Public addedTimes As List(Of ActivityTime)
        <DataMember()>
        Public materials As List(Of ActivityReportMaterial)
        <DataMember()>
        Public workOrder As String
        <DataMember()>
        Public additionalNotes As String
    End Class

    <DataContract()>
    Public Class Signature
        <DataMember(Name:="SVGString")>
        Public SVGString As String
        ''' <summary>
        ''' Explicit lowercase names fix the wire names, so these fields can be renamed without
        ''' changing the contract.
        ''' </summary>
        <DataMember(Name:="signatory")>
        Public Signatory As String
        <DataMember(Name:="rotations")>
        Public Rotations As String
    End Class
End Namespace
