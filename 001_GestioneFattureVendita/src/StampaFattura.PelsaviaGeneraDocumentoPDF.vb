' Builds one invoice as a PDF section. The entry method adds an A4 portrait section, attaches a
' header and a footer to it, then fills a named container with the body. The body is a main table:
' one nested table carries the heading and the document rows, and a table footer follows. A single
' Hashtable is created per body and handed first to the row builder and then to the table footer
' builder, so that call order must be kept. Header and footer errors are only logged, while body
' errors are logged and rethrown at every level.
Imports Siberix.Report
Imports System.IO
Imports Siberix.Graphics
Imports System.Drawing.Color
Imports TelnoVan
Imports System.Data.Odbc
Imports PWKernel
Imports PWKernel.Constants

Partial Public Class StampaFattura

    ''' <summary>
    ''' Adds one A4 portrait section to Report with a header, a footer and the body table. A failure
    ''' of the body is logged and passed on, so the caller does not publish a partly built report.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim Section As Section.ISection = Report.AddSection()

            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            ' Header and footer are attached to the section itself rather than to the data
            ' container, so they stay outside the body table.
            Pelsavia_GeneraDocumentoPDF_Header(Section)
            Pelsavia_GeneraDocumentoPDF_Footer(Section)

            Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            Pelsavia_GeneraDocumentoPDF_DatiDoc(DBData, ContainerDati, TestataFattura, Intestatario)
        Catch ex As Exception
            ' The header and footer builders log their own errors, so a failing header does not
            ' stop the footer or body from being added.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Throw
        End Try
    End Sub

    Private Sub Pelsavia_GeneraDocumentoPDF_Header(ByRef Section As Section.ISection)
        Try
            Dim StileTitolo As New Siberix.Report.Text.Style(New Font("Arial", 6, FontStyle.Bold), Brushes.Black)
            Dim StileComplementi As New Siberix.Report.Text.Style(New Font("Arial", 6), Brushes.Black)
            Dim SectionHeader As Section.IHeader = Section.AddHeader()

            ' Repeat is set so the header is drawn again on each page, inside a fixed 60-unit band
            ' that the logo and text must fit into.
            SectionHeader.Repeat = True
            SectionHeader.Height = 60

            ' The logo file name is fixed and joined to the generic folder path; when the file is
            ' absent the header is still built, just without an image.
            Dim LogoAziendaPath As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaGeneric, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If File.Exists(LogoAziendaPath) = True Then
                Dim Picture As New Image(LogoAziendaPath)
                SectionHeader.AddImage(Picture, 25, 20)
            End If

            ' Text starts at x 310, leaving the left side for the logo at x 25. The second block
            ' sits at y 28, 8 units below the 6-point title.
            Dim Text As Siberix.Report.Text.IText = SectionHeader.AddText(310, 20)
            Text.Style = StileTitolo
            Text.Alignment = TextAlignment.Left
            Text.AddContent("OBBETEC HOLDING SRL")

            Text = SectionHeader.AddText(310, 28)
            Text.Style = StileComplementi
            Text.Alignment = TextAlignment.Left
            ' These lines are fixed text joined with Environment.NewLine into one content block,
            ' and none of it comes from the invoice or the customer.
            Dim Descrizione As String = "Cap. soc. euro 16.600,00          C.F. e P.I. 01234567890"
            Descrizione += Environment.NewLine & "Via Esempio 1 00000 Cittadina (XX)"
            Descrizione += Environment.NewLine & "Tel: +39 000 0000001 +39 000 0000002 Fax:  +39 000 0000003"
            Descrizione += Environment.NewLine & "email: info@azienda.example"
            Descrizione += Environment.NewLine & "www.azienda.example"
            Text.AddContent(Descrizione)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub

    Private Sub Pelsavia_GeneraDocumentoPDF_Footer(ByRef Section As Section.ISection)
        Try
            Dim StileTesto As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)

            Dim SectionFooter As Section.IFooter = Section.AddFooter()
            SectionFooter.Repeat = True
            SectionFooter.Height = 20

            Dim PageNumbering As New Section.PageNumbering
            ' The placeholders take the current page and the page count, so page 2 of 5 prints as
            ' "Pagina 2 di 5".
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StileTesto
            PageNumbering.OffsetY = -3
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub

    Private Sub Pelsavia_GeneraDocumentoPDF_DatiDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TablePrincipale As Table.ITable = Container.AddTable()

            ' The table spans the full container width, with 20 units of spacing on the top and
            ' sides but only 5 at the bottom.
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' The table is empty at this point and lives only for this one document, so values
            ' never carry over between invoices.
            Dim ListaImponibili As New Hashtable
            Pelsavia_GeneraDocumentoPDF_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
            Pelsavia_GeneraDocumentoPDF_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Throw
        End Try
    End Sub

    Private Sub Pelsavia_GeneraDocumentoPDF_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' The heading and rows go into a table nested in a single cell of a new main-table
            ' row. Zero spacing stops it adding padding inside the main table's own spacing.
            Dim TableRow As Table.IRow = TablePrincipale.AddRow()
            Dim TableCell As Table.ICell = TableRow.AddCell()
            Dim Table As Table.ITable = TableCell.AddTable()
            Table.Spacings.All = 0

            ' The heading is built before the rows so it comes first in the nested table.
            Pelsavia_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, Table, TestataFattura)
            Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, Table, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' The rethrow means the same exception is logged again by DatiDoc and by the entry
            ' method before it reaches the caller.
            Throw
        End Try
    End Sub

End Class
