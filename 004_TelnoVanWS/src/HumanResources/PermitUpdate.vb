' Carries the editable fields of an existing permit as a data contract: justificative, start, end
' and a note. Unlike PermitCreate, start and end are full timestamps in the same pattern
' PermitInfo uses, and their setters use ParseExact, so Nothing or unmatched text throws during
' deserialization.
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace HumanResources
<DataContract()>
Public Class PermitUpdate

    <DataMember(name:="justificative")>
    Public Justificative As String

    <DataMember(name:="startDate")>
    Public Property StartDateString As String
        Get
            Return StartDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
        Set(value As String)
            StartDate = DateTime.ParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Set
    End Property
    Public StartDate As DateTime

    <DataMember(name:="endDate")>
    Public Property EndDateString As String
        Get
            Return EndDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
        Set(value As String)
            EndDate = DateTime.ParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Set
    End Property
    Public EndDate As DateTime

    <DataMember(name:="note")>
    Public Note As String

End Class
End Namespace
