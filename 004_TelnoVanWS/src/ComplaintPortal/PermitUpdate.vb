' A data contract for a permit update, with a justification, a note and start and end dates. The
' dates are held as DateTime fields but are serialized only as strings in one fixed pattern,
' through wrapper properties.
Imports System.Runtime.Serialization
Imports System.Globalization
Namespace ComplaintPortal
<DataContract>
Public Class PermitUpdate


    <DataMember(Name:="justificative")>
    Public Justificative As String

    ''' <summary>
    ''' These two fields have no DataMember, so they are not serialized directly; the string
    ''' properties below read and write them.
    ''' </summary>
    Public StartDate As DateTime
    Public EndDate As DateTime

    <DataMember(Name:="startDate")>
    Public Property StartDateString As String
        Set(value As String)
            ' ParseExact throws when the text does not match the pattern, so a malformed startDate
            ' makes deserialization fail.
            StartDate = DateTime.ParseExact(value, _
                                    "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", _
                                    CultureInfo.InvariantCulture, _
                                    DateTimeStyles.RoundtripKind)
        End Set
        Get
            ' Formats with the same pattern the setter parses, so the written value can be read
            ' back.
            Return StartDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
    End Property


    <DataMember(Name:="endDate")>
    Public Property EndDateString As String
        Set(value As String)
            ' Parsed like StartDate; nothing checks that EndDate falls after StartDate.
            EndDate = DateTime.ParseExact(value, _
                                    "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", _
                                    CultureInfo.InvariantCulture, _
                                    DateTimeStyles.RoundtripKind)
        End Set
        Get
            Return EndDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
    End Property


    <DataMember(Name:="note")>
    Public Note As String

End Class
End Namespace
