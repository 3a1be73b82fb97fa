Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections.Generic
Imports System.Math
Imports System.Globalization
Imports TelnoVan
Imports PWKernel
Imports ControlliGrafici
Imports ControlliWeb.Controlli.Uploader

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Costanti, Variabili, Oggetti e Strutture"

    'Dizionario per la gestione della lingua delle interfaccie
    Dim ListaParametriPegasoWeb As Dictionary(Of String, String)
    Dim ListaModuli As Dictionary(Of String, String)
    Dim ListaFunzioniCommessa As Dictionary(Of String, String) ' dizionario utile per la gestione delle autorizzazioni alle funzioni sulle commesse

    Dim FunzioniAllestimenti As PWKernel.FunzioniAllestimentiVendita

    Private NumeroDecimaliTotali As Integer ' numero di decimali da considerare nelle visualizzazioni dei grafici di totale

#End Region

#Region "Gestione base"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        ' The fixed ID is the prefix of every child control's ClientID and UniqueID, so posted
        ' values and view state map back to the same controls on each request. It is set in Init
        ' so later phases already see it. Two instances in one naming container would get the same
        ' ID.
        Me.ID = "OperazioniFatture"

    End Sub

#End Region

End Class
