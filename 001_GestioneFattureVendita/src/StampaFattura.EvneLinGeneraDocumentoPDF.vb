' Builds sales-invoice PDFs with the Siberix report library. The batch function selects invoice
' keys by date range and optional number range. It loads each invoice header and billing party,
' adds a document for each invoice to one shared Report, publishes that Report once to a network
' path and returns the encrypted path. The EvneLin routines lay out one invoice as an A4 section
' with a header, a page-numbered footer and a container whose full-width table is filled first
' with the heading and lines, then with a footer table, both steps sharing one Hashtable. Body
' errors are logged and rethrown, while header and footer errors are only logged.
Partial Public Class StampaFattura

#Region "Implementazione PelsaviaSpagna"

    ''' <summary>
    ''' Returns the encrypted path of one PDF holding every invoice found, or an empty string if any
    ''' step throws; the error is logged and nothing is returned for the invoices already laid out.
    ''' </summary>
    Public Function PelsaviaSpagna_GeneraStampainBloccoFatture(ByRef DBData As Odbc.OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal NumeroInizio As String, ByVal NumeroFine As String) As String
        Try
            ' The name carries the day and a unique suffix, so each run targets its own path.
            Dim NomeFileFatture As String = "FattureVendita_" & DateTime.Now.ToString("yyyyMMdd") & "_" & Guid.NewGuid().ToString("N") & ".pdf"
            Dim PathFatture As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.NetworkPath, "GENERIC", "", "", 0, "") & NomeFileFatture
            Dim Report As New Siberix.Report.Report

            ' The integer dates are concatenated into the text and both ends are inclusive, so
            ' DataInizio 20240101 and DataFine 20240131 select the whole range between those two
            ' values.
            Dim SQL As String = "SELECT CHIAVE FROM dt_fatven_head " & _
                " WHERE DATAFATTURA >= " & DataInizio & " AND DATAFATTURA <= " & DataFine
            ' An empty string means no lower bound; otherwise a positional placeholder is
            ' appended.
            If NumeroInizio <> "" Then
                SQL += " AND NUMEROFATTURA >= ? "
            End If
            If NumeroFine <> "" Then
                SQL += " AND NUMEROFATTURA <= ?"
            End If

            Dim DA As New Odbc.OdbcDataAdapter(SQL, DBData)
            ' ODBC binds placeholders by position and ignores the names, so the parameters must be
            ' added in the same order and under the same conditions as the placeholders above.
            If NumeroInizio <> "" Then
                DA.SelectCommand.Parameters.AddWithValue("@NumeroInizio", NumeroInizio)
            End If
            If NumeroFine <> "" Then
                DA.SelectCommand.Parameters.AddWithValue("@NumeroFine", NumeroFine)
            End If
            Dim Tabella As New DataTable
            DA.Fill(Tabella)

            ' Each key is reloaded in full, and every document is appended to the same Report, so
            ' the output keeps the row order that Fill returned.
            For Each Riga As DataRow In Tabella.Rows
                'prelevo le informazioni della testata
                Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CInt(Riga("CHIAVE")))
                Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, _
                                                               TestataFattura.IntestatarioOriginale, _
                                                               PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Fatturazione, _
                                                               False, _
                                                               True, _
                                                               True, _
                                                               False, _
                                                               False)
                PelsaviaSpagna_GeneraDocumentoPDF(DBData, Report, TestataFattura, Intestatario)
            Next
            ' Publishing happens only after the loop, so a failure on any single invoice jumps to
            ' the Catch and no file is written for the run.
            Report.Publish(PathFatture, Siberix.Report.FileFormat.PDF)

            ' The caller gets the path only in the encrypted form produced by CryptData.
            Return Utility.CryptData(PathFatture)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

#End Region

#Region "Implementazione EvneLin"

    ''' <summary>
    ''' Adds one A4 portrait section for this invoice to the shared Report. Errors of the body are
    ''' logged and passed on, so the print fails instead of publishing a partly built section.
    ''' </summary>
    Private Sub EvneLin_GeneraDocumentoPDF(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, _
                                                                   TestataFattura.IntestatarioOriginale, _
                                                                   PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Fatturazione, _
                                                                   False, _
                                                                   True, _
                                                                   False, _
                                                                   False, _
                                                                   False)
            ' A blank code is treated as a failed lookup, so the section is never added for a
            ' party that could not be loaded.
            If Trim(Intestatario.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            Dim Section As Siberix.Report.Section.ISection
            ' The header and footer are attached before the data container, so they belong to this
            ' section only and repeat on each of its pages.
            Section = Report.AddSection

            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' Header
            EvneLin_GeneraDocumentoPDF_Header(Section)
            ' Footer
            EvneLin_GeneraDocumentoPDF_Footer(Section)

            Dim Container As Siberix.Report.IContainer
            Container = Section.AddContainer("ContainerDati")
            EvneLin_GeneraDocumentoPDF_DatiDoc(DBData, Container, TestataFattura, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    Private Sub EvneLin_GeneraDocumentoPDF_Header(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileSottotitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            ' Repeat puts the same header on every page of the section, and the 60-unit height
            ' reserves that space above the body.
            Header.Repeat = True
            Header.Height = 60

            Dim PathImage As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ExePath, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            ' The logo is optional, and if the file is missing the header keeps only the text.
            If (IO.File.Exists(PathImage)) Then
                Dim Immagine As New Siberix.Graphics.Image(PathImage)
                Header.AddImage(Immagine, 25, 35)
            End If

            ' The text block starts at x 310, leaving the left side for the logo placed at 25,35.
            Dim TitoloEmittente As Siberix.Report.Text.IText = Header.AddText(310, 20)
            TitoloEmittente.Style = StileSottotitolo
            TitoloEmittente.Alignment = Siberix.Report.TextAlignment.Left
            Dim StringaTitoloEmittente As String = "<b>Azienda Esempio Srl a socio unico</b>"
            StringaTitoloEmittente += "<BR>Sede legale: Via Esempio, 1 00100 Città (XX) Cap soc i.v. euro 50.000,00"
            StringaTitoloEmittente += "<BR>Sede operativa: Via Prova 10 00100 Città XX     C.F. e  P.I. 00000000000"
            StringaTitoloEmittente += "<BR>Tel :+39 000 0000000 Fax :+39 000 0000001 www.azienda.example email:info@azienda.example "
            StringaTitoloEmittente += "<BR><b>Soggetta all'attività di direzione e coordinamento esercitata dalla società Capogruppo Esempio Srl</b>"
            StringaTitoloEmittente += "<BR>Via Prova 10 00100 Città XX       C.F. e P.I. 00000000001"
            ' AddRichContent reads the b and BR tags in the string, so the lines break and bold
            ' where those tags sit.
            TitoloEmittente.AddRichContent(StringaTitoloEmittente)

        Catch ex As Exception
            ' The error is only logged here, so a failed header still lets the invoice body be
            ' built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub EvneLin_GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim StilePiedinoPagina As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 20

            ' Parametri della numerazione delle pagine
            Dim PagNumbering As New Siberix.Report.Section.PageNumbering()
            ' The first placeholder receives the current page and the second the page count, so
            ' page 2 of 3 prints as "Pagina 2 di 3".
            PagNumbering.Template = "Pagina {0} di {1}"
            PagNumbering.Style = StilePiedinoPagina
            PagNumbering.OffsetY = -3
            ' Continue set to False restarts the count for this section, so each invoice numbers
            ' its own pages from 1, and SkipFirst False prints the number on the first page too.
            PagNumbering.Continue = False
            PagNumbering.SkipFirst = False
            Section.PageNumbering = PagNumbering

        Catch ex As Exception
            ' As with the header, a footer error is logged and swallowed, so the document is still
            ' produced without page numbers.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub EvneLin_GeneraDocumentoPDF_DatiDoc(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TablePrincipale As Siberix.Report.Table.ITable
            TablePrincipale = Container.AddTable()

            ' The table spans the whole container width, with 20-unit margins on top and sides and
            ' 5 at the bottom.
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100.0F)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' hashtable che conterra' gli imponibili e l'iva calcolati per cui estrarre il dato
            Dim ListaImponibili As New Hashtable

            EvneLin_GeneraDocumentoPDF_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
            EvneLin_GeneraDocumentoPDF_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrowing carries the failure up to the section builder, which logs it again and
            ' throws it on.
            Throw
        End Try
    End Sub

    Private Sub EvneLin_GeneraDocumentoPDF_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim Row As Siberix.Report.Table.IRow
            ' The whole invoice body goes into one row and one cell of the main table, inside a
            ' nested table with zero spacing so it sits flush within the outer margins.
            Row = TablePrincipale.AddRow()

            Dim CellDati As Siberix.Report.Table.ICell
            CellDati = Row.AddCell()

            Dim TableDati As Siberix.Report.Table.ITable
            TableDati = CellDati.AddTable()
            TableDati.Spacings.All = 0

            ' intestazione fattura
            EvneLin_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, TableDati, TestataFattura, Intestatario)
            ' righe della fattura
            EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, TableDati, TestataFattura, ListaImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#End Region

End Class
