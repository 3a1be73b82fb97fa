' Declares the REST routes for customer complaints. JSON operations answer with a GetResult
' envelope, while the label and PDF routes return raw streams. One path can serve several
' operations by HTTP method: the empty path lists complaints on GET and creates them on POST, and
' {key} reads a complaint on GET and deletes it on DELETE. Query variables bind to parameters by
' the names in braces, so the products route's query and az fill Prodotto and Azienda.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace ComplaintPortal
    ''' <summary>Customer complaints (PegasoMobile.svc/complaints, as PortalComplaintClient calls it). Literal routes come before {key}.</summary>
    <ServiceContract>
    Public Interface ICommercialComplaintsAPI
        <OperationContract, WebGet(UriTemplate:="configuration", ResponseFormat:=WebMessageFormat.Json)> Function GetConfiguration() As GetResult(Of String)
        <OperationContract, WebGet(UriTemplate:="documents?product={product}&querydoc={QueryDoc}&tipodoc={TipoDoc}", ResponseFormat:=WebMessageFormat.Json)> Function SearchDocuments(product As String, QueryDoc As String, TipoDoc As String) As GetResult(Of List(Of ComplaintDocumentInfo))
        ''' <summary>
        ''' The three document keys are integers, so a non-numeric kddt, kord or kfat is refused
        ''' before the method runs.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="products?query={Prodotto}&az={Azienda}&kddt={chiaveDDT}&kord={chiaveOrdine}&kfat={chiaveFattura}", ResponseFormat:=WebMessageFormat.Json)> Function GetProducts(Prodotto As String, Azienda As String, chiaveDDT As Integer, chiaveOrdine As Integer, chiaveFattura As Integer) As GetResult(Of List(Of PortalProduct))
        <OperationContract, WebGet(UriTemplate:="{stringKey}/comments?from={fromDate}", ResponseFormat:=WebMessageFormat.Json)> Function GetComments(stringKey As String, fromDate As String) As GetResult(Of List(Of ComplaintComment))
        ''' <summary>
        ''' Quantities reaches the method as one raw string taken from the q parameter.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="{key}/label?q={Quantities}")> Function GetLabel(key As String, Quantities As String) As IO.Stream
        <OperationContract, WebGet(UriTemplate:="{key}/pdf")> Function GetPDF(key As String) As IO.Stream
        <OperationContract, WebGet(UriTemplate:="{key}", ResponseFormat:=WebMessageFormat.Json)> Function GetComplaint(key As String) As GetResult(Of ComplaintInfo)
        <OperationContract, WebGet(UriTemplate:="?query={query}&statuses={statuses}", ResponseFormat:=WebMessageFormat.Json)> Function GetComplaints(query As String, statuses As String) As GetResult(Of List(Of ComplaintInfo))
        ''' <summary>
        ''' Creation answers with a list of complaints rather than a single one.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function CreateComplaint(obj As ComplaintCreate) As GetResult(Of List(Of ComplaintInfo))
        ''' <summary>
        ''' content is the whole request body, sent as a bare JSON string.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="{stringKey}/comments", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function AddComment(stringKey As String, content As String) As GetResult(Of ComplaintComment)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="{stringKey}/attachment", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function AddAttachment(stringKey As String, Files As List(Of ComplaintCreateAttachment)) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="DELETE", UriTemplate:="{Key}", ResponseFormat:=WebMessageFormat.Json)> Function DeleteComplaint(Key As String) As GetResult(Of Boolean)
    End Interface
End Namespace
