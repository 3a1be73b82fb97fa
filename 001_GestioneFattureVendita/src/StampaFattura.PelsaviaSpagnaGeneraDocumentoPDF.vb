' Lays out a sales invoice as a PDF inside a Siberix report: one A4 portrait section gets a
' repeating header with logo and company block, a repeating page-number footer, and a data
' container holding one main table. Control runs from PelsaviaSpagna_GeneraDocumentoPDF to Header
' and Footer, then DatiDoc, which calls Dati (heading, then invoice lines) and afterwards
' TabellaFooter. DatiDoc creates one Hashtable, ListaImponibili, and passes the same instance to
' Dati first and TabellaFooter second, so that order must hold. Header and footer errors are
' logged and swallowed; body errors are logged and rethrown.
Imports System.Data.Odbc
Imports System.IO
Imports Siberix.Graphics
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text

Partial Public Class StampaFattura

#Region "Dichiarazioni"

#End Region

#Region "Pelsavia Spagna"

    ''' <summary>
    ''' Builds one A4 portrait section with its header, footer and data body. Errors of the body are
    ''' logged for the current user and passed on, so the print fails instead of publishing a partly
    ''' built section.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef Report As Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' AddSection appends a new section each call, so every invoice printed into the same
            ' report gets its own pages.
            Dim Section As ISection = Report.AddSection()
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            'header / footer
            PelsaviaSpagna_GeneraDocumentoPDF_Header(Section)
            ' Header and footer log their own errors without rethrowing, so a problem there leaves
            ' the section without them rather than stopping the print.
            PelsaviaSpagna_GeneraDocumentoPDF_Footer(Section)

            Dim ContainerDati As IContainer = Section.AddContainer("ContainerDati")
            PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc(DBData, ContainerDati, TestataFattura, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a header that repeats on every page and is 60 units high, with the logo at (25, 20) and
    ''' the company name in bold at x 310, y 20, and the details 8 units lower.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_Header(ByRef Section As ISection)
        Try
            'stili
            Dim StyleIntest As New Style(
                New Siberix.Graphics.Font("Arial", 6, FontStyle.Bold),
                Siberix.Graphics.Brushes.Black)
            Dim StyleOggetto As New Style(
                New Siberix.Graphics.Font("Arial", 6),
                Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            Dim PathLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.AziendaleStampe, "GENERIC", "",
                                                        "", 0, "") & "LogoAzienda.png"
            ' The logo is optional; if the file is absent the header shows only the company text.
            If File.Exists(PathLogo) Then
                Dim ImageSrc As New Siberix.Graphics.Image(PathLogo)
                Header.AddImage(ImageSrc, 25, 20)
            End If

            Dim TextAzienda As IText = Header.AddText(310, 20)
            TextAzienda.Style = StyleIntest
            TextAzienda.Alignment = TextAlignment.Left
            TextAzienda.AddContent("Empresa Ejemplo, S.L.")

            TextAzienda = Header.AddText(310, 28)
            TextAzienda.Style = StyleOggetto
            TextAzienda.Alignment = TextAlignment.Left
            ' Joining the lines with Environment.NewLine puts them into one text item, so a single
            ' AddContent prints them stacked.
            Dim Txt As String = "NIF: B00000000"
            Txt &= System.Environment.NewLine & "Calle Ejemplo, 1"
            Txt &= System.Environment.NewLine & "00000 Ciudad (Provincia)"
            Txt &= System.Environment.NewLine & "telefono: (+34) 900000000"
            Txt &= System.Environment.NewLine & "email: info@empresa.example"
            Txt &= System.Environment.NewLine & "www.empresa.example"
            TextAzienda.AddContent(Txt)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating footer band 20 units high; the page numbering is built here with localized
    ''' words from Language.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_Footer(ByRef Section As ISection)
        Try
            Dim StyleOggetto As New Style(
                New Siberix.Graphics.Font("Arial", 8),
                Siberix.Graphics.Brushes.Black)

            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 20

            Dim PageNumber As New PageNumbering()
            PageNumber.Template = Language("pelsaviaspagna_pagina") & " {0} " & Language("pelsaviaspagna_di") & " {1}"
            PageNumber.Style = StyleOggetto
            PageNumber.OffsetY = -3
            PageNumber.Continue = False
            PageNumber.SkipFirst = False
            ' The numbering is attached to the section, while the footer itself only reserves its
            ' band.
            Section.PageNumbering = PageNumber

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full-width main table (RelativeWidth 100) with spacing of 20 at top, left and
    ''' right and 5 at the bottom, and fills it in two steps.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TablePrincipale As ITable = Container.AddTable()
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5
            ' A new empty Hashtable for each invoice, so nothing from an earlier call carries
            ' over.
            Dim ListaImponibili As New Hashtable
            PelsaviaSpagna_GeneraDocumentoPDF_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestario)
            PelsaviaSpagna_GeneraDocumentoPDF_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure in Dati is logged there, here and again in
            ' PelsaviaSpagna_GeneraDocumentoPDF, so one error can produce three log records.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Puts one row with one cell in the main table and nests TableSxDx inside it; Intestazione
    ''' runs before RigheDoc so the heading is placed above the invoice lines.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim RowPrincipale_1 As IRow = TablePrincipale.AddRow()
            Dim CellaPrincipale As ICell = RowPrincipale_1.AddCell()
            Dim TableSxDx As ITable = CellaPrincipale.AddTable()
            ' Zero spacing keeps the nested table flush in its cell; the margins come from the
            ' outer table.
            TableSxDx.Spacings.All = 0

            PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, TableSxDx, TestataFattura)
            PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TableSxDx, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#End Region

End Class
