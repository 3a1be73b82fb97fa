' Builds a machine-parameter sheet for one production order as an A4 PDF with the Siberix report
' library, and returns the published file path passed through Utility.CryptData. The public
' GeneraStampa overloads either open an ODBC connection or receive one. GeneraDocumentoPDF then
' loads the order and calls the header, footer and body builders in that order on a single
' section, and the report is published to the generic physical path. The body collects the order's
' press, mould and compound combination, its parameters, a pieces-per-hour figure, confirmation
' fields and notes into three tables. Each builder logs exceptions through Utility.LogRecord with
' the user from Login. The three builders swallow their own errors, so a body failure still yields
' a partial PDF, while a missing order or a publish failure yields an empty string.
Imports System.IO
Imports Siberix.Graphics
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniOrdiniProduzione
Imports System.Data.Odbc

''' <summary>
''' Keeps no per-report state beyond the helpers set in the constructor: every call gets its
''' connection and order number as arguments, so one instance can build several sheets in turn with
''' the same login.
''' </summary>
Public Class GALDANEX_ParametriMacchina

#Region "Dichiarazioni"

    ''' <summary>
    ''' Login supplies the company connection string for the self-opening overload, the main
    ''' database string used for user-name lookups, and the user recorded with every logged
    ''' exception.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Utility handles path building, CryptData of the published path, code-table lookups, the
    ''' IsDate check on confirmation dates and all error logging in this class.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' FunzioniOrdiniProduzione loads the order, its press/mould/compound combination with
    ''' parameters and notes, the STAMPAGGIO phase, its programmes and the time records used for
    ''' St/H.
    ''' </summary>
    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    ''' <summary>
    ''' Used only to read the mould detail (number, positions, type) reached through the
    ''' combination's detail key.
    ''' </summary>
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti

#End Region

#Region "New"

    ''' <summary>
    ''' All four helpers are built from the same login here, so the instance must be constructed
    ''' with a populated login before any GeneraStampa call.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue

        'Inizializza un nuovo utility
        Utility = New TelnoVan.TelnoVan(Login)

        'Inizializza un nuovo oggetto per il modulo di funzioni produzione
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)


        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)

    End Sub

#End Region


#Region "Funzioni Pubbliche"

    ''' <summary>
    ''' Genera la stampa e ne restituisce l'URL.
    ''' Non è necessario alcun DB aperto da fuori.
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GeneraStampa(ByVal ChiaveOrdine As Integer) As String

        ' Created outside the Try so that the Finally block can still see it and close it when
        ' Open or report generation throws.
        Dim DBData As New OdbcConnection

        Try

            ' Uses the company database string; user names shown in the body are looked up
            ' separately through Login.DBString, not through this connection.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Delegates to the overload that takes an open connection; that overload catches its
            ' own errors and returns an empty string, so this call normally returns whatever it
            ' produced.
            Dim UrlPdfDocument As String = GeneraStampa(DBData, ChiaveOrdine)

            DBData.Close()

            Return UrlPdfDocument

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' An empty string is the failure signal here, the same as in the inner overload, so
            ' callers cannot tell a connection failure from a report failure.
            Return ""

        Finally

            ' Closes only if the connection is still open, which covers an exception after Open
            ' succeeded; on success it was already closed above.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Genera il documento PDF e ne restituisce l'URL. 
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveOrdine">Deve passare un numero di ordine e non una chiave. </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer) As String

        ' Expects DBData to be open already; the connection is neither opened nor closed here, so
        ' the caller keeps ownership of its lifetime.
        Try

            ' The file name depends only on the integer argument, so repeated runs for the same
            ' value target the same file; for 1234 the file is ParametriMacchina_1234.pdf.
            Dim FileName As String = "ParametriMacchina_" & ChiaveOrdine & ".pdf"
            ' The folder returned by CreatePath for the generic physical path is joined to the
            ' file name by plain concatenation, with no separator added here.
            Dim FilePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathFisicoGenerico, "GENERIC") & FileName

            Dim Report As New Report

            ' GeneraDocumentoPDF logs its own errors and rethrows them. A failure there skips
            ' Publish and ends in the catch below.
            GeneraDocumentoPDF(DBData, Report, ChiaveOrdine)

            ' Publish writes the PDF only after all content has been added; if the body builder
            ' failed part-way, the document is still published with whatever it built.
            Report.Publish(FilePath, FileFormat.PDF)

            ' The caller receives the encrypted form of the physical path, not the path itself; an
            ' empty string from either catch means no usable document.
            Return Utility.CryptData(FilePath)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try

    End Function

#End Region

#Region "Funzioni Private"

    ''' <summary>
    ''' Generazione Documento PDF
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Report"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <remarks></remarks>
    Private Sub GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef Report As Report, ByVal ChiaveOrdine As Integer)
        ' The builders are called in a fixed order on one section: order load and check, page
        ' setup, header, footer, then the data container that holds the three body tables.
        Try

            'Recupera i dati dell'ordine di produzione passato
            Dim OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione
            ' The integer received from GeneraStampa is passed unchanged to
            ' RecuperaRigaOrdineProduzione; the returned order supplies Chiave for every later
            ' lookup and DataOrdine for the header query.
            OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ChiaveOrdine)

            ' A missing order throws before any section is added. The exception is logged and
            ' rethrown below, so the report is not published.
            If OrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_OrdineProduzione")
            End If

            ' One section holds the whole document, so the repeating header and footer apply to
            ' every page the body tables spill onto.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection

            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            GeneraDocumentoPDF_Header(DBData, Section, OrdineProduzione)

            ' The footer builder puts the page numbering on the section itself; the footer object
            ' only reserves space at the bottom of each page.
            GeneraDocumentoPDF_Footer(Section)

            ' All body tables are appended to this named container in the order the body builder
            ' creates them: field grid, parameter list, confirmations and notes.
            Dim Container As IContainer = Section.AddContainer("ContainerDati")

            GeneraDocumentoPDF_DatiDoc(DBData, Container, OrdineProduzione)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' The rethrow stops GeneraStampa before Publish; the same exception is logged here and
            ' again by the calling overload.
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Genera le informazioni da inserire nel Header del Documento
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Section"></param>
    ''' <remarks></remarks>
    Private Sub GeneraDocumentoPDF_Header(ByRef DBData As OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)

        ' Any error in this builder is logged and swallowed, so the document carries on with
        ' whatever header items were added before the failure.
        Try

            ' Description text uses 8-point bold, document code and revision 8-point regular, and
            ' the title 16-point bold, all in black Arial.
            Dim StyleIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F, FontStyle.Bold), Brushes.Black)
            Dim StyleRagioneSociale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Brushes.Black)
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16.0F, FontStyle.Bold), Brushes.Black)


            'Ricerca linguetta
            Dim DescrizioneDocumento As String = ""
            ' These three stay empty strings when no report row matches, and the header then shows
            ' blank text beside the fixed title.
            Dim Documento As String = ""
            Dim Revisione As String = ""

            'Cercare dove c'è il report
            Dim Sql As String = "SELECT * FROM galdanex_detreport WHERE CODICEMODULO='HTPMODPARMACCHINA' AND DATA<=?"
            ' Rows for module HTPMODPARMACCHINA dated on or before the order date are read oldest
            ' first; the loop overwrites on every row, so the last row read supplies the
            ' description, document code and revision. That is the newest row not later than the
            ' order date.
            Sql += " ORDER BY DATA ASC"

            Dim cmd As New OdbcCommand(Sql, DBData)
            ' ODBC parameters are positional, so the value fills the single ? in the query
            ' regardless of the name given here.
            cmd.Parameters.AddWithValue("@DATA", OrdineProduzione.DataOrdine)
            Using dr As OdbcDataReader = cmd.ExecuteReader()
            Do While dr.Read()

                DescrizioneDocumento = dr("PARAMETRO1")
                Documento = dr("PARAMETRO2")
                Revisione = dr("PARAMETRO3")
            Loop
            dr.Close()
            End Using

            ' Repeat makes the header print on every page, and a height of 60 reserves the band in
            ' which the logo and the texts are placed.
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader

            Header.Repeat = True
            Header.Height = 60

            ' The logo is optional: when LogoAzienda.png is not found in the image path, the
            ' header gets no picture and the texts are still added.
            Dim PathImageReport As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathFisicoImmagini, "GENERIC") & "LogoAzienda.png"

            If IO.File.Exists(PathImageReport) Then

                Dim ImageReport As New Siberix.Graphics.Image(PathImageReport)
                ' The logo is placed at 10,10 and fixed to 110 by 73 units; the text items all
                ' start at x 200, to the right of this area.
                Dim Image As Siberix.Report.IImage = Header.AddImage(ImageReport, 10, 10)
                Image.Width = New FixedWidth(110)
                Image.Height = New FixedHeight(73)

            End If

            Dim Text As Siberix.Report.Text.IText

            ' The header texts are absolutely positioned: description at x 200, document code at
            ' 265, a dash separator at 310 and the revision at 320, all on y 20, with the title
            ' below at y 35.
            Text = Header.AddText(200, 20)
            Text.Style = StyleIntestazione
            Text.Alignment = TextAlignment.Left
            Text.AddContent(DescrizioneDocumento)

            Text = Header.AddText(265, 20)
            Text.Style = StyleRagioneSociale
            Text.Alignment = TextAlignment.Left
            Text.AddContent(Documento)

            Text = Header.AddText(310, 20)
            Text.Style = StyleRagioneSociale
            Text.Alignment = TextAlignment.Left
            Text.AddContent(" - ")

            Text = Header.AddText(320, 20)
            Text.Style = StyleRagioneSociale
            Text.Alignment = TextAlignment.Left
            Text.AddContent(Revisione)

            Text = Header.AddText(200, 35)
            Text.Style = StyleTitolo
            Text.Alignment = TextAlignment.Left
            ' The title is fixed text, independent of the report row and of the order.
            Text.AddContent("PARAMETRI PRESSA")

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera le informazioni da inserire nel Footer del Documento
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <remarks></remarks>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)

        ' Errors here are logged and swallowed, leaving the document without page numbering but
        ' still publishable.
        Try

            Dim StylePiePagina As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Brushes.Black)

            ' Repeat places the 20-unit footer band on every page; it holds no content of its own.
            Dim Footer As IFooter = Section.AddFooter

            Footer.Repeat = True
            Footer.Height = 20

            Dim PageNumbering As New Siberix.Report.Section.PageNumbering

            ' The library fills both placeholders, so the footer reads Pagina, the current page,
            ' di, and the total page count.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StylePiePagina
            PageNumbering.OffsetY = -3
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera le informazioni da inserire to Body (corpo) del Documento
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Container"></param>
    ''' <param name="OrdineProduzione"></param>
    ''' <remarks></remarks>
    Private Sub GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As IContainer, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)

        ' Everything in this builder runs inside one Try. An exception at any point is logged and
        ' swallowed, and the tables, rows and cells already added stay in the container and are
        ' published as they are.
        Try

            ' WPHeader is used for labels, WPHeaderT for the large centred values, WPHeaderP for
            ' parameter rows and the boxed answers, and WPHeaderB for the italic author line under
            ' each note.
            Dim WPHeader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Brushes.Black)
            Dim WPHeaderB As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F, FontStyle.Italic), Brushes.Black)
            Dim WPHeaderP As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9.0F), Brushes.Black)
            Dim WPHeaderT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12.0F), Brushes.Black)


            Dim ArrDistinteOrdine As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, OrdineProduzione.Chiave)


            ' This combination record drives most of the sheet. The press and compound codes, the
            ' Domanda1 to Domanda3 flags, the start-confirmation fields, the parameter list and
            ' the notes all come from it.
            Dim CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, OrdineProduzione.Chiave)

            Dim CodiceStampo As String = CombinazionePresseStampiMescoleSuOrdine.Stampo

            Dim CodicePressa As String = CombinazionePresseStampiMescoleSuOrdine.Pressa

            Dim CodiceMescola As String = CombinazionePresseStampiMescoleSuOrdine.Mescola

            Dim ChiaveDettStampo As Integer = CombinazionePresseStampiMescoleSuOrdine.ChiaveDettaglioStampo

            ' Mould details are loaded through the combination's detail key, not through the mould
            ' code; mould number, positions and type all come from this record.
            Dim DettStampo As PWKernel.FunzioniProdotti.DettStampo = FunzioniProdotti.RecuperaDettagliStampo(DBData, ChiaveDettStampo)

            ' The parameter list is read once and used twice: for the fallback St/H value and for
            ' the rows of the second table.
            Dim CombinazionePresseStampiMescoleSuOrdine_Parametri As List(Of FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro) = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBData, CombinazionePresseStampiMescoleSuOrdine.Chiave)

            Dim Table As Siberix.Report.Table.ITable
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' First table: a two-column grid where each field is a label row followed by a value
            ' row. Label rows carry a top border and value rows do not, so each label and its
            ' value read as one box. The left cell draws left and right borders and the right cell
            ' only a right border, so the two cells share the middle line.
            Table = Container.AddTable

            Table.Width = New RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' Both columns take 50 percent of the table width; every cell in this grid uses 3
            ' units of padding and bottom vertical alignment.
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Codice : ")

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            ' The right-hand label of this pair is a single space, leaving that half of the box
            ' blank.
            Text.AddContent(" ")

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            ' When the order has no product code, the value cell keeps an empty text item and the
            ' box still keeps its height from the row layout.
            If OrdineProduzione.CodiceProdotto <> "" Then
                Text.AddContent(OrdineProduzione.CodiceProdotto)
            End If
                

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent(" ")

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Stampo N..: ")

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Posizione :")

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT

            ' A blank mould number leaves the cell empty; the positions beside it are added
            ' without any blank check.
            If DettStampo.NumeroStampo <> "" Then
                Text.AddContent(DettStampo.NumeroStampo)
            End If
            

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent(DettStampo.NumeroPosizioni)

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Tipo stampo : ")

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Piastra intermedia")

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT

            ' The mould type code is translated through the an_tipostampo code table on the
            ' company connection; a blank code skips the lookup and leaves the cell empty.
            If DettStampo.TipoStampo <> "" Then
                Text.AddContent(Utility.GetCodeValue(DBData, "an_tipostampo", DettStampo.TipoStampo).ToString)
            End If

            Cell = Row.AddCell

            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            ' Domanda1 is printed as SI or NO under the Piastra intermedia label; any value other
            ' than True gives NO.
            If CombinazionePresseStampiMescoleSuOrdine.Domanda1 = True Then
                Text.AddContent("SI")
            Else
                Text.AddContent("NO")
            End If


            Row = Table.AddRow


            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Pressa : ")

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent(" ")

            Row = Table.AddRow

            Cell = Row.AddCell

            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            ' Press and compound codes are printed exactly as stored on the combination, with no
            ' lookup and no blank check.
            Text.AddContent(CodicePressa)


            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent(" ")

            Row = Table.AddRow

            Cell = Row.AddCell

            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Mescola : ")


            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent(" ")

            Row = Table.AddRow

            Cell = Row.AddCell

            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent(CodiceMescola)


            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent(" ")

            Row = Table.AddRow

            Cell = Row.AddCell

            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("St/H : ")

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            ' The right-hand label beside St/H gets a text item with no content at all.
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader


            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            ' This text item is created first and then filled further down by one of two
            ' calculations.
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT


            ' When the order has a STAMPAGGIO phase that has already produced pieces, St/H is
            ' measured from recorded work. Otherwise it falls back to a planned parameter of the
            ' combination.
            Dim FasediProduzione0 As FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneDaOrdineECodiceFase(DBData, OrdineProduzione.Chiave, "STAMPAGGIO")


            If FasediProduzione0.Chiave > 0 AndAlso FasediProduzione0.QuantitaProdotta > 0 Then

                Dim Somma As Decimal = 0
                Dim ArrStPerOra As New ArrayList

                ' Each production programme of the phase contributes at most one rate to
                ' ArrStPerOra.
                Dim ArrProgrammaProduzione As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBData, FasediProduzione0.Chiave)

                For Each FaseProduzione0 In ArrProgrammaProduzione

                    Dim ProgrammaProduzione0 As ProgrammaProduzione = FaseProduzione0
                    ' Reset for each programme, so a programme without a usable record contributes
                    ' nothing instead of repeating the previous programme's count.
                    Dim PzORiSuRilData As Integer = 0

                    Dim ArrRilevazioneore As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(DBData, ProgrammaProduzione0.Chiave)

                    If ArrRilevazioneore.Count > 0 Then

                        Dim RilevazioneOreUltima As New RilevazioneOre

                        For Each Rilevazione In ArrRilevazioneore

                            Dim RilevazioneOre0 As RilevazioneOre = Rilevazione

                            ' Year above 1 keeps only records whose end time is set, because an
                            ' unset DateTime has year 1. Among those with a non-blank Nota, the
                            ' highest Chiave replaces the current choice, and its Nota is read as
                            ' the piece count.
                            If RilevazioneOre0.DataOraFine.Year > 1 Then

                                If RilevazioneOre0.Chiave > RilevazioneOreUltima.Chiave AndAlso RilevazioneOre0.Nota.Trim <> "" Then

                                    RilevazioneOreUltima = RilevazioneOre0

                                    ' Integer.Parse throws on a Nota that is not a whole number;
                                    ' the body's catch then ends the builder, and every later row
                                    ' and table is left out of the PDF.
                                    PzORiSuRilData = Integer.Parse(RilevazioneOreUltima.Nota)

                                End If

                            End If

                        Next

                    End If

                    ' The rate is pieces divided by total hours minus pause hours. For example,
                    ' 480 pieces with TotaleOre 9 and TotOrePausaOr 1 gives 60, and 350 pieces
                    ' with TotaleOre 5.5 and 0.5 of pause gives 70. Programmes with no hours or no
                    ' piece count are skipped.
                    If ProgrammaProduzione0.TotaleOre > 0 AndAlso PzORiSuRilData > 0 Then
                        ArrStPerOra.Add(PzORiSuRilData / (ProgrammaProduzione0.TotaleOre - ProgrammaProduzione0.TotOrePausaOr))
                    End If

                Next

                ' The printed value is the plain mean of the per-programme rates, not weighted by
                ' hours. With the two rates above, (60 + 70) / 2 = 65, shown with two decimals in
                ' the current culture's number format, such as 65.00.
                For Each St In ArrStPerOra
                    Somma = Somma + St
                Next
                ' If no programme yielded a rate, the cell stays empty even though the phase
                ' reports produced pieces.
                If ArrStPerOra.Count > 0 Then
                    Text.AddContent(Decimal.Parse(Somma / ArrStPerOra.Count).ToString("N2"))
                End If

            Else

                ' Fallback: only the first parameter whose Parametro equals 5 is used, and its
                ' ValoreNumerico1 becomes the divisor.
                Dim DescrizioneParametroSts As Decimal = 0

                For Each CombinazionePresseStampiMescole_Par In CombinazionePresseStampiMescoleSuOrdine_Parametri

                    If CombinazionePresseStampiMescole_Par.Parametro = 5 Then
                        DescrizioneParametroSts = CombinazionePresseStampiMescole_Par.ValoreNumerico1
                        Exit For
                    End If

                Next

                ' 3600 is divided by that value, so 45 gives 80.00. Zero or no matching parameter
                ' leaves the cell empty, which also keeps the division from running on zero.
                If DescrizioneParametroSts <> 0 Then
                    Text.AddContent(Decimal.Parse(3600 / DescrizioneParametroSts).ToString("N2"))
                End If

            End If

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent(" ")


            ' Second table: one heading row Parametro, UM, Valore and Tolleranza with widths of
            ' 50, 15, 20 and 15 percent, then one row per combination parameter in the order the
            ' list was returned.
            Table = Container.AddTable

            Table.Width = New RelativeWidth(100)
            Table.Spacings.Top = 5
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent("Parametro")

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(15)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent("UM")

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(20)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent("Valore")

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(15)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderT
            Text.AddContent("Tolleranza")

            ' Parameter rows use tighter padding of 1 and the 9-point style; an empty parameter
            ' list leaves only the heading row.
            For Each CombinazionePresseStampiMescole_Par In CombinazionePresseStampiMescoleSuOrdine_Parametri


                Row = Table.AddRow

                Cell = Row.AddCell
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell.Width = New RelativeWidth(50)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = WPHeaderP
                Text.AddContent(CombinazionePresseStampiMescole_Par.DescrizioneParametro)

                Cell = Row.AddCell

                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell.Width = New RelativeWidth(15)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = WPHeaderP


                ' Units are shown only for numeric parameters with a non-blank UM, translated
                ' through an_unitmisura; every other case gets a single space.
                If CombinazionePresseStampiMescole_Par.TipoSpecificaTecnica = TipoSpecificaTecnica.Numerico Then
                    If CombinazionePresseStampiMescole_Par.UM <> "" Then
                        Text.AddContent(Utility.GetCodeValue(DBData, "an_unitmisura", CombinazionePresseStampiMescole_Par.UM).ToString)
                    Else
                        Text.AddContent(" ")
                    End If
                Else
                    Text.AddContent(" ")
                End If

                Cell = Row.AddCell

                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell.Width = New RelativeWidth(20)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = WPHeaderP


                ' Text, multi-value text and attachment parameters print ValoreTestuale unchanged.
                ' Logical parameters print SI or NO after the comparison converts ValoreTestuale
                ' to Boolean.
                Select Case CombinazionePresseStampiMescole_Par.TipoSpecificaTecnica

                    Case TipoSpecificaTecnica.Testo
                        Text.AddContent(CombinazionePresseStampiMescole_Par.ValoreTestuale)

                    Case TipoSpecificaTecnica.Logico
                        If CombinazionePresseStampiMescole_Par.ValoreTestuale = True Then
                            Text.AddContent("SI")
                        Else
                            Text.AddContent("NO")
                        End If

                    Case TipoSpecificaTecnica.MultiValoreTestuale
                        Text.AddContent(CombinazionePresseStampiMescole_Par.ValoreTestuale)

                    ' Numeric values use Decimali as the digit count of an N format. With Decimali
                    ' 2, ValoreNumerico1 12.5 prints as uguale : 12.50, and CompresoTra with 10
                    ' and 15 prints as compresotra : 10.00 e 15.00. A comparison type outside
                    ' these four adds no content.
                    Case TipoSpecificaTecnica.Numerico

                        Select Case CombinazionePresseStampiMescole_Par.TipoConfrontoParametro
                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.Uguale
                                Text.AddContent("uguale : " & CombinazionePresseStampiMescole_Par.ValoreNumerico1.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))

                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.Minore
                                Text.AddContent("minore : " & CombinazionePresseStampiMescole_Par.ValoreNumerico1.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))

                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.Maggiore
                                Text.AddContent("maggiore : " & CombinazionePresseStampiMescole_Par.ValoreNumerico1.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))

                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.CompresoTra
                                Text.AddContent("compresotra : " & CombinazionePresseStampiMescole_Par.ValoreNumerico1.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali) & " e " & CombinazionePresseStampiMescole_Par.ValoreNumerico2.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))

                        End Select

                    Case TipoSpecificaTecnica.Allegato
                        Text.AddContent(CombinazionePresseStampiMescole_Par.ValoreTestuale)

                End Select

                Cell = Row.AddCell

                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell.Width = New RelativeWidth(15)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = WPHeaderP

                ' Tolerance is printed only for numeric parameters, prefixed by its sign type and
                ' formatted with the same Decimali; Tolleranza 0.5 with Decimali 1 and PiueMeno
                ' gives ± 0.5.
                If CombinazionePresseStampiMescole_Par.TipoSpecificaTecnica = TipoSpecificaTecnica.Numerico Then

                    Select Case CombinazionePresseStampiMescole_Par.TipoTolleranza

                        Case TipoTolleranza.Meno
                            Text.AddContent("- " & CombinazionePresseStampiMescole_Par.Tolleranza.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))
                        Case TipoTolleranza.Piu
                            Text.AddContent("+ " & CombinazionePresseStampiMescole_Par.Tolleranza.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))
                        Case TipoTolleranza.PiueMeno
                            Text.AddContent("± " & CombinazionePresseStampiMescole_Par.Tolleranza.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))

                        Case Else 'Caso non esistente dove c'è la vecchia regola che indicava con 0 la solo tolleranza senza segno prima
                            Text.AddContent("± " & CombinazionePresseStampiMescole_Par.Tolleranza.ToString("N" & CombinazionePresseStampiMescole_Par.Decimali))

                    End Select

                Else
                    Text.AddContent(" ")
                End If

            Next


            ' Third table: confirmation rows for machine setup and for cleaning, each with a boxed
            ' SI/NO answer, a date and a signature, followed by a notes block. The four cell
            ' widths are 50, 5, 15 and 25 percent.
            Table = Container.AddTable

            Table.Width = New RelativeWidth(100)
            Table.Spacings.Top = 5
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("IMPOSTAZIONE BLOCCHI E PARAMETRI MACCHINA INIZIO PRODUZIONE ")

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            ' The text item itself gets a border on every side, so the SI or NO answer is drawn as
            ' a small framed box inside the narrow cell.
            Text.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderP
            If CombinazionePresseStampiMescoleSuOrdine.Domanda2 = True Then
                Text.AddContent("SI")
            Else
                Text.AddContent("NO")
            End If

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(15)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeaderP
            Text.AddContent("Data: ")

            ' The date appears only when the start is confirmed and DataInizioConfermato passes
            ' Utility.IsDate; the value is stored as a yyyyMMdd string and printed as dd/MM/yyyy.
            If CombinazionePresseStampiMescoleSuOrdine.InizioConfermato AndAlso Utility.IsDate(CombinazionePresseStampiMescoleSuOrdine.DataInizioConfermato) Then
                Text.AddContent(Date.ParseExact(CombinazionePresseStampiMescoleSuOrdine.DataInizioConfermato, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            End If

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(25)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Firma: ")

            If CombinazionePresseStampiMescoleSuOrdine.InizioConfermato AndAlso CombinazionePresseStampiMescoleSuOrdine.UtenteInizioConfermato.Trim <> "" Then
                ' User names come from an_utenti through Login.DBString, not through the company
                ' connection used elsewhere. The code is matched on CODICE, the result is NOME and
                ' COGNOME joined by a space, and appending an empty string turns the lookup result
                ' into a String.
                Text.AddContent(Utility.GetCodeValue(Login.DBString, "an_utenti", CombinazionePresseStampiMescoleSuOrdine.UtenteInizioConfermato, "CODICE", "CONCAT(NOME,' ',COGNOME)") & "")
            End If


            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("PULIZIA INIZIALE AREA STAMPAGGIO ")

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = WPHeaderP
            ' The cleaning row shows Domanda3, but its date and signature repeat the same
            ' start-confirmation fields as the setup row above.
            If CombinazionePresseStampiMescoleSuOrdine.Domanda3 = True Then
                Text.AddContent("SI")
            Else
                Text.AddContent("NO")
            End If


            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(15)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeaderP
            Text.AddContent("Data: ")

            If CombinazionePresseStampiMescoleSuOrdine.InizioConfermato AndAlso Utility.IsDate(CombinazionePresseStampiMescoleSuOrdine.DataInizioConfermato) Then
                Text.AddContent(Date.ParseExact(CombinazionePresseStampiMescoleSuOrdine.DataInizioConfermato, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            End If

            Cell = Row.AddCell

            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Width = New RelativeWidth(25)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Firma: ")

            If CombinazionePresseStampiMescoleSuOrdine.InizioConfermato AndAlso CombinazionePresseStampiMescoleSuOrdine.UtenteInizioConfermato.Trim <> "" Then
                Text.AddContent(Utility.GetCodeValue(Login.DBString, "an_utenti", CombinazionePresseStampiMescoleSuOrdine.UtenteInizioConfermato, "CODICE", "CONCAT(NOME,' ',COGNOME)") & "")
            End If

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' The notes heading is one cell spanning the full table width, with borders on the
            ' left, top and right.
            Cell.Width = New RelativeWidth(100)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = WPHeader
            Text.AddContent("Note : ")


            ' Notes belong to the combination, not to the order. Each note becomes its own
            ' full-width row without a top border, so the notes stack under the heading as one
            ' block; an empty list leaves just the heading.
            Dim ArrNote As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(DBData, CombinazionePresseStampiMescoleSuOrdine.Chiave)

            For Each Nota In ArrNote

                Dim Nota0 As PWKernel.FunzioniCommenti.Nota = Nota

                Row = Table.AddRow

                Cell = Row.AddCell
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell.Width = New RelativeWidth(100)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = WPHeaderP
                Text.AddRichContent(Nota0.Nota)

                ' A second, right-aligned italic text in the same cell shows the author's full
                ' name and the note time as dd/MM/yyyy HH:mm; notes without PWUtente get no author
                ' line.
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = WPHeaderB
                If Nota0.PWUtente <> "" Then
                    Text.AddRichContent(Utility.GetCodeValue(Login.DBString, "an_utenti", Nota0.PWUtente, "CODICE", "CONCAT(NOME,' ',COGNOME)").ToString & " - " & Nota0.PWData.ToString("dd/MM/yyyy HH:mm"))
                End If

            Next

        Catch ex As Exception

            ' Logged with the current user and swallowed, so GeneraDocumentoPDF sees success and
            ' the partly built body is published.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

End Class
