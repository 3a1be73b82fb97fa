' Stand-in for .NET's System.ServiceModel.Web.WebFaultException(Of T), which Mono's System.ServiceModel.Web lacks:
' a fault carrying a detail and the HTTP status the service answers with.
Namespace Global.System.ServiceModel.Web
    Public Class WebFaultException(Of T)
        Inherits System.ServiceModel.FaultException(Of T)
        Public ReadOnly Property StatusCode As Net.HttpStatusCode
        Public Sub New(detail As T, statusCode As Net.HttpStatusCode)
            MyBase.New(detail, New System.ServiceModel.FaultReason(statusCode.ToString()))
            Me.StatusCode = statusCode
            If WebOperationContext.Current IsNot Nothing Then WebOperationContext.Current.OutgoingResponse.StatusCode = statusCode
        End Sub
    End Class
End Namespace
