Option Strict On
Option Explicit On

Imports System

Namespace Resources
    
    '''<summary>
    '''  Classe di risorse fortemente tipizzata per la ricerca di stringhe localizzate e così via.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Generic
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Restituisce l'istanza di ResourceManager nella cache utilizzata da questa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources.Generic", GetType(Generic).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Esegue l'override della proprietà CurrentUICulture del thread corrente per tutte le
        '''  ricerche di risorse eseguite utilizzando questa classe di risorse fortemente tipizzata.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property DE_InternalServerError() As String
            Get
                Return ResourceManager.GetString("DE_InternalServerError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AccessAlreadyApproved() As String
            Get
                Return ResourceManager.GetString("EX_AccessAlreadyApproved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AccessAlreadyDenied() As String
            Get
                Return ResourceManager.GetString("EX_AccessAlreadyDenied", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AccessCreation() As String
            Get
                Return ResourceManager.GetString("EX_AccessCreation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AccessRequestNotFound() As String
            Get
                Return ResourceManager.GetString("EX_AccessRequestNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AccessRetrieval() As String
            Get
                Return ResourceManager.GetString("EX_AccessRetrieval", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AccessUpdate() As String
            Get
                Return ResourceManager.GetString("EX_AccessUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AccessWaiting() As String
            Get
                Return ResourceManager.GetString("EX_AccessWaiting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_ApplicationNotFound() As String
            Get
                Return ResourceManager.GetString("EX_ApplicationNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_AuthExpired() As String
            Get
                Return ResourceManager.GetString("EX_AuthExpired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_BadAuthSchema() As String
            Get
                Return ResourceManager.GetString("EX_BadAuthSchema", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_CannotValidateAccess() As String
            Get
                Return ResourceManager.GetString("EX_CannotValidateAccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_companyNotFound() As String
            Get
                Return ResourceManager.GetString("EX_companyNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_DeviceNotFound() As String
            Get
                Return ResourceManager.GetString("EX_DeviceNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_ExpiredLink() As String
            Get
                Return ResourceManager.GetString("EX_ExpiredLink", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_groupNotFound() As String
            Get
                Return ResourceManager.GetString("EX_groupNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_HeaderNotSet() As String
            Get
                Return ResourceManager.GetString("EX_HeaderNotSet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_InvalidData() As String
            Get
                Return ResourceManager.GetString("EX_InvalidData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_InvalidEmail() As String
            Get
                Return ResourceManager.GetString("EX_InvalidEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_InvalidToken() As String
            Get
                Return ResourceManager.GetString("EX_InvalidToken", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_loadingAccess() As String
            Get
                Return ResourceManager.GetString("EX_loadingAccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_LoadingAppInfo() As String
            Get
                Return ResourceManager.GetString("EX_LoadingAppInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_LoadingConfiguration() As String
            Get
                Return ResourceManager.GetString("EX_LoadingConfiguration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_LoadingUser() As String
            Get
                Return ResourceManager.GetString("EX_LoadingUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_loginAccessCompanyDenied() As String
            Get
                Return ResourceManager.GetString("EX_loginAccessCompanyDenied", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_loginAccessGroupDenied() As String
            Get
                Return ResourceManager.GetString("EX_loginAccessGroupDenied", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_ManagerEmailNotSet() As String
            Get
                Return ResourceManager.GetString("EX_ManagerEmailNotSet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_ManagerNotFound() As String
            Get
                Return ResourceManager.GetString("EX_ManagerNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_NewOldPassword() As String
            Get
                Return ResourceManager.GetString("EX_NewOldPassword", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_NoAuth() As String
            Get
                Return ResourceManager.GetString("EX_NoAuth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_NoAuthRequired() As String
            Get
                Return ResourceManager.GetString("EX_NoAuthRequired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_NoConfiguraztionFound() As String
            Get
                Return ResourceManager.GetString("EX_NoConfiguraztionFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_PasswordComplexity() As String
            Get
                Return ResourceManager.GetString("EX_PasswordComplexity", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_RecentPassword() As String
            Get
                Return ResourceManager.GetString("EX_RecentPassword", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_RequestUnauthorized() As String
            Get
                Return ResourceManager.GetString("EX_RequestUnauthorized", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_SSO_CONFIG() As String
            Get
                Return ResourceManager.GetString("EX_SSO_CONFIG", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_TokenExipred() As String
            Get
                Return ResourceManager.GetString("EX_TokenExipred", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_ValueNotSet() As String
            Get
                Return ResourceManager.GetString("EX_ValueNotSet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_VerificationExpired() As String
            Get
                Return ResourceManager.GetString("EX_VerificationExpired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EX_WrongOldPsw() As String
            Get
                Return ResourceManager.GetString("EX_WrongOldPsw", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_AccessRefused() As String
            Get
                Return ResourceManager.GetString("IN_AccessRefused", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_DeviceNotRegistered() As String
            Get
                Return ResourceManager.GetString("IN_DeviceNotRegistered", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_EmailAlreadyVerified() As String
            Get
                Return ResourceManager.GetString("IN_EmailAlreadyVerified", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_ErrorLogin() As String
            Get
                Return ResourceManager.GetString("IN_ErrorLogin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_LockedDevice() As String
            Get
                Return ResourceManager.GetString("IN_LockedDevice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_LockedUser() As String
            Get
                Return ResourceManager.GetString("IN_LockedUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_NoLogin() As String
            Get
                Return ResourceManager.GetString("IN_NoLogin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_NotFound() As String
            Get
                Return ResourceManager.GetString("IN_NotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_PasswordExpired() As String
            Get
                Return ResourceManager.GetString("IN_PasswordExpired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_UserNotEnabled() As String
            Get
                Return ResourceManager.GetString("IN_UserNotEnabled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_UserNotEnabledForExternal() As String
            Get
                Return ResourceManager.GetString("IN_UserNotEnabledForExternal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IN_UserNotRegistered() As String
            Get
                Return ResourceManager.GetString("IN_UserNotRegistered", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LT_Bypass() As String
            Get
                Return ResourceManager.GetString("LT_Bypass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LT_SSO() As String
            Get
                Return ResourceManager.GetString("LT_SSO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LT_UserPsw() As String
            Get
                Return ResourceManager.GetString("LT_UserPsw", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
