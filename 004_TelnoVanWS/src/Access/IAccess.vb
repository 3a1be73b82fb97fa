' Declares the JSON web contract for the access service and the two data contracts returned by
' apiInfo. Each operation binds a URI template to a method: WebGet operations read their arguments
' from the query string, while POST operations with a JSON request format take one object from the
' body. Results are mostly wrapped in GetResult(Of T); testConnection and GetLogin return bare
' values. SSOInfo sits inside ApiInfo, so it is serialized as a nested JSON object.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace Access
    ''' <summary>
    ''' No DataMember sets a Name, so each field is serialized under its own name. A Nothing Scopes
    ''' list goes out as JSON null, not an empty array.
    ''' </summary>
    <DataContract> Public Class SSOInfo
        <DataMember> Public Enabled As Boolean
        <DataMember> Public ClientId As String
        <DataMember> Public TenantId As String
        <DataMember> Public Scopes As List(Of String)
        <DataMember> Public RedirectURI As String
    End Class

    ''' <summary>Service version and Entra sign-in settings (GetApiInfo).</summary>
    <DataContract> Public Class ApiInfo
        <DataMember> Public Version As String
        <DataMember> Public SSOInfo As SSOInfo
    End Class

    ''' <summary>Sign-in, device access requests and passwords of the mobile apps (Access.svc).</summary>
    <ServiceContract>
    Public Interface IAccess
        ''' <summary>
        ''' Returns a plain Boolean with no GetResult wrapper, so callers read true or false
        ''' directly.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="testConnection", ResponseFormat:=WebMessageFormat.Json)> Function testConnection() As Boolean
        ''' <summary>
        ''' The path "apiInfo" differs from the method name. Clients call the template path, so a
        ''' method can be renamed without affecting them, but the template cannot.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="apiInfo", ResponseFormat:=WebMessageFormat.Json)> Function GetApiInfo() As GetResult(Of ApiInfo)
        ''' <summary>
        ''' Query variables bind to the parameters of the same name. A variable missing from the
        ''' query string arrives as Nothing rather than failing the call.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="GetLogin?User={User}&Password={Password}&Azienda={Azienda}", ResponseFormat:=WebMessageFormat.Json)> Function GetLogin(User As String, Password As String, Azienda As String) As Login
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="login", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function login(credentials As LoginCredentials) As GetResult(Of User)
        ''' <summary>
        ''' No parameter and no request format are declared, so any body sent with this POST is not
        ''' bound to an argument.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="loginSSO", ResponseFormat:=WebMessageFormat.Json)> Function LoginSSO() As GetResult(Of User)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="tokenLogin", ResponseFormat:=WebMessageFormat.Json)> Function TokenLogin() As GetResult(Of User)
        ''' <summary>
        ''' With the default Bare body style, the JSON body is the AccessCredentials object itself,
        ''' not an object wrapping a "credentials" property.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="access", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function Access(credentials As AccessCredentials) As GetResult(Of UserAccess)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="logout", ResponseFormat:=WebMessageFormat.Json)> Function logout() As GetResult(Of Boolean)
        <OperationContract, WebGet(UriTemplate:="accessRequest", ResponseFormat:=WebMessageFormat.Json)> Function getAccessRequest() As GetResult(Of AccessRequestStatus)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="requireAccess", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function requireAccess(accessData As PWKernel.FunzioniWS.AccessRequest) As GetResult(Of Boolean)
        ''' <summary>
        ''' The route is "verify", not the method name, and the token comes only from the query
        ''' string.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="verify?token={token}", ResponseFormat:=WebMessageFormat.Json)> Function verifyEmail(token As String) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="resendVerification", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function resendVerification(resend As PWKernel.FunzioniWS.AccessRequest) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="requireNewAccess", ResponseFormat:=WebMessageFormat.Json)> Function requireNewAccess() As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="changeAccessUser", ResponseFormat:=WebMessageFormat.Json)> Function changeAccessUser() As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="requireApproval", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function requireApproval(approvalData As PWKernel.FunzioniWS.ApprovalData) As GetResult(Of Boolean)
        ''' <summary>
        ''' Unlike the Boolean results around it, this returns an approval state, so the caller can
        ''' tell which state the access reached.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="approveAccess?token={token}", ResponseFormat:=WebMessageFormat.Json)> Function approveAccess(token As String) As GetResult(Of TelnoVan.TelnoVan.StatoApprovazioneDoc)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="resendAccessApproval", ResponseFormat:=WebMessageFormat.Json)> Function resendAccessApproval() As GetResult(Of Boolean)
        <OperationContract, WebGet(UriTemplate:="configuration", ResponseFormat:=WebMessageFormat.Json)> Function getConfiguration() As GetResult(Of PWKernel.FunzioniWS.AppConfiguration)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="changePassword", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function changePassword(Data As ChangePasswordData) As GetResult(Of Boolean)
        ''' <summary>
        ''' The path "forgottenPassword" maps to sendForgottenPasswordEmail, and the result is reset
        ''' info rather than a Boolean.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="forgottenPassword", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function sendForgottenPasswordEmail(Data As ResetPasswordEmailData) As GetResult(Of ResetPasswordInfo)
        ''' <summary>
        ''' The template uses {Token} in capitals to match the parameter of the same name.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="resetPasswordInfo?token={Token}", ResponseFormat:=WebMessageFormat.Json)> Function resetPasswordInfo(Token As String) As GetResult(Of ResetPasswordInfo)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="resetPassword", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function resetPassword(Data As ResetPasswordData) As GetResult(Of Boolean)
    End Interface
End Namespace
