' Holds a time of day as separate Ore and Minuti integers. It can be built from a TimeSpan, from a
' decimal whose fraction carries minutes as hundredths, or from "HH:MM" text. StringValue and
' ToFormattedDecimal convert it back into the text and decimal forms.
Imports System.Runtime.Serialization

<DataContract()> _
<DebuggerDisplay("{Ore}:{Minuti}")> _
Public Structure DartTimeOfDay

    Public Ore As Integer
    Public Minuti As Integer

    Public Sub New(ByVal TS As System.TimeSpan)
        ' Only the Hours and Minutes components are kept, so 1.02:15 gives 2 and 15, dropping the
        ' day.
        Ore = TS.Hours
        Minuti = TS.Minutes
    End Sub

    Public Sub New(ByVal Ore As Integer, ByVal Minuti As Integer)
        Me.Ore = Ore
        Me.Minuti = Minuti
    End Sub

    Public Sub New(ByVal FormattedDecimal As Decimal)
        Ore = CInt(Math.Floor(FormattedDecimal))
        ' Example: 8.30 and 8.3 both give Ore 8 and Minuti 30, since the fraction is scaled by
        ' 100.
        Minuti = CInt((FormattedDecimal Mod 1D) * 100)
    End Sub

    Public Sub New(ByVal Value As String)
        Dim Mtc = DartTimeOfDayRegex.Match(Value)
        If (Not Mtc.Success) Then
            Throw New FormatException("cannot cast string '" & Value & "' to DartTimeOfDay")
        End If
        ' Matched digit groups convert to Integer implicitly, so "07:45" gives 7 and 45.
        Ore = Mtc.Groups(1).Value
        Minuti = Mtc.Groups(2).Value
    End Sub

    ''' <summary>
    ''' Requires exactly two digits on each side of the colon, so "9:05" throws FormatException.
    ''' </summary>
    Private Shared DartTimeOfDayRegex As New System.Text.RegularExpressions.Regex("^(\d\d):(\d\d)$", Text.RegularExpressions.RegexOptions.Compiled)

    Public Property StringValue As String
        Get
            Return Ore.ToString("00") & ":" & Minuti.ToString("00")
        End Get
        Set(ByVal value As String)
            Dim Mtc = DartTimeOfDayRegex.Match(value)
            If (Not Mtc.Success) Then
                Throw New FormatException("cannot cast string '" & value & "' to DartTimeOfDay")
            End If
            Ore = Mtc.Groups(1).Value
            Minuti = Mtc.Groups(2).Value
        End Set
    End Property

    Public Function ToFormattedDecimal() As Decimal
        ' Inverse of the decimal constructor: 7 and 45 give 7.45.
        Return Ore + (Minuti / 100)
    End Function

End Structure
