' Extension methods turn any exception into a client-facing description, an HTTP status and a log
' level. They read these from a WSDescException and otherwise fall back to generic
' internal-server-error values.
Imports System.Runtime.CompilerServices

Public Module ExceptionExt

    <Extension()>
    Public Function Description(ByVal ex As Exception) As String
        ' The exact-type comparison means a subclass of WSDescException gets the defaults, not its
        ' own values.
        If ex.GetType = GetType(WSDescException) Then
            Dim objEx As WSDescException = DirectCast(ex, WSDescException)
            Return objEx.Description
        End If
        ' Other exceptions expose no internal detail, only this fixed text.
        Return "Internal server error"
    End Function

    <Extension()>
    Public Function StatusCode(ByVal ex As Exception) As System.Net.HttpStatusCode
        If ex.GetType = GetType(WSDescException) Then
            Dim objEx As WSDescException = DirectCast(ex, WSDescException)
            Return objEx.ErrorCode
        End If
        Return Net.HttpStatusCode.InternalServerError
    End Function

    <Extension()>
    Public Function LogLevel(ByVal ex As Exception) As TelnoVan.TelnoVan.LogLevel
        If ex.GetType = GetType(WSDescException) Then
            Dim objEx As WSDescException = DirectCast(ex, WSDescException)
            Return objEx.LogLevel
        End If
        Return TelnoVan.TelnoVan.LogLevel.Exception
    End Function

End Module
