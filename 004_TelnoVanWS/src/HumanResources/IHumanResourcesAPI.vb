Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace HumanResources
    ''' <summary>
    ''' Struttura per la presenza delle richieste di presenza, delle relative causali e del periodo di interesse
    ''' </summary>
    <ServiceContract>
    Public Interface IHumanResourcesAPI

#Region "Richieste Straordinario/Permessi"
        ''' <summary>
        ''' Ottiene tutte le richieste di presenza presenza (ferie, permessi, straordinari)
        ''' </summary>
        ''' <param name="query">Query JSON query di ricerca</param>
        <OperationContract()>
        <WebInvoke(Method:="GET", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits?query={query}&type={Type}")>
        Function GetPermits(query As String, Type As PermitInfoType) As GetResult(Of List(Of HumanResources.PermitInfo))

        ''' <summary>
        ''' Ottiene una richiesta di straordinari/permessi/ferie per Key
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="GET", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits/{Key}")>
        Function GetPermit(Key As String) As GetResult(Of HumanResources.PermitInfo)

        ''' <summary>
        ''' Ottiene  configurazione per permessi dell'utente
        ''' </summary>
        ''' <returns>Configurazione </returns>
        <OperationContract(), UriRoute>
        <WebInvoke(Method:="GET", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits/configuration")>
        Function GetConfiguration() As GetResult(Of PermitConfiguration)

        ''' <summary>
        ''' Crea una nuova richiesta di presenza
        ''' </summary>
        ''' <param name="obj">Richiesta di straordinario/permesso </param>
        ''' <returns>Richiesta  creata</returns>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits")>
        Function CreatePermit(obj As HumanResources.PermitCreate) As GetResult(Of List(Of PermitInfo))

        ''' <summary>
        ''' Modifica una richiesta di straordinario/permesso 
        ''' </summary>
        ''' <param name="obj"> Richiesta modificata</param>
        ''' <param name="Key">Chiave della richiesta</param>
        <OperationContract()>
        <WebInvoke(Method:="PUT", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits/{key}")>
        Function ModifyPermit(Key As String, obj As PermitUpdate) As GetResult(Of HumanResources.PermitInfo)

        ''' <summary>
        ''' Modifica l'approvazione di una richiesta di straordinario/permesso
        ''' </summary>
        ''' <param name="Obj">Struttura con dati approvazione o meno</param>
        ''' <returns>True o False</returns>
        <OperationContract()>
        <WebInvoke(Method:="PUT", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits/{Key}/approval")>
        Function ChangeApproval(Key As String, Obj As PermitApproval) As GetResult(Of Boolean)

        ''' <summary>
        ''' MODIFICA LO STATO DELL'APPROVAZIONE DI UNA SERIE DI PERMESSI
        ''' </summary>
        ''' <param name="obj">STRUTTURA CON LA CODA DRI PERMESSI DA UPDATE E LA GESTIONE DEL FLUSSO ARGOMENTI</param>
        ''' <returns>LISTA CON LE CHIAVI CHE HANNO AVUTO UN MODIFICA</returns>
        <OperationContract(), UriRoute>
        <WebInvoke(Method:="PUT", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits/approval")>
        Function ChangeMultiApproval(obj As MultiPermitApproval) As GetResult(Of List(Of Integer))

        ''' <summary>
        ''' Cancella una richiesta se possibile
        ''' </summary>
        ''' <param name="Key">Key della richiesta</param>
        ''' <returns>TRUE O FALSE</returns>
        <OperationContract()>
        <WebInvoke(Method:="DELETE", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits/{Key}")>
        Function DeletePermit(Key As String) As GetResult(Of Boolean)


        ''' <summary>
        ''' Approva un permesso se possibile
        ''' </summary>
        ''' <param name="Key">Key della richiesta</param>
        ''' <returns>TRUE O FALSE</returns>
        <OperationContract()>
        <WebInvoke(Method:="PATCH", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="permits/{Key}/approval")>
        Function RequireApproval(Key As String) As GetResult(Of Boolean)
#End Region

    End Interface


End Namespace
