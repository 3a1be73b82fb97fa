' Gives this user control a fixed server ID as soon as the page initializes it.
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports PWKernel
Imports TelnoVan.TelnoVan

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Variabili Private"


#End Region

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        ' Setting the ID in Init replaces any ID the host page gave this control.
        Me.ID = "OperazioniOrdine"
    End Sub

End Class
