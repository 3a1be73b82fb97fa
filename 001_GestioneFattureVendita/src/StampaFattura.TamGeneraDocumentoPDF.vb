' Builds the layout of a sales invoice as a PDF inside a Siberix report: an A4 portrait section
' gets a shared header, a page-numbered footer, then a container whose table holds the heading,
' the invoice rows and a closing footer table. One hashtable is created per document and handed
' first to the rows step, then to the footer-table step. The footer and the heading-plus-rows
' steps log and swallow their errors. The document-data step and the entry method log and rethrow
' theirs.
Imports System.Data.Odbc

Partial Public Class StampaFattura

#Region "Stampa Fattura TAM"
    Private Sub Tam_GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Report As Siberix.Report.Report, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        ' Each helper catches and logs its own exceptions, so a failed step does not stop the
        ' later ones. Failures that reach this method are logged and passed on to the caller.
        Try
            ' Page size and orientation are set on the new section before any header, footer or
            ' content is attached to it.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Vertical

            Dim WSReport As New PWKernel.Report(Login)
            ' The shared header reads from the system connection, not the data connection.
            WSReport.TAM_Header_V(Section, DBsys, "")
            Tam_GeneraDocumentoPDF_Footer(Section)

            ' Invoice content goes into a named container added after the header and footer are in
            ' place.
            Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            Tam_GeneraDocumentoPDF_DatiDoc(DBData, ContainerDati, TestataFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    Private Sub Tam_GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' Arial 8 in black, used only for the page-number text.
            Dim s As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim FT As Siberix.Report.Section.IFooter
            FT = Section.AddFooter()
            ' The footer is repeated on every page and reserves 20 units of height.
            FT.Repeat = True
            FT.Height = 20

            Dim pn As New Siberix.Report.Section.PageNumbering
            ' The label comes from two language lookups around the placeholders {0} and {1}.
            pn.Template = Language.Item("dallevan_pagina") + " {0} " + Language.Item("dallevan_di") + " {1}"
            pn.Style = s
            pn.OffsetY = -3
            pn.Continue = False
            pn.SkipFirst = False

            Section.PageNumbering = pn

        Catch ex As Exception
            ' The error is not rethrown, so the entry method still goes on to build the data
            ' container.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub Tam_GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            ' The customer record is loaded with the electronic-invoice address mode.
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.FatturaElettronica, False, True, False, False, False)
            ' A missing or blank customer code throws here. The catch below logs it and passes it
            ' on to the caller.
            If (Intestatario.Codice Is Nothing OrElse Intestatario.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi")

            Dim Table As Siberix.Report.Table.ITable = Container.AddTable()
            ' The outer table spans the full width of its container.
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5

            ' The rows step gets this hashtable first and the footer table step gets it
            ' afterwards, so the footer sees whatever the rows step left in it.
            Dim ListaImponibili As New Hashtable

            Tam_GeneraDocumentoPDF_Dati(DBData, Table, TestataFattura, ListaImponibili, Intestatario)
            Tam_GeneraDocumentoPDF_TabellaFooter(DBData, Table, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    Private Sub Tam_GeneraDocumentoPDF_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' A single row and cell hold a nested table for the heading and rows.
            Dim Row1 As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            Dim C1 As Siberix.Report.Table.ICell = Row1.AddCell
            Dim TableIntestazione As Siberix.Report.Table.ITable = C1.AddTable

            TableIntestazione.Spacings.Top = 20
            TableIntestazione.Spacings.Right = 20
            TableIntestazione.Spacings.Left = 20
            TableIntestazione.Spacings.Bottom = 5
            Tam_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, TableIntestazione, TestataFattura, Intestatario)

            ' Rows are added to the same nested table after the heading, so they appear below it.
            Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TableIntestazione, TestataFattura, ListaImponibili)
        Catch ex As Exception
            ' The error is swallowed here, so the footer table is still built even when the
            ' heading or rows fail.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
