''' <summary>
''' Defines exception types that carry extra data for callers to inspect. JobException holds a list
''' of name/value JobInfoParam pairs plus a result type and level. Its three constructors differ
''' only in how many of these are given, defaulting to the Error type and the Admin level.
''' AIHttpException pairs a message with an integer status code.
''' </summary>
Public Module Exceptions
    Public Structure JobInfoParam
        Public Name As String
        Public Value As String
        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Structure

    Public Class JobException
        Inherits Exception
        ''' <summary>
        ''' Keeps the same list reference passed in, so it can be Nothing and later changes to the
        ''' caller's list show here.
        ''' </summary>
        Public Parameters As List(Of JobInfoParam)
        Public Type As jobResultType
        Public Level As jobResultLevel
        Public Sub New(Message As String, Params As List(Of JobInfoParam))
            MyBase.New(Message)
            Parameters = Params
            Type = jobResultType.Error
            Level = jobResultLevel.Admin
        End Sub
        Public Sub New(Message As String, Params As List(Of JobInfoParam), Level As jobResultLevel)
            MyBase.New(Message)
            Parameters = Params
            Me.Level = Level
            Type = jobResultType.Error
        End Sub
        Public Sub New(Message As String, Params As List(Of JobInfoParam), Level As jobResultLevel, Type As jobResultType)
            MyBase.New(Message)
            Parameters = Params
            Me.Level = Level
            Me.Type = Type
        End Sub
    End Class
    Public Class AIHttpException
        Inherits Exception
        Public StatusCode As Integer
        Public Sub New(Message As String, StatusCode As Integer)
            MyBase.New(Message)
            Me.StatusCode = StatusCode
        End Sub
    End Class
End Module
