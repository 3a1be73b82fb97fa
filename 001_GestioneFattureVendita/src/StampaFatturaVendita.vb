' Builds an invoice as an A4 portrait Siberix report: a repeating header with the logo and company
' details, a footer with page numbering, and a body with the document data. The main routine adds
' the section and the header and footer first, then loads the customer record and hands it to the
' body chain. The body runs DatiDoc, which calls Dati (heading, then lines) and then
' TabellaFooter. One Hashtable created in DatiDoc is passed ByRef through Dati to the lines step
' and then to the table footer step.
Imports System.Data.Odbc
Imports PWKernel.FunzioniFattureVendita
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Graphics
Imports System.IO
Imports PWKernel

Partial Public Class StampaFattura

#Region " Stampa Fatture con layout Dallevan "

    ''' <summary>
    ''' The header and footer steps log their own errors and do not rethrow. A failure of the body
    ''' is logged and passed on, so the print fails instead of returning a partly built report.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report,
                                            TestataFattura As TestataFatturaVendita)
        Dim Intestatario As FunzioniElementi.AnagraficaElementi
        Try
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            Dallevan_GeneraDocumentoPDF_Header(Section)

            Dallevan_GeneraDocumentoPDF_Footer(Section)

            ' The customer is fetched by the invoice's original holder code, using the first
            ' address found.
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale,
                                                                      FunzioniElementi.ModalitaRecuperoindirizzi.PrimoIndirizzoTrovato, False, True, False, False, False)

            ' A missing customer code throws here, before the data container is added, so the
            ' print fails.
            If If(Intestatario.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            Dim ContainerDati As IContainer = Section.AddContainer("ContainerDati")
            Dallevan_GeneraDocumentoPDF_DatiDoc(DBData, ContainerDati, TestataFattura, Intestatario)

        Catch ex As Exception
            ' The bare Throw rethrows the same exception with its stack trace, after the error has
            ' been logged once at this level.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Uses its own connection opened from Login.DBString, not the caller's. Any error, including a
    ''' missing company heading, is only logged, so the report goes on with a partial or empty
    ''' header.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_Header(ByRef Section As Siberix.Report.Section.ISection)

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBString
            DBData.Open()

            Dim PercorsoImageLogoAzienda As String
            Dim StyleDatiAzienda As New Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader
            ' Repeat makes the 60-high header appear on every page of the section.
            Header.Repeat = True
            Header.Height = 60

            ' The logo file name is appended to the generic absolute path. When the file does not
            ' exist, no image is added and the header holds only the text.
            PercorsoImageLogoAzienda = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.FileSystemAbsolute,
                                                          "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            'Inserisco il logo dell'azienda
            If File.Exists(PercorsoImageLogoAzienda) Then
                Dim LogoImage As New Siberix.Graphics.Image(PercorsoImageLogoAzienda)
                Header.AddImage(LogoImage, 25, 35)
            End If

            'Inserisco i dati dell'azienda
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda

            Intestazione = FunzioniPegasoWeb.RecuperaIntestazioneAzienda(DBData, Login.Azienda)
            ' If(..., "") turns a Nothing code into an empty string, so Trim cannot fail on
            ' Nothing.
            If If(Intestazione.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim IntestazioneAzienda As Siberix.Report.Text.IText
            ' The text block starts at x 310, to the right of the logo placed at x 25.
            IntestazioneAzienda = Header.AddText(310, 20)
            IntestazioneAzienda.Style = StyleDatiAzienda
            IntestazioneAzienda.Alignment = TextAlignment.Left

            Dim StrInt As String
            ' Rich-content markup: <b> bolds the name and each <BR> starts a new line. Fields are
            ' joined without checks, so empty values leave gaps. For example, an empty Telefono2
            ' gives "Telefono1  Telefono3" with a double space.
            StrInt = "<b>" & Intestazione.RagioneSociale & "</b>"
            StrInt = StrInt & "<BR>" & Intestazione.Recapito1 & "  " & Intestazione.CapSociale
            StrInt = StrInt & "<BR>" & Intestazione.Recapito2
            StrInt = StrInt & "<BR> P.I. e C.F. " & Intestazione.PartitaIva & " " & Intestazione.RegistroImp
            StrInt = StrInt & "<BR>" & Intestazione.Telefono1 & " " & Intestazione.Telefono2 & " " & Intestazione.Telefono3
            StrInt = StrInt & "<BR>" & Intestazione.Web & " " & Intestazione.Mail1

            IntestazioneAzienda.AddRichContent(StrInt)

            ' After this Close, the Finally check sees the connection closed and skips it. Close
            ' runs there only when an exception left the connection open.
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Sub

    Private Sub Dallevan_GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)

        Try

            Dim StyleNumPag As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 20

            Dim NumPag As New Siberix.Report.Section.PageNumbering
            ' The page words come from Language lookups. {0} and {1} are the slots the library
            ' fills with page numbers.
            NumPag.Template = Language("dallevan_pagina") & " {0} " & Language("dallevan_di") & " {1}"
            NumPag.Style = StyleNumPag
            NumPag.OffsetY = -3
            NumPag.Continue = False
            ' With SkipFirst False, the first page is numbered as well.
            NumPag.SkipFirst = False

            ' The numbering is set on the section. The footer object only reserves a 20-high band
            ' that repeats on each page.
            Section.PageNumbering = NumPag

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    Private Sub Dallevan_GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As IContainer,
                                                    TestataFattura As TestataFatturaVendita, Intestatario As FunzioniElementi.AnagraficaElementi)

        Try

            ' The outer table spans the full width, with spacing of 20 at top, right and left and
            ' 5 at the bottom.
            Dim TablePrincipale As ITable = Container.AddTable
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' Starts empty for each print. The lines step and the table footer step both receive
            ' this same instance.
            Dim ListaImponibili As New Hashtable

            Dallevan_GeneraDocumentoPDF_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

            ' A failed line pass throws, so this never reads an empty or partial table.
            Dallevan_GeneraDocumentoPDF_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    Private Sub Dallevan_GeneraDocumentoPDF_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As ITable,
                                                 TestataFattura As TestataFatturaVendita, ByRef ListaImponibili As Hashtable,
                                                 Intestatario As FunzioniElementi.AnagraficaElementi)

        Try
            Dim RowPrincipale As IRow = TablePrincipale.AddRow
            Dim CellPrincipale As ICell

            CellPrincipale = RowPrincipale.AddCell
            ' A single row and cell wraps an inner table. The heading and the lines are both
            ' written into this inner table, in that order.
            Dim TableInterna As ITable = CellPrincipale.AddTable
            ' Zero spacing keeps the inner table from adding padding inside the outer cell.
            TableInterna.Spacings.All = 0

            Dallevan_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, TableInterna, TestataFattura)

            Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TableInterna, TestataFattura, ListaImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrowing stops DatiDoc before TabellaFooter, so no totals are drawn for a failed
            ' body.
            Throw
        End Try

    End Sub

#End Region

End Class
