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
    Friend Class SupportPortal
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources.SupportPortal", GetType(SupportPortal).Assembly)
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
        
        Friend Shared ReadOnly Property argomentoNonValido() As String
            Get
                Return ResourceManager.GetString("argomentoNonValido", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property datiNonValidi() As String
            Get
                Return ResourceManager.GetString("datiNonValidi", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property dittaNonValida() As String
            Get
                Return ResourceManager.GetString("dittaNonValida", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property nonAutorizzatoATicket() As String
            Get
                Return ResourceManager.GetString("nonAutorizzatoATicket", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ticketGiaChiuso() As String
            Get
                Return ResourceManager.GetString("ticketGiaChiuso", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ticketGiaRiaperto() As String
            Get
                Return ResourceManager.GetString("ticketGiaRiaperto", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ticketNonValido() As String
            Get
                Return ResourceManager.GetString("ticketNonValido", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property tipologiaNonValida() As String
            Get
                Return ResourceManager.GetString("tipologiaNonValida", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
