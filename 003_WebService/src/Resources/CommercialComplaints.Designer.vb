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
    Friend Class CommercialComplaints
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources.CommercialComplaints", GetType(CommercialComplaints).Assembly)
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
        
        Friend Shared ReadOnly Property allegatoNonTrovato() As String
            Get
                Return ResourceManager.GetString("allegatoNonTrovato", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property casisticaNonValida() As String
            Get
                Return ResourceManager.GetString("casisticaNonValida", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property categoriaNonValida() As String
            Get
                Return ResourceManager.GetString("categoriaNonValida", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ddtNonValido() As String
            Get
                Return ResourceManager.GetString("ddtNonValido", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property documentoNonValido() As String
            Get
                Return ResourceManager.GetString("documentoNonValido", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property eliminaReclamoNonNuovo() As String
            Get
                Return ResourceManager.GetString("eliminaReclamoNonNuovo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property entitaNonValida() As String
            Get
                Return ResourceManager.GetString("entitaNonValida", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property installazioneNonValida() As String
            Get
                Return ResourceManager.GetString("installazioneNonValida", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property motivoNonValido() As String
            Get
                Return ResourceManager.GetString("motivoNonValido", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property nonAutorizzatoAReclamo() As String
            Get
                Return ResourceManager.GetString("nonAutorizzatoAReclamo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property prodottoNonCombacia() As String
            Get
                Return ResourceManager.GetString("prodottoNonCombacia", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property qtaNonValida() As String
            Get
                Return ResourceManager.GetString("qtaNonValida", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property quantitaEtichReclamo() As String
            Get
                Return ResourceManager.GetString("quantitaEtichReclamo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property quantitaSuperata() As String
            Get
                Return ResourceManager.GetString("quantitaSuperata", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property reclamoNonValido() As String
            Get
                Return ResourceManager.GetString("reclamoNonValido", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property reclamoOrigineNonValido() As String
            Get
                Return ResourceManager.GetString("reclamoOrigineNonValido", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property tipologiaNonValida() As String
            Get
                Return ResourceManager.GetString("tipologiaNonValida", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
