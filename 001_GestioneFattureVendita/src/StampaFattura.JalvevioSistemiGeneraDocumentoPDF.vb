' Builds the PDF layout of a sales invoice in a Siberix report. The entry method loads the
' billing-address record of the invoice's original holder, adds an A4 portrait section, and fills
' the header, footer and body in turn. The body is a one-column main table: its first row holds a
' nested table with the heading and the invoice rows, and a closing table follows. One Hashtable
' is passed from the row pass to that closing table. Each method catches its own exceptions and
' only logs them, so a failure leaves the report partly built instead of reaching the caller.
Imports System.Data.Odbc
Imports Siberix.Report.Alignment
Imports Siberix.Report.Section

Partial Public Class StampaFattura

    Private Sub JalvevioSistemi_GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            ' The holder's record is read in invoice-address mode. A missing or blank code means
            ' nothing usable came back, and the thrown exception goes straight to the catch below,
            ' before any section is added to the report.
            Dim AnagraficaIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoFatturazione, False, True, False, False, False)
            If (AnagraficaIntestatario.Codice Is Nothing OrElse AnagraficaIntestatario.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi")
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            Dim StampaReport As PWKernel.Report = New PWKernel.Report(Login)
            ' The header is drawn from the system connection DBSys, while the body below reads
            ' invoice data through DBData.
            StampaReport.Jalvevio_Header_V(Section, DBSys)
            JalvevioSistemi_GeneraDocumentoPDF_Footer(Section, TestataFattura, AnagraficaIntestatario)
            Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            JalvevioSistemi_GeneraDocumentoPDF_DatiDoc(DBData, ContainerDati, TestataFattura, AnagraficaIntestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub JalvevioSistemi_GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StileCellaFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Footer As Siberix.Report.Section.IFooter
            Footer = Section.AddFooter
            ' Repeat puts the footer on every page of the section. Its table has a fixed width of
            ' 575, and the optional notice cell takes relative width 80 of it.
            Footer.Repeat = True
            Footer.Height = 10
            Dim TabellaFooter As Siberix.Report.Table.ITable
            TabellaFooter = Footer.AddTable(10, 0)
            TabellaFooter.Width = New Siberix.Report.FixedWidth(575)
            ' DataFattura is compared as a yyyyMMdd number. With 20181231 the notice is skipped,
            ' and from 20190101 on it is added, but only when the holder's Nazione is 82.
            If Intestatario.Nazione = 82 AndAlso
                Not TestataFattura.DataFattura < 20190101 Then
                Dim Riga As Siberix.Report.Table.IRow = TabellaFooter.AddRow
                Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(80)
                Dim Testo As Siberix.Report.Text.IText = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Testo.Style = StileCellaFooter
                Testo.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If
            ' Page numbering belongs to the section, not to the footer table. It prints the
            ' "Pagina {0} di {1}" template in the same 8-point style, shifted by -3 on the Y axis.
            Dim PaginazioneFooter As Siberix.Report.Section.PageNumbering
            PaginazioneFooter = New Siberix.Report.Section.PageNumbering
            PaginazioneFooter.Template = "Pagina {0} di {1}"
            PaginazioneFooter.Style = StileCellaFooter
            PaginazioneFooter.OffsetY = -3
            PaginazioneFooter.Continue = False
            PaginazioneFooter.SkipFirst = False
            Section.PageNumbering = PaginazioneFooter
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub JalvevioSistemi_GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Creo la table principale con un'unica colonna che conterrà la tabella con l'indirizzo e la tabella di tutte le righe
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5
            ' The same Hashtable goes to both calls, so whatever the row pass stores in it reaches
            ' the closing table. If the two calls were swapped, the closing table would get it
            ' still empty.
            Dim ImponibiliConSpese As New Hashtable
            JalvevioSistemi_GeneraDocumentoPDF_Dati(DBData, TablePrincipale, TestataFattura, ImponibiliConSpese, Intestatario)
            JalvevioSistemi_GeneraDocumentoPDF_TabellaFooter(DBData, TablePrincipale, TestataFattura, ImponibiliConSpese, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub JalvevioSistemi_GeneraDocumentoPDF_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Only one cell is added here, so heading and rows share a single column, nested in
            ' their own zero-spacing table inside the main one.
            Dim CellaPrincipale As Siberix.Report.Table.ICell = TablePrincipale.AddRow.AddCell
            Dim TableDatiDoc As Siberix.Report.Table.ITable = CellaPrincipale.AddTable()
            TableDatiDoc.Spacings.All = 0
            ' The heading is added before the rows so that it renders above them. The rows receive
            ' ListaImponibili, the Hashtable that the caller later hands to the closing table.
            JalvevioSistemi_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, TableDatiDoc, TestataFattura, Intestatario)
            JalvevioSistemi_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TableDatiDoc, TestataFattura, ListaImponibili)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
