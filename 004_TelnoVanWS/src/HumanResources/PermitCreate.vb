' Receives a new permit request as a data contract: employee and justificative codes, a day range,
' an optional time-of-day window and a note. Dates travel as year-month-day strings and times as
' hours:minutes strings, and each string property converts to and from the typed field declared
' after it.
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace HumanResources
<DataContract()>
Public Class PermitCreate

    <DataMember(name:="employee")>
    Public Employee As String

    <DataMember(name:="justificative")>
    Public Justificative As String

    <DataMember(name:="startDate")>
    Public Property StartDateString As String
        Get
            ' Only the date part is written, so any time held in StartDate or EndDate is dropped
            ' on output.
            Return StartDate.Date.ToString("yyyy'-'MM'-'dd")
        End Get
        Set(value As String)
            ' ParseExact throws on Nothing or on text outside the pattern, so a bad start or end
            ' date fails deserialization, unlike the time fields below.
            StartDate = DateTime.ParseExact(value, "yyyy'-'MM'-'dd", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Set
    End Property
    Public StartDate As DateTime

    <DataMember(name:="endDate")>
    Public Property EndDateString As String
        Get
            Return EndDate.Date.ToString("yyyy'-'MM'-'dd")
        End Get
        Set(value As String)
            EndDate = DateTime.ParseExact(value, "yyyy'-'MM'-'dd", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Set
    End Property
    Public EndDate As DateTime

    <DataMember(name:="startTime")>
    Public Property StartTimeString As String
        Get
            ' hh writes only the hours component, so a span of 25 hours would be written as
            ' "01:00"; a Nothing StartTime gives a Nothing string.
            Return If(StartTime.HasValue, StartTime.Value.ToString("hh\:mm"), Nothing)
        End Get
        Set(value As String)
            Dim tmp As TimeSpan = Nothing
            ' Text that is Nothing or does not match leaves StartTime as Nothing rather than
            ' raising, so the time window is optional.
            If TimeSpan.TryParseExact(value, "hh\:mm", Nothing, TimeSpanStyles.None, tmp) Then
                StartTime = tmp
            Else
                StartTime = Nothing
            End If
        End Set
    End Property
    Public StartTime As Nullable(Of TimeSpan)

    <DataMember(name:="endTime")>
    Public Property EndTimeString As String
        Get
            Return If(EndTime.HasValue, EndTime.Value.ToString("hh\:mm"), Nothing)
        End Get
        Set(value As String)
            Dim tmp As TimeSpan = Nothing
            If TimeSpan.TryParseExact(value, "hh\:mm", Nothing, TimeSpanStyles.None, tmp) Then
                EndTime = tmp
            Else
                EndTime = Nothing
            End If
        End Set
    End Property
    Public EndTime As Nullable(Of TimeSpan)

    <DataMember(name:="note")>
    Public Note As String

End Class
End Namespace
