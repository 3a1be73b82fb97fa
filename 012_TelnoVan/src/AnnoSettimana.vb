''' <summary>
''' A year and ISO-style week pair. Comparison, equality and hashing look only at Anno and
''' Settimana, never at PrimoGGDomenica.
''' </summary>
Public Structure AnnoSettimana

    'Dichiara output... Lo Spostamento viene fatto dalla classe
    Public Shared ReadOnly UnaSett As New AnnoSettimana(0, 1)
    Public Anno As Int16
    Public Settimana As Int16
    Private ReadOnly PrimoGGDomenica As Boolean

    Public Sub New(Anno As Int16, Settimana As Byte, Optional IniziaDom As Boolean = False)
        PrimoGGDomenica = IniziaDom
        ' This is the only range check. Week 53 of a 52-week year is rejected, and no other
        ' week number is checked.
        If Settimana = 53 AndAlso WeekInYear(Anno) = 52 Then
            Throw New ArgumentOutOfRangeException("Anno " & Anno & " ha solo 52 settimane")
        Else
            Me.Anno = Anno
            Me.Settimana = Settimana
        End If
    End Sub

    Public Sub New(Data As Date, Optional IniziaDom As Boolean = False)
        PrimoGGDomenica = IniziaDom
        ' Can return 0, or 53 in a 52-week year. Both cases are moved into the neighbouring
        ' year below.
        Dim wknum As Integer = GetWeekNumber(Data, PrimoGGDomenica)
        If wknum < 1 Then
            ' Appartiene all'anno precedente
            Anno = CShort(Data.Year - 1)
            Settimana = CShort(WeekInYear(Data.Year - 1))
        ElseIf wknum > WeekInYear(Data.Year) Then
            ' Appartiene all'anno successivo
            Anno = CShort(Data.Year + 1)
            Settimana = 1
        Else
            Anno = CShort(Data.Year)
            Settimana = CShort(wknum)
        End If
    End Sub

    Public Shared Operator +(op1 As AnnoSettimana, op2 As AnnoSettimana) As AnnoSettimana
        ' Only op2.Settimana is added and op2.Anno is ignored, so x + UnaSett moves x forward
        ' one week.
        Return op1 + op2.Settimana
    End Operator

    Public Shared Operator -(op1 As AnnoSettimana, op2 As AnnoSettimana) As AnnoSettimana
        Return op1 - op2.Settimana
    End Operator

    Public Shared Operator +(op1 As AnnoSettimana, NSett As Int32) As AnnoSettimana
        If NSett < 0 Then
            Return op1 - (0 - NSett)
        End If

        Dim Anno As Int16 = op1.Anno
        Dim Sett As Int32 = NSett + op1.Settimana

        ' Carries into the next year using each year's own week count. Example: 2020 has 53
        ' weeks, so 2020-52 + 2 gives 54, which becomes 2021-01.
        While Sett > WeekInYear(Anno)
            Sett -= WeekInYear(Anno)
            Anno += CShort(1)
        End While
        Return New AnnoSettimana(Anno, CByte(Sett))
    End Operator

    Public Shared Operator -(op1 As AnnoSettimana, NSett As Int32) As AnnoSettimana
        If NSett < 0 Then
            Return op1 + (0 - NSett)
        End If

        Dim Anno As Int16 = op1.Anno

        Dim Sett As Int32 = op1.Settimana - NSett

        ' Borrows from the previous year's week count. Example: 2021-01 - 1 gives 0, which
        ' becomes 2020-53.
        While Sett < 1
            Anno -= CShort(1)
            Sett += WeekInYear(Anno)
        End While
        Return New AnnoSettimana(Anno, CByte(Sett))
    End Operator

    Public Shared Operator >=(op1 As AnnoSettimana, op2 As AnnoSettimana) As Boolean
        Return op1.Anno > op2.Anno OrElse op1.Anno = op2.Anno AndAlso Not op1.Settimana < op2.Settimana
    End Operator

    Public Shared Operator <=(op1 As AnnoSettimana, op2 As AnnoSettimana) As Boolean
        Return op1.Anno < op2.Anno OrElse op1.Anno = op2.Anno AndAlso Not op1.Settimana > op2.Settimana
    End Operator

    Public Shared Operator >(op1 As AnnoSettimana, op2 As AnnoSettimana) As Boolean
        Return op1.Anno > op2.Anno OrElse op1.Anno = op2.Anno AndAlso op1.Settimana > op2.Settimana
    End Operator

    Public Shared Operator <(op1 As AnnoSettimana, op2 As AnnoSettimana) As Boolean
        Return op1.Anno < op2.Anno OrElse op1.Anno = op2.Anno AndAlso op1.Settimana < op2.Settimana
    End Operator

    Public Shared Operator =(op1 As AnnoSettimana, op2 As AnnoSettimana) As Boolean
        Return op1.Anno = op2.Anno AndAlso op1.Settimana = op2.Settimana
    End Operator

    Public Shared Operator <>(op1 As AnnoSettimana, op2 As AnnoSettimana) As Boolean
        Return Not op1.Anno = op2.Anno OrElse Not (op1.Settimana = op2.Settimana)
    End Operator


    Private Shared Function GetWeekNumber(Dt As Date, IniziaDom As Boolean) As Integer
        ' Weeks start on Monday, or on Sunday when IniziaDom is set.
        ' Adding 10 before dividing by 7 pushes the date to the week that
        ' contains its Thursday: 0 means the last week of the previous year.
        Return (Dt.DayOfYear - GetWeekday(Dt.DayOfWeek, IniziaDom) + 10) \ 7
    End Function

    ' Return the weekday number for this day of the week. 
    ' This function places the weekday number in the range 1..7 
    ' with StartDay getting the number 1.
    Private Shared Function GetWeekday(DOW As DayOfWeek, IniziaDom As Boolean) As Integer
        ' Monday start maps Sunday (0) to 7. Sunday start maps Sunday to 1 and Saturday to 7.
        If IniziaDom Then Return CInt(DOW) + 1 Else Return If(CInt(DOW) = 0, 7, CInt(DOW))
    End Function

    Private Shared Function WeekInYear(year As Integer) As Integer
        ' A year has 53 weeks when its 31 December is a Thursday or its 1 January is a
        ' Thursday. This count does not depend on IniziaDom.
        If (year + year \ 4 - year \ 100 + year \ 400) Mod 7 = 4 OrElse (year - 1 + (year - 1) \ 4 - (year - 1) \ 100 + (year - 1) \ 400) Mod 7 = 3 Then
            Return 53
        Else
            Return 52
        End If
    End Function


    Public Overrides Function ToString() As String
        Return String.Format("{0}-{1:00}", Anno, Settimana)
    End Function

    Public Function ToInt() As Integer
        ' Example: 2021 week 5 gives 202105. These integers sort in the same order as the
        ' comparison operators.
        Return Anno * 100 + Settimana
    End Function

    Public Sub FromInt(val As Integer)
        ' Inverse of ToInt: 202105 gives 2021 and 5. No range check is made.
        Anno = CShort(val \ 100)
        Settimana = CShort(val Mod 100)
    End Sub

    Public Overrides Function Equals(obj As [Object]) As Boolean
        ' Il controllo è uguale a quello che fa l'operatore ==, ma fatto a manina
        If obj IsNot Nothing AndAlso obj.[GetType]() Is GetType(AnnoSettimana) Then
            ' Qua abbiamo la sicurezza di avere un AnnoSettimana (e questo DEVE funzionare)... Immagino.
            Return Equals(CType(obj, AnnoSettimana))
        Else
            ' Non è un AnnoSettimana, quindi altrimenti non è "uguale"
            Return False
        End If
    End Function

    Public Overloads Function Equals(v As AnnoSettimana) As Boolean
        ' Ridondante col controllo GetType di sopra, ma ci vado...
        Return Anno = v.Anno AndAlso Settimana = v.Settimana
    End Function

    ''' <summary>
    ''' Anno goes in the high 16 bits and Settimana in the low bits, so distinct valid pairs
    ''' never collide.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        'HashCode Ignorante, ma cmq efficace
        Return (System.Convert.ToInt32(Anno) << 16 Or Settimana).GetHashCode()
    End Function
End Structure

Public Class SimplePWJWT
    Public ReadOnly oid As String = ""
    Public ReadOnly Token As String = ""
    Public ReadOnly Claims As List(Of KeyValuePair(Of String, String))

    Public Sub New(oid As String, Token As String, claims As List(Of KeyValuePair(Of String, String)))
        MyBase.New()
        Me.oid = oid
        Me.Token = Token
        ' Claims are copied, so later changes to the caller's list do not show here. A Nothing
        ' claims list throws ArgumentNullException.
        Me.Claims = New List(Of KeyValuePair(Of String, String))(claims)
    End Sub
End Class
