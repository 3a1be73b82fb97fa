' Builds the DorvaVia invoice section and supplies steps for other layouts, each forwarding with
' the same arguments. DorvaVia_GeneraDocumentoPDF loads the billing party and adds an A4 portrait
' section with the EvneLin footer. It nests a zero-spacing data table inside a 20-point-margined
' outer table. One Hashtable, created per call, carries taxable amounts from the rows step to the
' totals step. The totals step gets the outer table, not the nested one.
Imports System.Data.Odbc
Imports Siberix.Report.Table
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniElementi

' The EvneLin, MellaliaTec and JalvevioSistemi layouts share one line table (columns 50/5/10/10/10/10/5),
' so each step here runs the same-shaped step of a sibling layout.
Partial Public Class StampaFattura

    Private Sub DorvaVia_GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As TestataFatturaVendita)
        Try
            Dim Intestatario As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, ModalitaRecuperoindirizzi.Fatturazione, False, True, False, False, False)
            ' A blank code means the party was not found. The throw comes before AddSection, so no
            ' partial section is left in Report.
            If Trim(Intestatario.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            ' No header is added for this layout; only the shared EvneLin footer repeats on the
            ' pages.
            EvneLin_GeneraDocumentoPDF_Footer(Section)
            Dim TablePrincipale As ITable = Section.AddContainer("ContainerDati").AddTable()
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5
            ' New for each invoice, so VAT totals never carry over from an earlier call.
            Dim ListaImponibili As New Hashtable
            Dim TableDati As ITable = TablePrincipale.AddRow().AddCell().AddTable()
            ' Zero spacing keeps the heading and line table flush with the outer table's margins.
            TableDati.Spacings.All = 0
            ' Heading, then rows (which fill ListaImponibili), then the totals that read it.
            DorvaVia_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, TableDati, TestataFattura, Intestatario)
            DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TableDati, TestataFattura, ListaImponibili)
            DorvaVia_GeneraDocumentoPDF_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            ' Logged for the current user, then rethrown with its stack trace so the caller stops
            ' building the report.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the Jalvevio rows step below, this variant also takes Intestatario and passes it on.
    ''' </summary>
    Private Sub EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        MellaliaTec_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
    End Sub

    Private Sub MellaliaTec_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByVal Table As ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)
        EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, Table, TestataFattura, ElencoImponibili)
    End Sub

    Private Sub MellaliaTec_GeneraDocumentoPDF_Divider(ByRef DBData As OdbcConnection, ByVal TablePrincipale As ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal Intestatario As AnagraficaElementi)
        EvneLin_GeneraDocumentoPDF_Divider(DBData, TablePrincipale, TestataFattura, Intestatario)
    End Sub

    Private Sub JalvevioSistemi_GeneraDocumentoPDF_DatiDoc_Intestazione(ByRef DBData As OdbcConnection, ByVal TablePrincipale As ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal Intestatario As AnagraficaElementi)
        EvneLin_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, TablePrincipale, TestataFattura, Intestatario)
    End Sub

    Private Sub JalvevioSistemi_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        ' Jalvevio takes its rows from DorvaVia but its heading and totals from EvneLin.
        DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TablePrincipale, TestataFattura, ListaImponibili)
    End Sub

    Private Sub JalvevioSistemi_GeneraDocumentoPDF_TabellaFooter(ByRef DBData As OdbcConnection, ByVal Table As ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        ' ByVal still passes the same Hashtable reference, so the totals see what the rows step
        ' stored.
        EvneLin_GeneraDocumentoPDF_TabellaFooter(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)
    End Sub

End Class
