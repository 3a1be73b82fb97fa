' Server control that stores a login, a container identifier and a TelnoVan helper created from
' that login.
Imports System.Web.UI
Imports System.Web.UI.WebControls


Imports TelnoVan.TelnoVan
Public Class UIElement
    Inherits System.Web.UI.Control
    Public ContainerID As String
    Public Utility As TelnoVan.TelnoVan
    Public Login As StrutturaLogin


    Sub New(_Login As StrutturaLogin, _ContainerID As String)
        Login = _Login
        ContainerID = _ContainerID
        ' This runs after Login is assigned, so the helper is built from the login passed to this
        ' constructor.
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
End Class
