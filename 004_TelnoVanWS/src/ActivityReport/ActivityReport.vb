Imports System.Runtime.Serialization
Imports PWKernel
Imports TelnoVan.Extensions

Namespace ActivityReport
<DataContract>
Public Class ActivityReport
    <DataMember> Public key As Integer
    Public [date] As Date
    <DataMember(Name:="signedAt")> Public Property JSONsignedAt As String
        Get
            ' The "o" format sends an ISO 8601 round-trip string; an unsigned report sends
            ' null.
            Return If(signedAt Is Nothing, Nothing, signedAt.Value.ToString("o"))
        End Get
        Set(value As String)
            ' Only non-empty text changes signedAt; empty input leaves the earlier value as it
            ' was.
            If value.IsNotEmpty Then
                Dim parsedAt As Date = signedAt.GetValueOrDefault()
                Date.TryParse(value, parsedAt)
                signedAt = parsedAt
            End If
        End Set
    End Property
    <DataMember> Public customer As GenericCodeValue(Of String)
    <DataMember> Public [operator] As GenericCodeValue(Of String)
    <DataMember> Public employeeUser As Utente
    <DataMember> Public type As FunzioniRapportini.TipoRapportino
    <DataMember> Public urgent As Boolean
    <DataMember> Public warranty As Boolean
    <DataMember(Name:="date")> Public Property JSONdate As String
        Get
            ' Always sent in the "o" round-trip format, since the date is not nullable.
            Return [date].ToString("o")
        End Get
        Set(value As String)
            ' Date.Parse throws on null or unparsable text, so a bad date rejects the whole
            ' message.
            [date] = Date.Parse(value)
        End Set
    End Property
    Public startTime, endTime As DartTimeOfDay
    <DataMember(Name:="startTime")> Public Property JSONstartTime As String
        Get
            Return startTime.StringValue
        End Get
        Set(value As String)
            startTime.StringValue = value
        End Set
    End Property
    <DataMember(Name:="endTime")> Public Property JSONendTime As String
        Get
            Return endTime.StringValue
        End Get
        Set(value As String)
            endTime.StringValue = value
        End Set
    End Property
    Public duration1 As TimeSpan
    ''' <summary>
    ''' Durations travel as whole microseconds, so 1.5 h (5,400,000 ms) is sent as
    ''' 5,400,000,000. A negative duration cannot be sent because the conversion to ULong
    ''' throws.
    ''' </summary>
    <DataMember(Name:="duration1")> Public Property JSONduration1 As ULong
        Get
            Return duration1.TotalMilliseconds * 1000.0
        End Get
        Set(value As ULong)
            ' Dividing by 1000 turns the incoming microseconds back into milliseconds, so
            ' 2,500 becomes 2.5 ms.
            duration1 = TimeSpan.FromMilliseconds(value / 1000.0)
        End Set
    End Property
    Public startTime2, endTime2 As Nullable(Of DartTimeOfDay)
    <DataMember(Name:="startTime2")> Public Property JSONstartTime2 As String
        Get
            Return If(startTime2.HasValue, startTime2.Value.StringValue, Nothing)
        End Get
        Set(value As String)
            ' A JSON null clears the second start time instead of building an empty
            ' DartTimeOfDay.
            If value Is Nothing Then
                startTime2 = Nothing
            Else
                startTime2 = New DartTimeOfDay(value)
            End If
        End Set
    End Property
    <DataMember(Name:="endTime2")> Public Property JSONendTime2 As String
        Get
            Return If(endTime2.HasValue, endTime2.Value.StringValue, Nothing)
        End Get
        Set(value As String)
            ' A JSON null clears the second end time, the same way as startTime2.
            If value Is Nothing Then
                endTime2 = Nothing
            Else
                endTime2 = New DartTimeOfDay(value)
            End If
        End Set
    End Property
    Public duration2 As TimeSpan?
    <DataMember(Name:="duration2")> Public Property JSONduration2 As ULong?
        Get
            If duration2.HasValue Then
                Dim d2 As TimeSpan = duration2.Value
                ' Rounds to whole milliseconds before scaling, so 1.4 ms goes out as 1000 and
                ' any sub-millisecond part is dropped.
                Return Convert.ToUInt64(Convert.ToUInt64(d2.TotalMilliseconds) * 1000D)
            Else
                Return Nothing
            End If
        End Get
        Set(value As ULong?)
            If value.HasValue Then
                ' A missing value clears duration2, which tells the client the second interval
                ' is absent.
                duration2 = TimeSpan.FromMilliseconds(value.Value / 1000.0)
            Else
                duration2 = Nothing
            End If
        End Set
    End Property
    Public totDuration As TimeSpan
    <DataMember(Name:="totDuration")> Public Property JSONtotDuration As ULong
        Get
            Return totDuration.TotalMilliseconds * 1000.0
        End Get
        Set(value As ULong)
            totDuration = TimeSpan.FromMilliseconds(value / 1000.0)
        End Set
    End Property
    <DataMember> Public sent As Boolean
    <DataMember> Public note As String
    <DataMember> Public offerKey As Integer
    <DataMember> Public offerRowKey As Integer
    <DataMember> Public project As GenericCodeValue(Of Integer)
    <DataMember> Public freeExit As Boolean
    <DataMember> Public activityEnded As Boolean
    <DataMember> Public signed As Boolean
    <DataMember> Public signedBy As String
    Public signedAt As Date?
    <DataMember> Public number As String
End Class
End Namespace
