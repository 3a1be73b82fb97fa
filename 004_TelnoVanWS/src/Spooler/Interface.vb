' Defines the REST contract of a print spooler and the queue entry it returns. A client can test
' the connection, list the queues, and read up to MaxItems entries of a queue. It can download a
' document's file by Id as a raw stream and delete it by the same Id. Every other result comes
' wrapped in GetResult and sent as JSON.
Option Strict On

Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Runtime.Serialization
Imports System.IO

Namespace Spooler

    ''' <summary>
    ''' GetAvailableQueues and GetPrintingQueue share the PrintingQueue path and differ by query
    ''' string. GetPrintingDocument and RemovePrintingDocument share PrintingQueue/{Id} and differ
    ''' only by GET or DELETE.
    ''' </summary>
    <ServiceContract()>
    Public Interface ISpooler

        ' Test Connection
        <OperationContract()>
        <WebInvoke(Method:="GET",
            RequestFormat:=WebMessageFormat.Json,
            ResponseFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Bare,
            UriTemplate:="TestConnection")>
        Function TestConnection() As GetResult(Of Boolean)

        ' Recupera code di stampa disponibili
        <OperationContract()>
        <WebInvoke(Method:="GET",
            RequestFormat:=WebMessageFormat.Json,
            ResponseFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Bare,
            UriTemplate:="PrintingQueue")>
        Function GetAvailableQueues() As GetResult(Of List(Of String))

        ' Recupera documenti contenuti della coda
        <OperationContract(), UriRoute>
        <WebInvoke(Method:="GET",
            RequestFormat:=WebMessageFormat.Json,
            ResponseFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Bare,
            UriTemplate:="PrintingQueue?queue={Queue}&max_items={MaxItems}")>
        Function GetPrintingQueue(ByVal Queue As String, ByVal MaxItems As Integer) As GetResult(Of List(Of PrintableDocument))

        ' Recupera file da stampare
        <OperationContract()>
        <WebInvoke(Method:="GET",
            RequestFormat:=WebMessageFormat.Json,
            ResponseFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Bare,
            UriTemplate:="PrintingQueue/{Id}")>
        Function GetPrintingDocument(ByVal Id As String) As Stream

        ' Cancella documenti da coda di stampa
        <OperationContract()>
        <WebInvoke(Method:="DELETE",
            RequestFormat:=WebMessageFormat.Json,
            ResponseFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Bare,
            UriTemplate:="PrintingQueue/{Id}")>
        Function RemovePrintingDocument(ByVal Id As String) As GetResult(Of Boolean)

    End Interface

    ''' <summary>
    ''' Key is an Integer, while the download and delete operations take their Id as a string from
    ''' the URI path.
    ''' </summary>
    <DataContract()>
    Public Structure PrintableDocument
        <DataMember()> Public Key As Integer
        <DataMember()> Public Printer As String
        <DataMember()> Public Copies As Integer
    End Structure

End Namespace
