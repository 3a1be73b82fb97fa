' Shared contracts for the service responses. GetResult wraps a value with an error flag and the
' error texts, and GenericCodeValue pairs a code with its description. WSDescException carries the
' HTTP status, the client text and the log level of a failed request, and its factories set these
' for common cases. A process-wide named memory cache is also exposed.
Imports System.Runtime.Serialization
Imports System.Net

<DataContract()>
Public Structure GetResult(Of T)
    Public Sub New(resultValue As T)
        Me.New(resultValue, "")
    End Sub

    Public Sub New(resultValue As T, errorDescriptionValue As String)
        ' A null or empty description becomes a Nothing list, so error stays False.
        Me.New(resultValue, If(String.IsNullOrEmpty(errorDescriptionValue), Nothing, New List(Of String) From {errorDescriptionValue}))
    End Sub

    Public Sub New(resultValue As T, errors As List(Of String))
        result = resultValue
        ' The flag is derived from the list. An empty list keeps error False but is still sent as
        ' an empty errorDescription.
        [error] = errors IsNot Nothing AndAlso errors.Count > 0
        errorDescription = errors
    End Sub

    <DataMember()> Public result As T
    <DataMember()> Public [error] As Boolean
    <DataMember()> Public errorDescription As List(Of String)
End Structure

<DataContract()>
<DebuggerDisplay("`{Code}`: `{Value}`")>
Public Structure GenericCodeValue(Of T)
    <DataMember(Name:="code")> Public Property Code As T
    <DataMember(Name:="value")> Public Property Value As String
    ''' <summary>
    ''' Returns the default structure: Code is T's default and Value is Nothing.
    ''' </summary>
    Public Shared ReadOnly Property Empty As GenericCodeValue(Of T)
        Get
            Return New GenericCodeValue(Of T)
        End Get
    End Property
    Public Sub New(C As T, V As String)
        Code = C
        Value = V
    End Sub
End Structure

''' <summary>A file received from a service: its stream, content type and disposition.</summary>
Public Class FileResult
    Public Property Stream As IO.Stream
    Public Property ContentType As String
    Public Property ContentDisposition As Http.Headers.ContentDispositionHeaderValue
End Class

''' <summary>
''' An error a service returns to its client: ErrorCode is the HTTP status, Description the text the
''' client sees, Message the (formatted) text for the log, LogLevel how it is logged.
''' </summary>
Public Class WSDescException
    Inherits Exception

    Public ReadOnly Property ErrorCode As HttpStatusCode
    Public ReadOnly Property Description As String
    Public ReadOnly Property LogLevel As TelnoVan.TelnoVan.LogLevel

    ''' <summary>
    ''' The text is returned unformatted when there are no args, when it is Nothing, or when
    ''' String.Format rejects it. For example, "{1}" with one arg comes back literally, so literal
    ''' braces are safe without args.
    ''' </summary>
    Private Shared Function Fmt(s As String, args() As Object) As String
        If args Is Nothing OrElse args.Length = 0 OrElse s Is Nothing Then Return s
        Try
            Return String.Format(s, args)
        Catch ex As FormatException
            Return s
        End Try
    End Function

    ''' <summary>
    ''' The log message and the client description are formatted separately with the same args.
    ''' </summary>
    Public Sub New(code As HttpStatusCode, message As String, description As String, level As TelnoVan.TelnoVan.LogLevel, ParamArray args() As Object)
        MyBase.New(Fmt(message, args))
        ErrorCode = code
        Me.Description = Fmt(description, args)
        LogLevel = level
    End Sub

    Public Sub New(code As HttpStatusCode, message As String, description As String, ParamArray args() As Object)
        Me.New(code, message, description, TelnoVan.TelnoVan.LogLevel.Exception, args)
    End Sub

    ''' <summary>An internal error (500): the message goes to the log, the client gets a generic text.</summary>
    Public Shared Function GenericError(message As String, ParamArray args() As Object) As WSDescException
        Return New WSDescException(HttpStatusCode.InternalServerError, message, "Internal server error", TelnoVan.TelnoVan.LogLevel.Exception, args)
    End Function

    ''' <summary>
    ''' Any code other than 404 shows "Internal server error" to the client. For example, 403 is
    ''' still sent with status 403 but with that text. The integer is cast to HttpStatusCode without
    ''' a range check.
    ''' </summary>
    Public Shared Function GenericError(code As Integer, message As String, ParamArray args() As Object) As WSDescException
        Return New WSDescException(CType(code, HttpStatusCode), message, If(code = 404, "Not found", "Internal server error"), TelnoVan.TelnoVan.LogLevel.Exception, args)
    End Function

    ''' <summary>An expected refusal: the client sees the message, nothing is logged as an error.</summary>
    Public Shared Function NoLog(code As HttpStatusCode, message As String, ParamArray args() As Object) As WSDescException
        ' The same text serves as log message and client description, logged at DEBUG.
        Return New WSDescException(code, message, message, TelnoVan.TelnoVan.LogLevel.DEBUG, args)
    End Function

    Public Shared Function MissingHeader(name As String) As WSDescException
        ' For example, the name "Token" gives a 400 with "Missing header 'Token'".
        Return NoLog(HttpStatusCode.BadRequest, "Missing header '{0}'", name)
    End Function

    Public Shared Function MissingValue(name As String) As WSDescException
        Return NoLog(HttpStatusCode.BadRequest, "Missing value '{0}'", name)
    End Function
End Class

Namespace WSCache
    ''' <summary>In-process caches shared by the services.</summary>
    Public Module SysCache
        ''' <summary>
        ''' One instance per process, shared by every request and thread.
        ''' </summary>
        Public ReadOnly AccessiMobile As New Runtime.Caching.MemoryCache("AccessiMobile")
    End Module
End Namespace
