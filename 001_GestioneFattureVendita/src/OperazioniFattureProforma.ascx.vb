' ASP.NET user control that keeps two string dictionaries, three PWKernel helper objects and
' several integer settings as per-instance state, and gives itself a fixed ID during Init.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    Private ListaParametri As Dictionary(Of String, String)
    Private ListaParametriPegasoWeb As Dictionary(Of String, String)

    Private FunzioniListini As PWKernel.FunzioniListini
    Private FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
    Private FunzioniDDTTrasporto As PWKernel.FunzioniDDTTrasporto

    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer
    Private NumeroRigheAutocompletamento As Integer

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Setting the ID during Init overrides any ID the host page assigned, so client IDs and
        ' FindControl lookups for this control's children stay the same on every request.
        Me.ID = "OperazioniFattureProforma"
    End Sub

End Class
