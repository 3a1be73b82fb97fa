Imports System.Net.Http
Imports System.Threading

''' <summary>Log of the Graph calls in the PWNET log (TelnoVan.LogRecord), tagged with the client type (System, User).</summary>
Public Class MSLogger
    Public ClientType As String = ""

    Public Function WithClientType(Tipo As String) As MSLogger
        Return New MSLogger With {.ClientType = Tipo}
    End Function

    Public Sub Log(Messaggio As String, Livello As TelnoVan.TelnoVan.LogLevel)
        Call New TelnoVan.TelnoVan().LogRecord("MSGraph " & ClientType, Messaggio, Livello)
    End Sub
End Class

''' <summary>Graph pipeline handler: one log line per request with its status code, or its failure.</summary>
Public Class LoggingHandler
    Inherits DelegatingHandler
    Private ReadOnly Logger As MSLogger

    Public Sub New(Logger As MSLogger)
        Me.Logger = If(Logger, New MSLogger)
    End Sub

    Protected Overrides Async Function SendAsync(Request As HttpRequestMessage, Token As CancellationToken) As Task(Of HttpResponseMessage)
        Dim Riga As String = Request.Method.ToString() & " " & If(Request.RequestUri?.ToString(), "")
        Dim Risposta As HttpResponseMessage
        Try
            Risposta = Await MyBase.SendAsync(Request, Token)
        Catch ex As Exception
            Logger.Log(Riga & " " & ex.Message, TelnoVan.TelnoVan.LogLevel.Error)
            Throw
        End Try
        Logger.Log(Riga & " " & CInt(Risposta.StatusCode), If(Risposta.IsSuccessStatusCode, TelnoVan.TelnoVan.LogLevel.Info, TelnoVan.TelnoVan.LogLevel.Warning))
        Return Risposta
    End Function
End Class
